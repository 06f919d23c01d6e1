' Hosts one VST plugin through Jacobi.Vst's interop context and drives its commands by reflection
' over the plugin stub's Commands object. Load creates the context, caches MethodInfo handles for
' lifecycle, processing, parameter and editor calls, runs open, sample rate, block size, mains on
' and start in that order, and builds input and output buffer arrays from buffer managers. Process
' cuts each host block into plugin-sized chunks, copies samples into the plugin buffers, invokes
' ProcessReplacing and copies the result back. Unload reverses that startup and clears every
' cached handle, and Load calls it first, so one instance can be reloaded. Diagnostic lines pass
' through a concurrent queue and are flushed, throttled, into an observable collection for UI
' binding.
Imports System
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Threading
Imports Jacobi.Vst.Core.Host
Imports Jacobi.Vst.Host.Interop
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel

Friend Partial Class VstPluginHost
    Implements IDisposable

    ' Legacy-style accessors so callers can reference VstPluginHost.VerboseDebug
    Public Shared Property VerboseDebug As Boolean = False
    ''' <summary>
    ''' When True, Process watches channel 0 for output that matches its input and, after eight such
    ''' chunks in a row, swaps to the double-precision ProcessReplacing if one was found.
    ''' </summary>
    Public Shared Property AutoSwitchPrecision As Boolean = False  ' experimental auto-switch

    ''' <summary>
    ''' _hostStub carries sample rate, block size and the context and forwards parameter automation,
    ''' _ctx holds the loaded plugin and is disposed in Unload, and _cmd is the Commands object
    ''' every cached MethodInfo is invoked on; _cmd being set is what IsLoaded reports.
    ''' </summary>
    Private _hostStub As MyHostCommandStub
    Private _ctx As VstPluginContext
    Private _stub As Object
    Private _cmd As Object
    Private _pluginPath As String

    ' Core member fields used by CacheMethods and later methods
    Private _miOpen As MethodInfo, _miClose As MethodInfo
    ''' <summary>
    ''' Any handle is Nothing when CacheMethods finds no match, and SafeCall treats a Nothing handle
    ''' as a call that does nothing and returns Nothing, so a plugin lacking a command simply skips
    ''' that step.
    ''' </summary>
    Private _miSetSampleRate As MethodInfo, _miSetBlockSize As MethodInfo
    Private _miMainsChanged As MethodInfo, _miStartProcess As MethodInfo, _miStopProcess As MethodInfo
    Private _miProcessReplacing As MethodInfo
    Private _miGetParameterCount As MethodInfo, _miGetParameter As MethodInfo, _miSetParameter As MethodInfo
    Private _miGetParameterName As MethodInfo, _miGetParameterLabel As MethodInfo, _miGetParameterDisplay As MethodInfo
    Private _miEditorOpen As MethodInfo, _miEditorClose As MethodInfo, _miEditorGetRect As MethodInfo, _miEditorIdle As MethodInfo
    ''' <summary>
    ''' Holds the VstAudioPrecisionBuffer overload, when one exists, as the target for the
    ''' auto-switch in Process.
    ''' </summary>
    Private _precisionProcessMethod As MethodInfo
    ''' <summary>
    ''' Bounds every parameter accessor: indexes outside 0 to _paramCount - 1 never reach the
    ''' plugin.
    ''' </summary>
    Private _paramCount As Integer
    Private _editorOpen As Boolean

    ''' <summary>
    ''' Channel counts come from PluginInfo in Load; SetupBuffers turns zero or negative values into
    ''' usable defaults.
    ''' </summary>
    Private _inChannels As Integer
    Private _outChannels As Integer
    Private _blockSize As Integer
    Private _sampleRate As Integer
    Private _usePrecision As Boolean
    ''' <summary>
    ''' SetupBuffers creates the managers with _blockSize samples per channel, and the two arrays
    ''' are typed to match ProcessReplacing's parameters and passed straight to it on every chunk.
    ''' </summary>
    Private _inMgr As Object
    Private _outMgr As Object
    Private _inBuffers As Array
    Private _outBuffers As Array
    Private _bufferElementType As Type

    'Debugging System
    Private Const MaxDebugLines As Integer = 400
    ''' <summary>
    ''' The queue can be filled from any thread; the observable collection is only changed in
    ''' FlushDebug, which runs on the application's dispatcher when there is one. Both are capped at
    ''' MaxDebugLines, dropping the oldest lines.
    ''' </summary>
    Private ReadOnly _debugQueue As New ConcurrentQueue(Of String)
    Private ReadOnly _debugUi As New ObservableCollection(Of String)
    Private _pendingFlush As Boolean = False
    ''' <summary>
    ''' Both hold DateTime.UtcNow ticks, 100 ns each, for the flush throttle and the process-error
    ''' throttle.
    ''' </summary>
    Private _lastFlush As Long = 0
    Private _lastProcessErrTicks As Long = 0

    ''' <summary>
    ''' The same collection instance lives as long as the object, and Load clears it rather than
    ''' replacing it, so a binding made once keeps receiving lines.
    ''' </summary>
    Public ReadOnly Property DebugInfo As IEnumerable(Of String)
        Get
            ' Expose the collection directly so bindings can watch item add/remove
            Return _debugUi
        End Get
    End Property

    ''' <summary>
    ''' Filters, rate-limits and queues one diagnostic line. Unless VerboseDebug is set, messages
    ''' with the four per-chunk or per-setup prefixes are dropped so the list is not flooded.
    ''' </summary>
    Private Sub AddDebug(msg As String)
        If VerboseDebug OrElse (Not msg.StartsWith("ProcessReplacing element type") AndAlso
                                 Not msg.StartsWith("Buffers ready") AndAlso
                                 Not msg.StartsWith("FindSampleArray") AndAlso
                                 Not msg.StartsWith("Auto-switching")) Then
            'Major Process Errors Handled
            If msg.StartsWith("Process ex") Then
                ' Process exceptions can repeat on every chunk, so only one is kept per 2,500,000
                ' ticks, i.e. 250 ms; an error 100 ms after the last kept one is discarded and the
                ' stored time stays unchanged.
                Dim nowTicks = DateTime.UtcNow.Ticks
                If nowTicks - _lastProcessErrTicks < 2500000 Then
                    Return
                End If
                _lastProcessErrTicks = nowTicks
            End If
            Dim line = $"[{DateTime.Now:HH:mm:ss.fff}] {msg}"
            ' With more than 400 lines waiting, the oldest are dequeued until 400 remain.
            _debugQueue.Enqueue(line)
            ' Trim queue
            While _debugQueue.Count > MaxDebugLines
                Dim dropped As String = Nothing
                _debugQueue.TryDequeue(dropped)
            End While
            QueueFlush()
        End If
    End Sub
    ''' <summary>
    ''' Lets other parts of the program write through the same filter and throttle.
    ''' </summary>
    Friend Sub Log(msg As String)
        AddDebug(msg)
    End Sub

    ''' <summary>
    ''' Schedules at most one flush at a time and no more than one per 1,000,000 ticks, about 100
    ''' ms. Lines arriving inside that window stay queued until some later message passes the
    ''' throttle.
    ''' </summary>
    Private Sub QueueFlush()
        If _pendingFlush Then Exit Sub
        Dim now = DateTime.UtcNow.Ticks
        If now - _lastFlush < 1000000 Then Exit Sub ' ~100 ms throttle
        _pendingFlush = True
        _lastFlush = now

        ' With no WPF Application, or when already on its thread, the flush runs inline; otherwise
        ' it is posted at Background priority so the collection is changed on the dispatcher
        ' thread.
        Dim disp = System.Windows.Application.Current?.Dispatcher
        If disp Is Nothing OrElse disp.CheckAccess() Then
            FlushDebug()
        Else
            disp.BeginInvoke(DispatcherPriority.Background, New Action(AddressOf FlushDebug))
        End If

    End Sub

    ''' <summary>
    ''' Drains the queue into a local list before appending, so lines queued during the append wait
    ''' for a later flush; afterwards the collection is trimmed from the front to 400 entries.
    ''' </summary>
    Private Sub FlushDebug()
        ' Cleared before draining so a message queued while this runs can schedule another flush.
        _pendingFlush = False

        Dim localItems As New List(Of String)
        Dim item As String = Nothing
        While _debugQueue.TryDequeue(item)
            localItems.Add(item)
        End While

        For Each line In localItems
            _debugUi.Add(line)
        Next

        While _debugUi.Count > MaxDebugLines
            _debugUi.RemoveAt(0)
        End While
    End Sub

    Public ReadOnly Property IsLoaded As Boolean
        Get
            Return _cmd IsNot Nothing
        End Get
    End Property
    ''' <summary>
    ''' True once CacheMethods has found an editor-open method; it does not mean an editor window is
    ''' showing.
    ''' </summary>
    Public ReadOnly Property HasEditor As Boolean
        Get
            Return _miEditorOpen IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' File name without extension, e.g. C:\fx\Echo.dll gives Echo; Nothing when no path has been
    ''' set.
    ''' </summary>
    Public ReadOnly Property PluginName As String
        Get
            Return If(Not String.IsNullOrWhiteSpace(_pluginPath), Path.GetFileNameWithoutExtension(_pluginPath), Nothing)
        End Get
    End Property
    Public ReadOnly Property ParameterCount As Integer
        Get
            Return _paramCount
        End Get
    End Property
    ''' <summary>
    ''' True when a two-parameter ProcessReplacing taking a VstAudioBuffer or
    ''' VstAudioPrecisionBuffer array was found.
    ''' </summary>
    Public ReadOnly Property CanProcess As Boolean
        Get
            Return _miProcessReplacing IsNot Nothing
        End Get
    End Property
    Public ReadOnly Property OutputChannels As Integer
        Get
            Return _outChannels
        End Get
    End Property

    ''' <summary>
    ''' Raised with a parameter index and value whenever the host stub raises its own
    ''' ParameterAutomated, which Load subscribes to and Unload unsubscribes from.
    ''' </summary>
    Public Event ParameterAutomated As Action(Of Integer, Single)

    Private Sub OnHostParameterAutomated(index As Integer, value As Single)
        RaiseEvent ParameterAutomated(index, value)
    End Sub

    ''' <summary>
    ''' Loads a plugin, replacing any one already loaded since Unload runs first. Each failure is
    ''' logged and ends the load early, leaving IsLoaded False when Commands was not obtained;
    ''' exceptions are caught and logged, never thrown to the caller.
    ''' </summary>
    Public Sub Load(pluginPath As String, sampleRate As Integer, blockSize As Integer)
        Unload()
        _debugUi.Clear()
        AddDebug("Load() called")
        If String.IsNullOrWhiteSpace(pluginPath) Then
            AddDebug("Empty path")
            Return
        End If
        _pluginPath = pluginPath
        If Not IO.File.Exists(_pluginPath) Then
            AddDebug("File missing")
            Return
        End If
        Try
            _sampleRate = sampleRate
            _blockSize = blockSize
            ' The stub is built with rate and block size before VstPluginContext.Create takes it,
            ' and only receives the context once Create has returned it.
            _hostStub = New MyHostCommandStub With {.SampleRate = sampleRate, .BlockSize = blockSize}
            AddHandler _hostStub.ParameterAutomated, AddressOf OnHostParameterAutomated
            _ctx = VstPluginContext.Create(_pluginPath, _hostStub)
            _hostStub.PluginContext = _ctx
            _stub = _ctx.PluginCommandStub
            AddDebug("Stub type: " & _stub.GetType().FullName)

            ' Commands is read by reflection, public or not, and becomes the target of every later
            ' plugin call.
            Dim prop As PropertyInfo = _stub.GetType().GetProperty("Commands", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
            If prop Is Nothing Then
                AddDebug("Commands property not found")
                Return
            End If
            _cmd = prop.GetValue(_stub)
            If _cmd Is Nothing Then
                AddDebug("Commands is null")
                Return
            End If
            AddDebug("Commands object type: " & _cmd.GetType().FullName)

            ' Reflect interfaces implemented by the Commands object before caching It Gets cannot be invoked
            Try
                Dim ifaces = _cmd.GetType().GetInterfaces().Select(Function(iface) iface.Name).ToArray()
                AddDebug("Implements interfaces: " & String.Join(",", ifaces))
            Catch
                ' ignore reflection dump issues
            End Try

            ' Cache fields
            Try
                ' Counts are read from PluginInfo by property name; a missing property yields
                ' Nothing, which CInt turns into 0, so the SetupBuffers defaults and the
                ' GetParameterCount fallback below take over.
                Dim pluginInfoProp = _stub.GetType().GetProperty("PluginInfo", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                ' VSTPluginContext has another way of getting the properties
                ' The issue is that you cant use Getter Setter Methods because Type is set in Stub and not in Command
                ' Commands implements the type for the info
                Dim pluginInfo = If(pluginInfoProp Is Nothing, Nothing, pluginInfoProp.GetValue(_stub))
                If pluginInfo IsNot Nothing Then
                    ' VSTPluginInfo
                    _paramCount = CInt(pluginInfo.GetType().GetProperty("ParameterCount")?.GetValue(pluginInfo))
                    _inChannels = CInt(pluginInfo.GetType().GetProperty("AudioInputCount")?.GetValue(pluginInfo))
                    _outChannels = CInt(pluginInfo.GetType().GetProperty("AudioOutputCount")?.GetValue(pluginInfo))
                    AddDebug($"PluginInfo: Params={_paramCount} InCh={_inChannels} OutCh={_outChannels}")
                End If
            Catch ex As Exception
                AddDebug("PluginInfo ex: " & ex.Message)
            End Try

            ' Methods must be cached before any call; the plugin is then opened, given rate and
            ' block size, switched on with MainsChanged(True) and only then started, the reverse
            ' of what Unload does. The rate is passed as a Single.
            CacheMethods()
            SafeInvoke(_miOpen)
            SafeInvoke(_miSetSampleRate, CSng(sampleRate))
            SafeInvoke(_miSetBlockSize, blockSize)
            SafeInvoke(_miMainsChanged, True)
            SafeInvoke(_miStartProcess)

            ' A zero from PluginInfo falls back to GetParameterCount; a failed call gives Nothing,
            ' which GetInt turns into 0, so every parameter accessor then returns its default.
            If _paramCount = 0 Then
                _paramCount = GetInt(SafeCall(_miGetParameterCount))
                AddDebug("Parameter count (method): " & _paramCount)
            End If
            ' The plugin chunk size is fixed here from the load-time block size and UpdateFormat
            ' keeps it.
            _pluginBlockSize = _blockSize
            SetupBuffers()
        Catch ex As Exception
            AddDebug("Load ex: " & ex.ToString())
        End Try
    End Sub

    ' ----------------- Buffers -----------------
    Private Sub SetupBuffers()
        ' Rebuilds the plugin-side buffer arrays from scratch, so it can run after a format change
        ' or an auto-switch. Everything is cleared first, so a failure leaves both arrays Nothing
        ' and Process retries this setup on its next call.
        _inMgr = Nothing : _outMgr = Nothing : _inBuffers = Nothing : _outBuffers = Nothing : _bufferElementType = Nothing
        ' Unknown counts default to stereo in and as many outputs as inputs, e.g. 0 in and 0 out
        ' becomes 2 and 2, while 1 in and 0 out becomes 1 and 1.
        If _inChannels <= 0 Then _inChannels = 2
        If _outChannels <= 0 Then _outChannels = _inChannels

        If _miProcessReplacing Is Nothing Then
            AddDebug("SetupBuffers: no ProcessReplacing")
            Return
        End If
        Try
            ' The element type of the first parameter decides the sample format, so after the
            ' auto-switch replaces _miProcessReplacing this builds precision buffers.
            Dim ps = _miProcessReplacing.GetParameters()
            Dim inParamType = ps(0).ParameterType
            Dim inElem = inParamType.GetElementType()

            If inElem Is Nothing Then
                AddDebug("Elem type null")
                Return
            End If

            _bufferElementType = inElem
            _usePrecision = inElem.Name.Contains("Precision")
            AddDebug("ProcessReplacing element type: " & inElem.Name & " Precision=" & _usePrecision)

            ' Create managers referencing the chosen buffer type
            If _usePrecision Then
                ' Both managers are constructed by reflection with the channel count and
                ' _blockSize samples per channel.
                _inMgr = Activator.CreateInstance(GetType(VstAudioPrecisionBufferManager), _inChannels, _blockSize)
                _outMgr = Activator.CreateInstance(GetType(VstAudioPrecisionBufferManager), _outChannels, _blockSize)
            Else
                _inMgr = Activator.CreateInstance(GetType(VstAudioBufferManager), _inChannels, _blockSize)
                _outMgr = Activator.CreateInstance(GetType(VstAudioBufferManager), _outChannels, _blockSize)
            End If

            _inBuffers = GetBuffersArray(_inMgr)
            _outBuffers = GetBuffersArray(_outMgr)

            ' Buffers may come back as an Object array from ToArrayObject, which reflection cannot
            ' pass to a typed array parameter, so each side is copied into an array of exactly
            ' that parameter's element type.
            Dim ps2 = _miProcessReplacing.GetParameters()
            If ps2.Length >= 2 Then
                Dim inElemType As Type = ps2(0).ParameterType.GetElementType()
                Dim outElemType As Type = ps2(1).ParameterType.GetElementType()
                _inBuffers = EnsureTypedBufferArray(_inBuffers, inElemType)
                _outBuffers = EnsureTypedBufferArray(_outBuffers, outElemType)
            End If

            If _inBuffers Is Nothing OrElse _outBuffers Is Nothing Then
                AddDebug("Failed to obtain Buffers arrays from managers")
            Else
                AddDebug($"Buffers ready In={_inBuffers.Length} Out={_outBuffers.Length} Block={_blockSize}")
            End If
        Catch ex As Exception
            AddDebug("SetupBuffers ex: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Turns a value into an Array: arrays pass through unchanged, any other IEnumerable is copied
    ''' into a new Object array, and Nothing or a non-enumerable gives Nothing.
    ''' </summary>
    Private Function ToArrayObject(value As Object) As Array
        If value Is Nothing Then Return Nothing
        If TypeOf value Is Array Then Return CType(value, Array)
        Dim enumerable = TryCast(value, IEnumerable)
        If enumerable IsNot Nothing Then
            Dim list As New List(Of Object)()
            For Each itm In enumerable
                list.Add(itm)
            Next
            Return list.ToArray()
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the manager's Buffers property, public or not; a missing property or failed read is
    ''' logged and yields Nothing, which SetupBuffers then reports.
    ''' </summary>
    Private Function GetBuffersArray(manager As Object) As Array
        If manager Is Nothing Then Return Nothing
        ' Prefer property 'Buffers' first
        Dim prop = manager.GetType().GetProperty("Buffers", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        If prop IsNot Nothing Then
            Try
                Dim arr = ToArrayObject(prop.GetValue(manager))
                If arr IsNot Nothing Then Return arr
            Catch ex As Exception
                AddDebug("GetBuffersArray ex: " & ex.Message)
            End Try
        Else
            AddDebug("Buffers property not found on manager type " & manager.GetType().Name)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Converts a reflected return value to Integer, giving 0 for Nothing or anything CInt cannot
    ''' convert.
    ''' </summary>
    Private Function GetInt(obj As Object) As Integer
        If obj Is Nothing Then Return 0
        Try
            Return CInt(obj)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Every plugin call goes through here: a Nothing handle returns Nothing without calling, and
    ''' an exception is logged and also returns Nothing, so callers cannot tell a failure from a
    ''' Nothing result.
    ''' </summary>
    Private Function SafeCall(mi As MethodInfo, ParamArray args() As Object) As Object
        If mi Is Nothing Then Return Nothing
        Try
            Return mi.Invoke(_cmd, args)
        Catch ex As Exception
            AddDebug($"Call ex ({mi.Name}): {ex.Message}")
            Return Nothing
        End Try
    End Function

    Private Sub SafeInvoke(mi As MethodInfo, ParamArray args() As Object)
        SafeCall(mi, args)
    End Sub

    ''' <summary>
    ''' Finds every command by name among all instance methods of the Commands type, public and
    ''' non-public, and logs the signatures of parameter, processing and sample-rate methods to help
    ''' diagnose mismatches.
    ''' </summary>
    Private Sub CacheMethods()
        If _cmd Is Nothing Then Return
        Dim t = _cmd.GetType()
        ' List all methods on Commands
        Dim allMethods = t.GetMethods(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        AddDebug("Commands method count: " & allMethods.Length)

        For Each m In allMethods
            If m.Name.Contains("Parameter") OrElse m.Name.EndsWith("ProcessReplacing") OrElse m.Name.EndsWith("SetSampleRate") Then
                AddDebug("Method sig: " & m.Name & " (" & String.Join(",", m.GetParameters().Select(Function(p) p.ParameterType.Name)) & ") -> " & m.ReturnType.Name)
            End If
        Next

        ' For each name in order, tries an exact match and then a name ending in a dot plus that
        ' name, as explicit interface implementations are named; the first hit wins, so with
        ' EditorOpen then EffEditOpen a qualified ...EditorOpen beats an exact EffEditOpen.
        Dim FindAny = Function(names() As String) As MethodInfo
                          For Each n In names
                              Dim mi = allMethods.FirstOrDefault(Function(mm) mm.Name = n)
                              If mi IsNot Nothing Then Return mi
                              mi = allMethods.FirstOrDefault(Function(mm) mm.Name.EndsWith("." & n))
                              If mi IsNot Nothing Then Return mi
                          Next
                          AddDebug("Not found: " & String.Join("|", names))
                          Return Nothing
                      End Function

        _miOpen = FindAny({"Open"})
        _miClose = FindAny({"Close"})
        _miSetSampleRate = FindAny({"SetSampleRate"})
        _miSetBlockSize = FindAny({"SetBlockSize"})
        _miMainsChanged = FindAny({"MainsChanged"})
        _miStartProcess = FindAny({"StartProcess"})
        _miStopProcess = FindAny({"StopProcess"})

        ' Prefer single-precision ProcessReplacing (VstAudioBuffer)
        Dim singleProcess = allMethods.FirstOrDefault(Function(mm) mm.Name.EndsWith("ProcessReplacing") AndAlso mm.GetParameters().Length = 2 AndAlso mm.GetParameters()(0).ParameterType.IsArray AndAlso mm.GetParameters()(0).ParameterType.GetElementType().Name = "VstAudioBuffer")
        ' Both searches need exactly two parameters and go by the element type name of the first;
        ' the single-precision overload is preferred and the precision one is used only when no
        ' single-precision one exists.
        Dim precisionProcess = allMethods.FirstOrDefault(Function(mm) mm.Name.EndsWith("ProcessReplacing") AndAlso mm.GetParameters().Length = 2 AndAlso mm.GetParameters()(0).ParameterType.IsArray AndAlso mm.GetParameters()(0).ParameterType.GetElementType().Name = "VstAudioPrecisionBuffer")
        _miProcessReplacing = If(singleProcess, precisionProcess)
        If _miProcessReplacing Is Nothing Then
            AddDebug("ProcessReplacing NOT found")
        Else
            AddDebug("Chosen ProcessReplacing: " & _miProcessReplacing.ToString())
        End If
        ' True only when the precision overload was chosen, or when neither was found, in which
        ' case Process returns at once anyway.
        _lastProcessMethodWasPrecision = (_miProcessReplacing Is precisionProcess)


        _miGetParameterCount = FindAny({"GetParameterCount"})
        _miGetParameter = FindAny({"GetParameter"})
        _miSetParameter = FindAny({"SetParameter"})
        _miGetParameterName = FindAny({"GetParameterName"})
        _miGetParameterLabel = FindAny({"GetParameterLabel"})
        _miGetParameterDisplay = FindAny({"GetParameterDisplay"})

        ' Editor methods
        _miEditorOpen = FindAny({"EditorOpen", "EffEditOpen"})
        ' Each editor command accepts either of two names; HasEditor depends only on the open
        ' method being found.
        _miEditorClose = FindAny({"EditorClose", "EffEditClose"})
        _miEditorGetRect = FindAny({"EditorGetRect", "EffEditGetRect"})
        _miEditorIdle = FindAny({"EditorIdle", "EffEditIdle"})

        ' Track chosen method to allow re-setup with precision if needed
        _precisionProcessMethod = precisionProcess
    End Sub

    ' Change the format of the audio processing info
    Public Sub UpdateFormat(sampleRate As Integer, blockSize As Integer)
        ' Re-applies the format: the plugin is stopped and switched off, given the new rate and
        ' block size, switched on and started, then buffers are rebuilt. The blockSize argument is
        ' used only when no plugin block size is set yet, so after Load the original chunk size
        ' stays.
        _sampleRate = sampleRate
        If _pluginBlockSize<=0 Then
            _pluginBlockSize=blockSize
        End If
        If _hostStub IsNot Nothing Then
            _hostStub.SampleRate=sampleRate
            _hostStub.BlockSize=_pluginBlockSize
        End If
        SafeInvoke(_miStopProcess)
        SafeInvoke(_miMainsChanged, False)
        SafeInvoke(_miSetSampleRate, CSng(sampleRate))
        SafeInvoke(_miSetBlockSize, _pluginBlockSize)
        SafeInvoke(_miMainsChanged, True)
        SafeInvoke(_miStartProcess)
        SetupBuffers()
    End Sub

    ''' <summary>
    ''' Chunk length Process hands to the plugin; 0 means unset, and Unload resets it to 0.
    ''' </summary>
    Private _pluginBlockSize As Integer = 0
    ''' <summary>
    ''' Counts consecutive chunks judged pass-through by the auto-switch check.
    ''' </summary>
    Private _passThroughBlocks As Integer = 0
    Private _lastProcessMethodWasPrecision As Boolean = False

    ''' <summary>
    ''' Runs the plugin over frames samples per channel, reading inBufs and writing outBufs from
    ''' index 0. Longer host blocks are cut into chunks, each copied in, processed and copied out at
    ''' the same offset; e.g. 1000 frames with a 256 block gives chunks of 256, 256, 256 and 232.
    ''' </summary>
    Public Sub Process(inBufs As Single()(), outBufs As Single()(), frames As Integer)
        'Error Check
        If frames <= 0 OrElse _miProcessReplacing Is Nothing Then Exit Sub
        ' Without a stored chunk size, the load-time block size, or else this call's frame count,
        ' is used.
        If _pluginBlockSize <= 0 Then _pluginBlockSize = If(_blockSize > 0, _blockSize, frames)
        ' Buffers are rebuilt on demand; if that still fails the call returns and outBufs keep
        ' their contents.
        If _inBuffers Is Nothing OrElse _outBuffers Is Nothing Then SetupBuffers()
        If _inBuffers Is Nothing OrElse _outBuffers Is Nothing Then Exit Sub

        Dim consumed As Integer = 0
        Do While consumed < frames
            Dim thisFrames As Integer = Math.Min(_pluginBlockSize, frames - consumed)

            ' Only channels present on both sides are copied, so a mono host buffer feeding a
            ' stereo plugin fills channel 0 and leaves plugin channel 1 holding its previous
            ' contents.
            For ch As Integer = 0 To Math.Min(_inChannels, inBufs.Length) - 1
                CopyChannelIntoBufferSegment(_inBuffers.GetValue(ch), inBufs(ch), consumed, thisFrames, _pluginBlockSize)
                ' For the final 232-frame chunk above, positions 232 to 255 of each input buffer
                ' are passed to ZeroChannelTail.
                If thisFrames < _pluginBlockSize Then
                    ZeroChannelTail(_inBuffers.GetValue(ch), thisFrames, _pluginBlockSize - thisFrames)
                End If
            Next

            Try
                If _miProcessReplacing.GetParameters().Length = 3 Then
                    _miProcessReplacing.Invoke(_cmd, New Object() {_inBuffers, _outBuffers, _pluginBlockSize})
                Else
                    _miProcessReplacing.Invoke(_cmd, New Object() {_inBuffers, _outBuffers})
                End If
            Catch ex As Exception
                ' A plugin exception ends the whole block, so output frames from this chunk onward
                ' keep whatever the caller put there.
                AddDebug("Process ex: " & ex.Message)
                Exit Do
            End Try

            ' Reads thisFrames samples from the start of each plugin output buffer into the host
            ' buffer at the chunk's offset.
            For ch As Integer = 0 To Math.Min(_outChannels, outBufs.Length) - 1
                CopyChannelOutOfBufferSegment(_outBuffers.GetValue(ch), outBufs(ch), consumed, thisFrames)
            Next

            ' >>> AUTO-FORCE PRECISION LOGIC START (optional) <<<
            If AutoSwitchPrecision AndAlso Not _lastProcessMethodWasPrecision AndAlso _precisionProcessMethod IsNot Nothing Then
                ' Compares channel 0 output with input over this chunk only, summing absolute
                ' differences and absolute input.
                Dim diffSum As Double = 0.0
                Dim signalSum As Double = 0.0

                Dim outSamples As Single() = outBufs(0)
                For i As Integer = consumed To consumed + thisFrames - 1
                    Dim inSample As Single = inBufs(0)(i)
                    Dim outSample As Single = outSamples(i)
                    diffSum += Math.Abs(outSample - inSample)
                    signalSum += Math.Abs(inSample)
                Next

                ' consider pass through if relative diff is tiny vs signal
                If signalSum > 1.0E-3 AndAlso diffSum < signalSum * 0.0005 Then
                    ' A chunk counts as pass-through when the input is not near silence and the
                    ' output differs by under 0.05 percent, e.g. signalSum 20 needs diffSum below
                    ' 0.01; silence or any differing chunk resets the count.
                    _passThroughBlocks += 1
                Else
                    _passThroughBlocks = 0
                End If

                ' After eight such chunks in a row the precision overload takes over, buffers are
                ' rebuilt for its element type and the call returns; later calls use the new
                ' method.
                If _passThroughBlocks >= 8 Then
                    AddDebug("Auto-switching to precision ProcessReplacing")
                    _miProcessReplacing = _precisionProcessMethod
                    _lastProcessMethodWasPrecision = True
                    SetupBuffers() ' rebuild buffers for 64-bit
                    _passThroughBlocks = 0
                    Exit Sub
                End If
            End If
            ' >>> AUTO-FORCE PRECISION LOGIC END <<<

            consumed += thisFrames
        Loop

        Return
    End Sub


    ''' <summary>
    ''' Copies count samples from src, starting at srcOffset, into the start of a plugin buffer,
    ''' trying in turn a sample array found by name, a raw pointer read from the buffer's fields,
    ''' and the buffer's indexer.
    ''' </summary>
    Private Sub CopyChannelIntoBufferSegment(bufferObj As Object, src() As Single, srcOffset As Integer, count As Integer, pluginBlock As Integer)
        If bufferObj Is Nothing Then Exit Sub
        Try
            Dim sampleArray = FindSampleArray(bufferObj)
            If sampleArray IsNot Nothing Then
                If TypeOf sampleArray Is Single() Then
                    Dim dest = CType(sampleArray, Single())
                    ' BlockCopy works in bytes, so offsets and counts are multiplied by 4, the
                    ' size of a Single; srcOffset 256 becomes byte 1024.
                    Buffer.BlockCopy(src, srcOffset * 4, dest, 0, count * 4)
                ElseIf TypeOf sampleArray Is Double() Then
                    ' A Double array is filled element by element, widening each sample.
                    Dim destD = CType(sampleArray, Double())
                    For i = 0 To count - 1
                        destD(i) = src(srcOffset + i)
                    Next
                End If
                ' Once a sample array is found no other route is tried, even when its element type
                ' is neither Single nor Double.
                Exit Sub
            End If

            Dim ptr As IntPtr = IntPtr.Zero
            Dim bufSize As Integer = 0
            Dim canWrite As Boolean = False
            If TryGetDirectBufferInfo(bufferObj, ptr, bufSize, canWrite) Then
                If canWrite Then
                    ' The pointer route writes only when the buffer reports itself writable and
                    ' never past its reported size; count 256 into size 128 copies 128.
                    Dim maxFrames As Integer = Math.Min(count, bufSize)
                    Runtime.InteropServices.Marshal.Copy(src, srcOffset, ptr, maxFrames)
                    Exit Sub
                End If
            End If

            ' The indexer fallback stops at the first sample it cannot set.
            For i = 0 To count - 1
                If Not TrySetSampleByIndexer(bufferObj, i, src(srcOffset + i)) Then Exit For
            Next
        Catch ex As Exception
            AddDebug("CopySegIn ex: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of the copy in: reads count samples from the start of a plugin buffer into dst at
    ''' dstOffset, by the same three routes in the same order.
    ''' </summary>
    Private Sub CopyChannelOutOfBufferSegment(bufferObj As Object, dst() As Single, dstOffset As Integer, count As Integer)
        If bufferObj Is Nothing Then Exit Sub
        Try
            Dim sampleArray = FindSampleArray(bufferObj)
            If sampleArray IsNot Nothing Then
                If TypeOf sampleArray Is Single() Then
                    Dim scSingle = CType(sampleArray, Single())
                    ' Same byte arithmetic as the copy in, with the offset applied on the
                    ' destination side this time.
                    Buffer.BlockCopy(scSingle, 0, dst, dstOffset * 4, count * 4)
                ElseIf TypeOf sampleArray Is Double() Then
                    Dim scDouble = CType(sampleArray, Double())
                    For i = 0 To count - 1
                        dst(dstOffset + i) = CSng(scDouble(i))
                    Next
                End If
                Exit Sub
            End If

            Dim ptr As IntPtr = IntPtr.Zero
            Dim bufSize As Integer = 0
            Dim canWrite As Boolean = False
            If TryGetDirectBufferInfo(bufferObj, ptr, bufSize, canWrite) Then
                ' This route does not consult canWrite and copies the smallest of count, the
                ' buffer size and the room left in dst after dstOffset.
                Dim toCopy As Integer = Math.Min(count, Math.Min(bufSize, dst.Length - dstOffset))
                Runtime.InteropServices.Marshal.Copy(ptr, dst, dstOffset, toCopy)
                Exit Sub
            End If

            ' Indexer values are converted with CSng; the loop ends at the first index that cannot
            ' be read.
            For i = 0 To count - 1
                Dim val As Single = Nothing
                If Not TryGetSampleByIndexer(bufferObj, i, val) Then Exit For
                dst(dstOffset + i) = val
            Next
        Catch ex As Exception
            AddDebug("CopySegOut ex: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Looks for a non-Nothing array-typed property or field, public or not, under a fixed list of
    ''' names, trying the property before the field for each name and returning the first found.
    ''' </summary>
    Private Function FindSampleArray(bufferObj As Object) As Array
        Dim t = bufferObj.GetType()

        ' Property and field names to try
        Dim likelyNames() As String = {
        "Samples", "Buffer", "Data", "ChannelData", "SampleData", "Array",
        "Values", "_samples", "_buffer", "_data"
    }

        For Each nm In likelyNames
            ' Try property
            Dim pi = t.GetProperty(nm, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
            If pi IsNot Nothing Then
                Dim ptype = pi.PropertyType
                If GetType(Array).IsAssignableFrom(ptype) Then
                    Dim arrObj = TryCast(pi.GetValue(bufferObj), Array)
                    If arrObj IsNot Nothing Then Return arrObj
                End If
            End If

            ' Try field
            Dim fi = t.GetField(nm, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
            If fi IsNot Nothing AndAlso GetType(Array).IsAssignableFrom(fi.FieldType) Then
                Dim arrField = TryCast(fi.GetValue(bufferObj), Array)
                If arrField IsNot Nothing Then Return arrField
            End If
        Next

        ' The failure and the type's property names are logged only once per host instance, since
        ' the flag is never set back to False, so a buffer type without such a member does not log
        ' on every chunk.
        If Not _loggedSampleFail Then
            _loggedSampleFail = True
            Try
                Dim props = t.GetProperties(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                Dim names = String.Join(";", props.Select(Function(pp) pp.Name))
                AddDebug("FindSampleArray failed for type " & t.Name & " props=" & names)
            Catch
            End Try
        End If

        Return Nothing
    End Function
    Private _loggedSampleFail As Boolean = False

    ''' <summary>
    ''' Returns 0 for an index outside the cached count, a failed call, or a result CSng cannot
    ''' convert.
    ''' </summary>
    Public Function GetParameterValue(index As Integer) As Single
        If index < 0 OrElse index >= _paramCount Then Return 0.0F
        Dim v = SafeCall(_miGetParameter, index)
        If v Is Nothing Then Return 0.0F
        Try : Return CSng(v) : Catch : Return 0.0F : End Try
    End Function

    ''' <summary>
    ''' Out-of-range indexes are ignored without calling the plugin.
    ''' </summary>
    Public Sub SetParameterValue(index As Integer, value As Single)
        If index < 0 OrElse index >= _paramCount Then Return
        SafeInvoke(_miSetParameter, index, value)
    End Sub

    ''' <summary>
    ''' Each text accessor returns Nothing for an out-of-range index, a failed call or a non-String
    ''' result.
    ''' </summary>
    Public Function GetParameterName(index As Integer) As String
        If index < 0 OrElse index >= _paramCount Then Return Nothing
        Return TryCast(SafeCall(_miGetParameterName, index), String)
    End Function
    Public Function GetParameterLabel(index As Integer) As String
        If index < 0 OrElse index >= _paramCount Then Return Nothing
        Return TryCast(SafeCall(_miGetParameterLabel, index), String)
    End Function
    Public Function GetParameterDisplay(index As Integer) As String
        If index < 0 OrElse index >= _paramCount Then Return Nothing
        Return TryCast(SafeCall(_miGetParameterDisplay, index), String)
    End Function

    Public Function OpenEditor(parentHwnd As IntPtr) As Boolean
        ' This returns False if an editor is already open or there is no editor method. A Boolean
        ' False result counts as failure, and so does Nothing from a method that returns a value,
        ' which is how SafeCall reports an exception.
        If _editorOpen OrElse _miEditorOpen Is Nothing Then Return False
        Dim result = SafeCall(_miEditorOpen, parentHwnd)
        ' Invoke gives Nothing for a method with no return value, so for such a method success
        ' rests on its return type alone.
        Dim success As Boolean = result IsNot Nothing OrElse _miEditorOpen.ReturnType Is GetType(Void)
        If TypeOf result Is Boolean Then success = CBool(result)
        ' The flag blocks a second open until CloseEditor runs.
        If success Then _editorOpen = True
        Return success
    End Function
    ''' <summary>
    ''' Does nothing unless OpenEditor succeeded; the flag is cleared even when the close call
    ''' fails.
    ''' </summary>
    Public Sub CloseEditor()
        If Not _editorOpen Then Exit Sub
        SafeInvoke(_miEditorClose)
        _editorOpen = False
    End Sub
    ''' <summary>
    ''' Gets the editor size from the plugin's rectangle, giving 0, 0 and False when the method is
    ''' missing, throws, returns False or reports an empty rectangle.
    ''' </summary>
    Public Function GetEditorSize(ByRef width As Integer, ByRef height As Integer) As Boolean
        width = 0 : height = 0
        If _miEditorGetRect Is Nothing Then Return False
        Try
            ' The one-element argument array receives the rectangle written to the method's ByRef
            ' parameter, because Invoke copies ByRef results back into the array.
            Dim args(0) As Object
            Dim res = _miEditorGetRect.Invoke(_cmd, args)
            Dim ok As Boolean = True
            If TypeOf res Is Boolean Then ok = CBool(res)
            Dim rectObj = args(0)
            If rectObj Is Nothing OrElse Not ok Then Return False
            Dim t = rectObj.GetType()
            ' Properties are read by name from whatever rectangle type comes back; a missing one
            ' throws and is caught below.
            Dim l = CInt(t.GetProperty("Left").GetValue(rectObj))
            Dim top = CInt(t.GetProperty("Top").GetValue(rectObj))
            Dim r = CInt(t.GetProperty("Right").GetValue(rectObj))
            Dim b = CInt(t.GetProperty("Bottom").GetValue(rectObj))
            ' Negative extents are clamped to 0; Left 10, Right 410, Top 0, Bottom 300 gives 400
            ' by 300 and True.
            width = Math.Max(0, r - l)
            height = Math.Max(0, b - top)
            Return width > 0 AndAlso height > 0
        Catch ex As Exception
            AddDebug("EditorGetRect ex: " & ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Does nothing when no idle method was found.
    ''' </summary>
    Public Sub EditorIdle()
        SafeInvoke(_miEditorIdle)
    End Sub

    ''' <summary>
    ''' Stops, switches off and closes the plugin in reverse of Load's startup, disposes the context
    ''' ignoring any error, detaches the event, and clears every handle and buffer so IsLoaded,
    ''' CanProcess and HasEditor report False. Calling it with nothing loaded only clears fields
    ''' again.
    ''' </summary>
    Public Sub Unload()


        If _cmd IsNot Nothing Then
            SafeInvoke(_miStopProcess)
            SafeInvoke(_miMainsChanged, False)
            SafeInvoke(_miClose)
        End If
        Try : _ctx?.Dispose() : Catch : End Try
        ' Detaching stops the old stub's automation from reaching this object once the plugin is
        ' gone.
        If _hostStub IsNot Nothing Then RemoveHandler _hostStub.ParameterAutomated, AddressOf OnHostParameterAutomated
        _cmd = Nothing : _stub = Nothing : _ctx = Nothing : _hostStub = Nothing
        _pluginBlockSize=0
        _miOpen = Nothing : _miClose = Nothing : _miSetSampleRate = Nothing : _miSetBlockSize = Nothing
        _miMainsChanged = Nothing : _miStartProcess = Nothing : _miStopProcess = Nothing : _miProcessReplacing = Nothing
        _miGetParameterCount = Nothing : _miGetParameter = Nothing : _miSetParameter = Nothing
        _miGetParameterName = Nothing : _miGetParameterLabel = Nothing : _miGetParameterDisplay = Nothing
        _miEditorOpen = Nothing : _miEditorClose = Nothing : _miEditorGetRect = Nothing : _miEditorIdle = Nothing
        _paramCount = 0 : _editorOpen = False
        _inMgr = Nothing : _outMgr = Nothing : _inBuffers = Nothing : _outBuffers = Nothing : _bufferElementType = Nothing
    End Sub

    'Disposal of resources Memory Leaks
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposing does exactly what Unload does, so the object can still be loaded again.
        Unload()
    End Sub

    ' Ensures buffer array uses the expected element type
    Private Function EnsureTypedBufferArray(src As Array, desiredElement As Type) As Array
        ' Returns src unchanged when its element type already matches; otherwise copies each
        ' element into a new array of the desired type, which throws if an element is not of that
        ' type.
        If src Is Nothing Then Return Nothing
        If src.GetType().GetElementType() Is desiredElement Then Return src
        ' Create a new typed array and copy
        Dim len As Integer = src.Length
        Dim dst As Array = Array.CreateInstance(desiredElement, len)
        For i = 0 To len - 1
            dst.SetValue(src.GetValue(i), i)
        Next
        Return dst
    End Function

    ''' <summary>
    ''' Reads buffer fields named handle, size and canWrite by reflection, keeping defaults for any
    ''' that are missing. Returns True only for a non-zero pointer and positive size, and reports
    ''' canWrite separately because only the copy in requires it.
    ''' </summary>
    Private Function TryGetDirectBufferInfo(bufferObj As Object, ByRef ptr As IntPtr, ByRef size As Integer, ByRef canWrite As Boolean) As Boolean
        ptr = IntPtr.Zero
        size = 0
        canWrite = False
        If bufferObj Is Nothing Then Return False
        Dim bufType = bufferObj.GetType()
        Dim handleField = bufType.GetField("handle", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        If handleField IsNot Nothing Then
            Dim h As Object = handleField.GetValue(bufferObj)
            If h IsNot Nothing Then ptr = CType(h, IntPtr)
        End If
        Dim sizeField = bufType.GetField("size", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        If sizeField IsNot Nothing Then
            Dim s As Object = sizeField.GetValue(bufferObj)
            If s IsNot Nothing Then size = CInt(s)
        End If
        Dim canWriteField = bufType.GetField("canWrite", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        If canWriteField IsNot Nothing Then
            Dim cw As Object = canWriteField.GetValue(bufferObj)
            If cw IsNot Nothing Then canWrite = CBool(cw)
        End If
        If ptr = IntPtr.Zero OrElse size <= 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Sets one sample through the type's Item indexer; False when there is no indexer or the set
    ''' throws.
    ''' </summary>
    Private Function TrySetSampleByIndexer(bufferObj As Object, sampleIndex As Integer, value As Single) As Boolean
        Try
            Dim prop = bufferObj.GetType().GetProperty("Item", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
            If prop Is Nothing Then Return False
            prop.SetValue(bufferObj, value, New Object() {sampleIndex})
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads one sample through the Item indexer; False for no indexer, a Nothing value or any
    ''' error, leaving value as it was.
    ''' </summary>
    Private Function TryGetSampleByIndexer(bufferObj As Object, sampleIndex As Integer, ByRef value As Single) As Boolean
        Try
            Dim prop = bufferObj.GetType().GetProperty("Item", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
            If prop Is Nothing Then Return False
            Dim val = prop.GetValue(bufferObj, New Object() {sampleIndex})
            If val Is Nothing Then Return False
            value = CSng(val)
            Return True
        Catch
            Return False
        End Try
    End Function
End Class
