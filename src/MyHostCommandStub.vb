' Acts as the host that a loaded plug-in calls back into. The stub owns one nested command object,
' and that object receives every host query from the plug-in. Each query is turned into a text
' message and raised through PluginCalled. Queries are then answered with fixed values, or with
' the stub's current SampleRate and BlockSize. Parameter automation and window resize requests are
' also forwarded as their own events. The nested commands reach back through Friend raise helpers,
' so the constructor builds them from Me. PluginContext is only stored and returned.
Imports Jacobi.Vst.Core
Imports Jacobi.Vst.Core.Host

''' <summary>
''' Minimal host side for a loaded plug-in: answers the plug-in's host queries with fixed
''' values, reports every call through <see cref="PluginCalled"/> and forwards parameter
''' automation and editor resize requests.
''' </summary>
Friend NotInheritable Class MyHostCommandStub : Implements IVstHostCommandStub

    Private _pluginContext As IVstPluginContext
    ''' <summary>
    ''' Created once in the constructor and never replaced, so Commands always hands out the same
    ''' instance bound to this stub.
    ''' </summary>
    Private ReadOnly _commands As IVstHostCommands20

    ''' <summary>
    ''' These defaults hold until a caller changes the properties. GetSampleRate and GetBlockSize
    ''' read them on every call, so a later change is seen by the plug-in's next query.
    ''' </summary>
    Public Sub New()
        SampleRate = 48000.0F
        BlockSize = 1024
        ' Passing Me lets each command method raise events on this stub. The commands read
        ' SampleRate and BlockSize only when called, not here.
        _commands = New MyHostCommands(Me)
    End Sub

    Public Property SampleRate As Single
    Public Property BlockSize As Integer

    ''' <summary>
    ''' Raised after PluginCalled for the same SetParameterAutomated call. The index and value are
    ''' passed through unchanged, with no range check.
    ''' </summary>
    Public Event ParameterAutomated As Action(Of Integer, Single)

    ''' <summary>
    ''' RaiseEvent works only inside the declaring class, so the nested commands raise this event
    ''' through this Friend helper.
    ''' </summary>
    Friend Sub RaiseParameterAutomated(index As Integer, value As Single)
        RaiseEvent ParameterAutomated(index, value)
    End Sub

    ''' <summary>
    ''' Raised synchronously on the thread the plug-in calls from, so handlers finish before the
    ''' host's answer returns to the plug-in.
    ''' </summary>
    Public Event PluginCalled As EventHandler(Of PluginCalledEventArgs)

    Private Sub RaisePluginCalled(msg As String)
        RaiseEvent PluginCalled(Me, New PluginCalledEventArgs(msg))
    End Sub

    Public Event SizeWindow As EventHandler(Of SizeWindowEventArgs)

    Friend Sub RaiseSizeWindow(width As Integer, height As Integer)
        RaiseEvent SizeWindow(Me, New SizeWindowEventArgs(width, height))
    End Sub

    Public Property PluginContext As IVstPluginContext Implements IVstHostCommandStub.PluginContext
        Get
            Return _pluginContext
        End Get
        Set(value As IVstPluginContext)
            _pluginContext = value
        End Set
    End Property

    Public ReadOnly Property Commands As IVstHostCommands20 Implements IVstHostCommandStub.Commands
        Get
            Return _commands
        End Get
    End Property

    ''' <summary>
    ''' Every method raises PluginCalled first, with a message built from its name and arguments. It
    ''' then returns a fixed answer or a value read from the stub.
    ''' </summary>
    Private NotInheritable Class MyHostCommands : Implements IVstHostCommands20

        Private ReadOnly _stub As MyHostCommandStub

        Public Sub New(stub As MyHostCommandStub)
            _stub = stub
        End Sub

        ''' <summary>
        ''' The index is only logged, and the answer is always False.
        ''' </summary>
        Public Function BeginEdit(index As Integer) As Boolean Implements IVstHostCommands20.BeginEdit
            _stub.RaisePluginCalled("BeginEdit(" & index & ")")
            Return False
        End Function

        Public Function CanDo(query As String) As VstCanDoResult Implements IVstHostCommands20.CanDo
            _stub.RaisePluginCalled("CanDo(" & query & ")")
            ' Unknown is returned for any query string, so the plug-in gets no capability
            ' confirmed.
            Return VstCanDoResult.Unknown
        End Function

        Public Function CloseFileSelector(fileSelect As VstFileSelect) As Boolean Implements IVstHostCommands20.CloseFileSelector
            ' A null selector logs as "null" instead of throwing when Command is read.
            Dim command As String = If(fileSelect IsNot Nothing, fileSelect.Command.ToString(), "null")
            _stub.RaisePluginCalled("CloseFileSelector(" & command & ")")
            Return False
        End Function

        Public Function EndEdit(index As Integer) As Boolean Implements IVstHostCommands20.EndEdit
            _stub.RaisePluginCalled("EndEdit(" & index & ")")
            Return False
        End Function

        Public Function GetAutomationState() As VstAutomationStates Implements IVstHostCommands20.GetAutomationState
            _stub.RaisePluginCalled("GetAutomationState()")
            Return VstAutomationStates.Off
        End Function

        Public Function GetBlockSize() As Integer Implements IVstHostCommands20.GetBlockSize
            _stub.RaisePluginCalled("GetBlockSize()")
            ' Reads the stub's property at call time rather than a copy taken at construction.
            Return _stub.BlockSize
        End Function

        Public Function GetDirectory() As String Implements IVstHostCommands20.GetDirectory
            _stub.RaisePluginCalled("GetDirectory()")
            ' Reports the application's base directory, not the plug-in's own location.
            Return AppDomain.CurrentDomain.BaseDirectory
        End Function

        Public Function GetInputLatency() As Integer Implements IVstHostCommands20.GetInputLatency
            _stub.RaisePluginCalled("GetInputLatency()")
            Return 0
        End Function

        Public Function GetLanguage() As VstHostLanguage Implements IVstHostCommands20.GetLanguage
            _stub.RaisePluginCalled("GetLanguage()")
            Return VstHostLanguage.NotSupported
        End Function

        Public Function GetOutputLatency() As Integer Implements IVstHostCommands20.GetOutputLatency
            _stub.RaisePluginCalled("GetOutputLatency()")
            Return 0
        End Function

        Public Function GetProcessLevel() As VstProcessLevels Implements IVstHostCommands20.GetProcessLevel
            _stub.RaisePluginCalled("GetProcessLevel()")
            Return VstProcessLevels.Unknown
        End Function

        Public Function GetProductString() As String Implements IVstHostCommands20.GetProductString
            _stub.RaisePluginCalled("GetProductString()")
            Return "VST.NET"
        End Function

        Public Function GetSampleRate() As Single Implements IVstHostCommands20.GetSampleRate
            _stub.RaisePluginCalled("GetSampleRate()")
            Return _stub.SampleRate
        End Function

        Public Function GetTimeInfo(filterFlags As VstTimeInfoFlags) As VstTimeInfo Implements IVstHostCommands20.GetTimeInfo
            _stub.RaisePluginCalled("GetTimeInfo(" & filterFlags.ToString() & ")")
            ' Returns Nothing whatever flags are asked for, so the plug-in gets no time
            ' information.
            Return Nothing
        End Function

        Public Function GetVendorString() As String Implements IVstHostCommands20.GetVendorString
            _stub.RaisePluginCalled("GetVendorString()")
            Return "CalleRix"
        End Function

        Public Function GetVendorVersion() As Integer Implements IVstHostCommands20.GetVendorVersion
            _stub.RaisePluginCalled("GetVendorVersion()")
            Return 1000
        End Function

        Public Function IoChanged() As Boolean Implements IVstHostCommands20.IoChanged
            _stub.RaisePluginCalled("IoChanged()")
            Return False
        End Function

        Public Function OpenFileSelector(fileSelect As VstFileSelect) As Boolean Implements IVstHostCommands20.OpenFileSelector
            Dim command As String = If(fileSelect IsNot Nothing, fileSelect.Command.ToString(), "null")
            _stub.RaisePluginCalled("OpenFileSelector(" & command & ")")
            Return False
        End Function

        Public Function ProcessEvents(events As VstEvent()) As Boolean Implements IVstHostCommands20.ProcessEvents
            ' A null array counts as 0. Only the count is logged, and the events themselves are
            ' dropped.
            Dim count As Integer = If(events IsNot Nothing, events.Length, 0)
            _stub.RaisePluginCalled("ProcessEvents(" & count & ")")
            Return False
        End Function

        Public Function SizeWindow(width As Integer, height As Integer) As Boolean Implements IVstHostCommands20.SizeWindow
            ' Logs the request first, then forwards the size unchanged to SizeWindow handlers,
            ' while still answering False.
            _stub.RaisePluginCalled("SizeWindow(" & width & "," & height & ")")
            _stub.RaiseSizeWindow(width, height)
            Return False
        End Function

        Public Function UpdateDisplay() As Boolean Implements IVstHostCommands20.UpdateDisplay
            _stub.RaisePluginCalled("UpdateDisplay()")
            Return False
        End Function

        Public Function GetCurrentPluginID() As Integer Implements IVstHostCommands10.GetCurrentPluginID
            _stub.RaisePluginCalled("GetCurrentPluginID()")
            Return 0
        End Function

        Public Function GetVersion() As Integer Implements IVstHostCommands10.GetVersion
            _stub.RaisePluginCalled("GetVersion()")
            Return 1000
        End Function

        Public Sub ProcessIdle() Implements IVstHostCommands10.ProcessIdle
            _stub.RaisePluginCalled("ProcessIdle()")
        End Sub

        Public Sub SetParameterAutomated(index As Integer, value As Single) Implements IVstHostCommands10.SetParameterAutomated
            ' Raises two events in order: the generic log message first, then ParameterAutomated
            ' with the same index and value.
            _stub.RaisePluginCalled("SetParameterAutomated(" & index & "," & value & ")")
            _stub.RaiseParameterAutomated(index, value)
        End Sub

    End Class

End Class

''' <summary>
''' Carries one message built by the commands, for example "SizeWindow(640,480)" for a 640 by 480
''' resize request.
''' </summary>
Friend NotInheritable Class PluginCalledEventArgs
    Inherits EventArgs

    Public Sub New(text As String)
        Message = text
    End Sub

    Public ReadOnly Property Message As String

End Class

''' <summary>
''' Holds the size exactly as the plug-in asked for it, with no validation of zero or negative
''' values.
''' </summary>
Friend NotInheritable Class SizeWindowEventArgs
    Inherits EventArgs

    Public Sub New(newWidth As Integer, newHeight As Integer)
        Width = newWidth
        Height = newHeight
    End Sub

    Public ReadOnly Property Width As Integer

    Public ReadOnly Property Height As Integer

End Class
