' Wraps a loaded plugin host as an audio effect. Prepare loads the plugin from PluginPath, sizes
' the output buffers and enumerates parameters into an observable collection; Reload swaps to a
' new path and runs Prepare again. Process runs mono or stereo blocks through the plugin in place,
' and a silence probe compares output with input: if the plugin stays silent through about two
' seconds of real input, the dry signal is restored and NotProcessing is raised until audio
' appears. Parameter edits travel from VstParameter through SetPluginParameter into the plugin,
' while automation from the plugin comes back through OnPluginParameterAutomated on the UI
' dispatcher. The editor control is created lazily once EditorVisible turns true.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Threading

Public Class VstEffect
    Implements IAudioEffect
    Implements INotifyPropertyChanged
    Implements IDisposable

    ''' <summary>
    ''' Generated per instance and independent of the path, so Reload keeps the same Id.
    ''' </summary>
    Private ReadOnly _id As Guid = Guid.NewGuid()

    Public ReadOnly Property Id As Guid Implements IAudioEffect.Id
        Get
            Return _id
        End Get
    End Property

    ''' <summary>
    ''' Set by Reload; Prepare loads a plugin only when it is non-blank.
    ''' </summary>
    Public Property PluginPath As String

    Private _name As String

    Public Property Name As String Implements IAudioEffect.Name
        Get
            Return _name
        End Get
        Set(value As String)
            If _name <> value Then
                _name = value
                OnPropertyChanged("Name")
            End If
        End Set
    End Property

    Private _bypassed As Boolean
    ''' <summary>
    ''' Raises no change notification; Process reads it at the start of each block, and True leaves
    ''' the caller's buffers untouched.
    ''' </summary>
    Public Property Bypassed As Boolean Implements IAudioEffect.Bypassed
        Get
            Return _bypassed
        End Get
        Set(value As Boolean)
            _bypassed = value
        End Set
    End Property

    ''' <summary>
    ''' Format from the last Prepare, each clamped to at least 1; all are zero until then, and
    ''' Reload substitutes 44100, 512 and 2 for any that are not positive.
    ''' </summary>
    Private _sr As Integer
    Private _bs As Integer
    Private _ch As Integer

    ''' <summary>
    ''' Set to Nothing by DisposePlugin before disposal; Process and Reset copy it into a local so
    ''' one block works with a single instance.
    ''' </summary>
    Friend _plugin As VstPluginHost
    ''' <summary>
    ''' Per-channel output arrays handed to the plugin; they grow but are never shrunk.
    ''' </summary>
    Private _outBufs As Single()()
    ''' <summary>
    ''' Holds references to the caller's own left and right arrays, not copies.
    ''' </summary>
    Private _inBufs As Single()()
    ''' <summary>
    ''' Dry copies of the input, kept so it can be restored when the probe rejects the plugin's
    ''' output; they start empty and grow to the largest block seen.
    ''' </summary>
    Private _snap0 As Single() = Array.Empty(Of Single)()
    Private _snap1 As Single() = Array.Empty(Of Single)()

    Private _Parameters As ObservableCollection(Of VstParameter)
    Public ReadOnly Property Parameters As ObservableCollection(Of VstParameter)
        Get
            Return _Parameters
        End Get
    End Property

    Private _editorControl As VstEditorHost
    Private _editorVisible As Boolean

    Public ReadOnly Property EditorControl As VstEditorHost
        Get
            Return _editorControl
        End Get
    End Property

    Public ReadOnly Property HasEditor As Boolean
        Get
            Return _plugin IsNot Nothing AndAlso _plugin.HasEditor
        End Get
    End Property

    ' Load-status / diagnostic lines
    Public ReadOnly Property DebugInfo As IEnumerable(Of String)
        Get
            Return If(_plugin Is Nothing, Array.Empty(Of String)(), _plugin.DebugInfo)
        End Get
    End Property

    ' Probe window: a plugin that stays silent for ~2 s of real input is
    ' treated as not processing.
    Private Const ProbeSeconds As Double = 2
    ''' <summary>
    ''' _probeDone is set once a verdict exists, either audio seen or the timeout reached;
    ''' _probeSamples counts frames of real input met with silent output.
    ''' </summary>
    Private _probeDone As Boolean
    Private _probeSamples As Integer

    ' True when the plugin and host are wired but the pair turns out not to
    ' process correctly; signal flows through unaffected. Auto-clears if audio
    ' is produced later.
    Private _notProcessing As Boolean
    Public ReadOnly Property NotProcessing As Boolean
        Get
            Return _notProcessing
        End Get
    End Property

    Public Property EditorVisible As Boolean
        Get
            Return _editorVisible
        End Get
        Set(value As Boolean)
            If _editorVisible <> value Then
                _editorVisible = value
                ' The control is created only when showing; hiding keeps the existing one.
                If value Then EnsureEditorCreated()
                OnPropertyChanged("EditorVisible")
            End If
        End Set
    End Property

    Private Sub EnsureEditorCreated()
        ' Nothing is created when the plugin has no editor or a control already exists.
        If HasEditor AndAlso _editorControl Is Nothing Then
            _editorControl = New VstEditorHost(Me)
            OnPropertyChanged("EditorControl")
        End If
    End Sub

    Public Sub New()
        Name = "VST Plugin"
        _Parameters = New ObservableCollection(Of VstParameter)()
    End Sub

    Public Sub Reload(newPath As String)
        ' A blank path returns early and tears nothing down.
        If String.IsNullOrWhiteSpace(newPath) Then Return
        PluginPath = newPath

        ' Disposing first leaves _plugin Nothing, which makes Prepare load afresh from the new
        ' path instead of only updating the format.
        DisposePlugin()

        Parameters.Clear()

        _editorControl = Nothing
        _editorVisible = False
        OnPropertyChanged("EditorControl")
        OnPropertyChanged("EditorVisible")

        ' Provisional name; a successful load in Prepare replaces it with the plugin's own name.
        Name = Path.GetFileNameWithoutExtension(newPath)

        ' Prepare loads the plugin from the new path; parameters are
        ' enumerated again here if Prepare did not do so.
        If _sr <= 0 Then _sr = 44100
        If _bs <= 0 Then _bs = 512
        If _ch <= 0 Then _ch = 2
        Prepare(_sr, _bs, _ch)
        If Parameters.Count = 0 AndAlso _plugin IsNot Nothing AndAlso _plugin.IsLoaded Then
            LoadParameters()
        End If

        OnPropertyChanged("HasEditor")
        OnPropertyChanged("DebugInfo")
    End Sub

    Public Sub Prepare(sampleRate As Integer, blockSize As Integer, channels As Integer) Implements IAudioEffect.Prepare
        ' Clamping keeps the buffer sizes below valid; for example a block size of 0 becomes 1.
        _sr = Math.Max(1, sampleRate)
        _bs = Math.Max(1, blockSize)
        _ch = Math.Max(1, channels)

        ' The outer array is rebuilt only when the channel count changes, and each inner array
        ' only grows: two channels at 512 give two 512-sample arrays, and a later block size of
        ' 256 keeps them.
        If _outBufs Is Nothing OrElse _outBufs.Length <> _ch Then ReDim _outBufs(_ch - 1)
        For i As Integer = 0 To _ch - 1
            If _outBufs(i) Is Nothing OrElse _outBufs(i).Length < _bs Then ReDim _outBufs(i)(_bs - 1)
        Next

        If Not String.IsNullOrWhiteSpace(PluginPath) Then

            Dim loaded = False

            ' A load happens only when no plugin is loaded; a failed load swallows the exception
            ' and leaves _plugin Nothing, so Process passes audio through unchanged.
            If _plugin Is Nothing OrElse Not _plugin.IsLoaded Then
                Try
                    DisposePlugin()

                    Dim p As New VstPluginHost()
                    p.Load(PluginPath, _sr, _bs)

                    ' Subscribed before the plugin is published in _plugin, so automation from the
                    ' first block on reaches the parameters.
                    AddHandler p.ParameterAutomated, AddressOf OnPluginParameterAutomated

                    _plugin = p
                    loaded = True
                Catch
                    _plugin = Nothing
                End Try
            Else
                _plugin.UpdateFormat(_sr, _bs)
            End If

            If _plugin IsNot Nothing AndAlso _plugin.IsLoaded Then
                ' The probe reset, name and parameter list are refreshed only after a fresh load,
                ' not after a format update.
                If loaded Then
                    ResetProbe()
                    Name = _plugin.PluginName
                    LoadParameters()
                    OnPropertyChanged("HasEditor")
                    OnPropertyChanged("DebugInfo")
                End If
            End If
        End If
    End Sub

    Private Sub LoadParameters()
        Parameters.Clear()

        If _plugin IsNot Nothing AndAlso _plugin.IsLoaded Then

            Dim count As Integer = _plugin.ParameterCount
            If count > 0 Then
                For i = 0 To count - 1
                    AddParam(i)
                Next
            Else
                ' param count unsupported: build from live data, skip unnamed stuff
                Dim blank = 0
                ' Scans at most 512 indices; an index is kept if its name, label or display is
                ' non-blank or its value exceeds 1e-6, and the scan stops after 8 blank indices in
                ' a row, so with 0 to 3 real and 4 to 11 blank it ends at 11.
                For i = 0 To 511
                    Dim nm = _plugin.GetParameterName(i)
                    Dim lb = _plugin.GetParameterLabel(i)
                    Dim dp = _plugin.GetParameterDisplay(i)
                    Dim v = _plugin.GetParameterValue(i)
                    If Not String.IsNullOrWhiteSpace(nm) OrElse Not String.IsNullOrWhiteSpace(lb) OrElse
                       Not String.IsNullOrWhiteSpace(dp) OrElse Math.Abs(v) > 0.000001F Then
                        blank = 0
                        AddParam(i, nm, lb, dp, v)
                    Else
                        blank += 1
                        If blank >= 8 AndAlso i > 0 Then Exit For
                    End If
                Next
            End If

            OnPropertyChanged("Parameters")
        End If
    End Sub

    Private Sub AddParam(index As Integer, Optional name As String = Nothing, Optional label As String = Nothing,
                         Optional display As String = Nothing, Optional value As Single = Single.NaN)
        ' Fills in only what the caller left out, with NaN marking an unsupplied value; a
        ' parameter still unnamed becomes, say, "Param5".
        If String.IsNullOrWhiteSpace(name) Then name = _plugin.GetParameterName(index)
        If String.IsNullOrWhiteSpace(label) Then label = _plugin.GetParameterLabel(index)
        If Single.IsNaN(value) Then value = _plugin.GetParameterValue(index)

        Dim param As New VstParameter With {
            .Index = index,
            .Name = If(String.IsNullOrWhiteSpace(name), $"Param{index}", name),
            .Label = label,
            .Owner = Me,
            ._value = value
        }
        Parameters.Add(param)
    End Sub

    ' May run off the UI thread; marshals the new value to the UI thread.
    Private Sub OnPluginParameterAutomated(index As Integer, value As Single)
        ' Matches on the plugin index rather than on position, since the live-data scan can skip
        ' indices.
        Dim raiseOnUI = Sub()
                            For Each p In Parameters
                                If p.Index = index Then p.UpdateFromPlugin(value) : Exit For
                            Next
                        End Sub

        Dim disp = System.Windows.Application.Current?.Dispatcher
        ' Runs inline when there is no WPF application or when already on the UI thread; otherwise
        ' it is queued without waiting.
        If disp Is Nothing OrElse disp.CheckAccess() Then
            raiseOnUI()
        Else
            disp.BeginInvoke(raiseOnUI)
        End If
    End Sub

    ' Unsubscribing prevents a late process-thread callback from landing during
    ' rebuild; keeps a late callback from resurrecting cleared parameters.
    Private Sub DisposePlugin()
        ' Cleared before disposal so a concurrent Process picks up Nothing instead of a plugin
        ' being torn down; disposal errors are swallowed.
        Dim p = _plugin
        _plugin = Nothing
        If p IsNot Nothing Then
            RemoveHandler p.ParameterAutomated, AddressOf OnPluginParameterAutomated
            Try : p.Dispose() : Catch : End Try
        End If
    End Sub

    Friend Sub SetPluginParameter(index As Integer, value As Single)
        If _plugin IsNot Nothing Then _plugin.SetParameterValue(index, value)
    End Sub

    Friend Function GetPluginParameterDisplay(index As Integer) As String
        Return If(_plugin Is Nothing, Nothing, _plugin.GetParameterDisplay(index))
    End Function

    ''' <summary>
    ''' Works in place: left and right are both the input and the output.
    ''' </summary>
    Public Sub Process(left As Single(), right As Single(), frames As Integer) Implements IAudioEffect.Process
        Dim p = _plugin
        If Bypassed OrElse p Is Nothing OrElse Not p.IsLoaded OrElse left Is Nothing Then Return

        ' A missing right channel means mono; a block whose channel count differs from the
        ' prepared one, such as mono input after a stereo Prepare, is left untouched.
        Dim inCh = If(right IsNot Nothing, 2, 1)
        If inCh <> _ch OrElse frames <= 0 Then Return

        For i As Integer = 0 To _ch - 1
            ' Grows the output arrays if a block arrives larger than the prepared block size.
            If _outBufs(i) Is Nothing OrElse _outBufs(i).Length < frames Then ReDim _outBufs(i)(frames - 1)
        Next
        If _inBufs Is Nothing OrElse _inBufs.Length <> _ch Then ReDim _inBufs(_ch - 1)
        Dim inBufs = _inBufs
        ' The plugin reads straight from the caller's arrays, which the result is later copied
        ' over, so the snapshot below is the only dry copy left.
        inBufs(0) = left : If _ch > 1 Then inBufs(1) = right
        Dim outBufs As Single()() = _outBufs

        If _snap0.Length < frames Then ReDim _snap0(frames - 1)
        Dim in0 As Single() = _snap0
        Array.Copy(left, in0, frames)
        Dim in1 As Single() = Nothing
        If _ch > 1 AndAlso right IsNot Nothing Then
            If _snap1.Length < frames Then ReDim _snap1(frames - 1)
            in1 = _snap1
            Array.Copy(right, in1, frames)
        End If

        Try
            p.Process(inBufs, outBufs, frames)

            Array.Copy(outBufs(0), 0, left, 0, frames)
            If _ch > 1 AndAlso right IsNot Nothing Then
                ' A plugin with one output feeding stereo gets that single output copied to both
                ' sides.
                Array.Copy(If(p.OutputChannels = 1, outBufs(0), outBufs(1)), 0, right, 0, frames)
            End If

            ' Only the left channel is judged; a False verdict restores both channels from the dry
            ' snapshots.
            If CheckProcessing(p, left, in0, frames) Then Return
            Array.Copy(in0, 0, left, 0, frames)
            If _ch > 1 AndAlso right IsNot Nothing AndAlso in1 IsNot Nothing Then
                Array.Copy(in1, 0, right, 0, frames)
            End If
        Catch
        End Try
    End Sub

    Private Sub ResetProbe()
        _probeDone = False
        _probeSamples = 0
        SetNotProcessing(False)
    End Sub

    ' Watches the output to gauge whether the plugin actually processes.
    ' Returns True when the plugin's output should be kept, False when the
    ' dry input should be restored.
    Private Function CheckProcessing(plugin As VstPluginHost, output As Single(), input As Single(), frames As Integer) As Boolean
        ' Sums absolute sample values over the block for both output and input.
        Dim outSum As Double = 0.0
        Dim inSum As Double = 0.0
        For s = 0 To frames - 1
            outSum += Math.Abs(output(s))
            inSum += Math.Abs(input(s))
        Next

        ' Plugin is producing audio: trust it and recover from any prior bypass.
        If outSum >= 0.000001 Then
            If Not _probeDone OrElse _notProcessing Then
                _probeDone = True
                If _notProcessing Then plugin.Log("Plugin started producing audio; using its output")
                SetNotProcessing(False)
            End If
            Return True
        End If

        ' Already marked as not processing: pass the input through.
        If _notProcessing Then Return False

        ' Live audio confirmed processing: trust transient silence.
        If _probeDone Then Return True

        ' No real input to judge by yet; give the plugin more time.
        If inSum <= 0.0001 Then Return True

        ' At 44100 Hz the limit is 88200 frames; with 512-frame silent blocks it trips on the
        ' 173rd block, and each earlier block gets the dry input back.
        _probeSamples += frames
        If _probeSamples >= ProbeSeconds * Math.Max(1, _sr) Then
            _probeDone = True
            plugin.Log($"Plugin output stayed silent for {ProbeSeconds:F0} s of input; passing audio through")
            SetNotProcessing(True)
        End If
        Return False
    End Function

    Private Sub SetNotProcessing(value As Boolean)
        ' Skips repeat notifications; the notification goes to the UI dispatcher because Process
        ' can call this from another thread.
        If _notProcessing = value Then Return
        _notProcessing = value
        Dim disp = System.Windows.Application.Current?.Dispatcher
        If disp Is Nothing OrElse disp.CheckAccess() Then
            OnPropertyChanged("NotProcessing")
        Else
            disp.BeginInvoke(Sub() OnPropertyChanged("NotProcessing"))
        End If
    End Sub

    Public Sub Reset() Implements IAudioEffect.Reset
        Dim p = _plugin
        If p IsNot Nothing AndAlso p.IsLoaded Then
            ' Re-applies the stored format to the plugin; any exception is ignored.
            Try : p.UpdateFormat(_sr, _bs) : Catch : End Try
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        DisposePlugin()

        ' Dropping the plugin, parameters and editor leaves the effect passing audio through
        ' unchanged until a later Reload or Prepare loads a plugin.
        Parameters.Clear()

        _editorControl = Nothing
        _editorVisible = False

        OnPropertyChanged("HasEditor")
        OnPropertyChanged("EditorControl")
        OnPropertyChanged("EditorVisible")
        OnPropertyChanged("DebugInfo")
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(prop As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(prop))
    End Sub

End Class
