' Stand-in for the Jacobi.Vst.Core.Host interfaces: what a host implements so a plug-in can call it.

Imports Jacobi.Vst.Core

Namespace Jacobi.Vst.Core.Host

    ''' <summary>A loaded plug-in as the host's command stub knows it.</summary>
    Public Interface IVstPluginContext
    End Interface

    ''' <summary>The host side handed to a plug-in when it is loaded.</summary>
    Public Interface IVstHostCommandStub
        Property PluginContext As IVstPluginContext
        ReadOnly Property Commands As IVstHostCommands20
    End Interface

    ''' <summary>Host calls of VST 1.0.</summary>
    Public Interface IVstHostCommands10
        Function GetCurrentPluginID() As Integer
        Function GetVersion() As Integer
        Sub ProcessIdle()
        Sub SetParameterAutomated(index As Integer, value As Single)
    End Interface

    ''' <summary>Host calls of VST 2.x.</summary>
    Public Interface IVstHostCommands20
        Inherits IVstHostCommands10
        Function BeginEdit(index As Integer) As Boolean
        Function CanDo(query As String) As VstCanDoResult
        Function CloseFileSelector(fileSelect As VstFileSelect) As Boolean
        Function EndEdit(index As Integer) As Boolean
        Function GetAutomationState() As VstAutomationStates
        Function GetBlockSize() As Integer
        Function GetDirectory() As String
        Function GetInputLatency() As Integer
        Function GetLanguage() As VstHostLanguage
        Function GetOutputLatency() As Integer
        Function GetProcessLevel() As VstProcessLevels
        Function GetProductString() As String
        Function GetSampleRate() As Single
        Function GetTimeInfo(filterFlags As VstTimeInfoFlags) As VstTimeInfo
        Function GetVendorString() As String
        Function GetVendorVersion() As Integer
        Function IoChanged() As Boolean
        Function OpenFileSelector(fileSelect As VstFileSelect) As Boolean
        Function ProcessEvents(events As VstEvent()) As Boolean
        Function SizeWindow(width As Integer, height As Integer) As Boolean
        Function UpdateDisplay() As Boolean
    End Interface

End Namespace
