' Stand-in for the Jacobi.Vst.Host.Interop library. A real VST2 plug-in is a native Windows DLL that cannot be
' loaded here, so any existing file opens as the small stereo plug-in below (Gain, Drive, Mix; no editor).

Imports Jacobi.Vst.Core
Imports Jacobi.Vst.Core.Host

Namespace Jacobi.Vst.Host.Interop

    ''' <summary>A loaded plug-in: its command stub, until disposed.</summary>
    Public NotInheritable Class VstPluginContext
        Implements IVstPluginContext, IDisposable

        Private _pluginCommandStub As VstPluginCommandStub

        Private Sub New()
            _pluginCommandStub = New VstPluginCommandStub()
        End Sub

        ''' <summary>
        ''' Throws when the file does not exist. The stand-in plug-in makes no calls back to the host,
        ''' so the host's stub is not kept.
        ''' </summary>
        Public Shared Function Create(pluginPath As String, hostCommandStub As IVstHostCommandStub) As VstPluginContext
            If Not File.Exists(pluginPath) Then Throw New FileNotFoundException("VST plug-in not found.", pluginPath)
            Return New VstPluginContext()
        End Function

        Public ReadOnly Property PluginCommandStub As VstPluginCommandStub
            Get
                Return _pluginCommandStub
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            _pluginCommandStub = Nothing
        End Sub

    End Class

    ''' <summary>The plug-in side as the host sees it: what it declares, and its commands.</summary>
    Public NotInheritable Class VstPluginCommandStub

        Public Sub New()
            Commands = New VstPluginCommands()
            PluginInfo = New VstPluginInfo With {
                .ParameterCount = Commands.ParameterCount,
                .AudioInputCount = 2,
                .AudioOutputCount = 2
            }
        End Sub

        Public ReadOnly Property Commands As VstPluginCommands
        Public ReadOnly Property PluginInfo As VstPluginInfo

    End Class

    ''' <summary>
    ''' The plug-in's commands, which the host finds by name. Drive saturates the signal, Mix blends
    ''' the saturated signal with the dry one, Gain sets the output level. Values are normalised to
    ''' 0..1 as VST parameters are; the plug-in keeps no state between blocks.
    ''' </summary>
    Public NotInheritable Class VstPluginCommands

        Private ReadOnly _names As String() = {"Gain", "Drive", "Mix"}
        Private ReadOnly _labels As String() = {"dB", "%", "%"}
        ' Gain 0.5 is 0 dB; Drive 0 still rounds peaks off a little (tanh); Mix 1 is all wet.
        Private ReadOnly _values As Single() = {0.5F, 0.0F, 1.0F}

        Friend ReadOnly Property ParameterCount As Integer
            Get
                Return _names.Length
            End Get
        End Property

        ' Opening, switching on and starting change nothing in a plug-in without state, and its
        ' processing does not depend on the sample rate or block size.
        Public Sub Open()
        End Sub

        Public Sub Close()
        End Sub

        Public Sub SetSampleRate(sampleRate As Single)
        End Sub

        Public Sub SetBlockSize(blockSize As Integer)
        End Sub

        Public Sub MainsChanged(onoff As Boolean)
        End Sub

        Public Sub StartProcess()
        End Sub

        Public Sub StopProcess()
        End Sub

        Public Sub ProcessReplacing(inputs As VstAudioBuffer(), outputs As VstAudioBuffer())
            For ch = 0 To Math.Min(inputs.Length, outputs.Length) - 1
                For i = 0 To Math.Min(inputs(ch).SampleCount, outputs(ch).SampleCount) - 1
                    outputs(ch)(i) = CSng(Shape(inputs(ch)(i)))
                Next
            Next
        End Sub

        Public Sub ProcessReplacing(inputs As VstAudioPrecisionBuffer(), outputs As VstAudioPrecisionBuffer())
            For ch = 0 To Math.Min(inputs.Length, outputs.Length) - 1
                For i = 0 To Math.Min(inputs(ch).SampleCount, outputs(ch).SampleCount) - 1
                    outputs(ch)(i) = Shape(inputs(ch)(i))
                Next
            Next
        End Sub

        Private Function Shape(x As Double) As Double
            Dim wet = Math.Tanh((1.0 + 9.0 * _values(1)) * x)
            Return ((1.0 - _values(2)) * x + _values(2) * wet) * Math.Pow(10.0, GainDb() / 20.0)
        End Function

        ' -24 dB at 0, 0 dB at 0.5, +24 dB at 1.
        Private Function GainDb() As Double
            Return -24.0 + 48.0 * _values(0)
        End Function

        Public Function GetParameter(index As Integer) As Single
            Return _values(index)
        End Function

        Public Sub SetParameter(index As Integer, value As Single)
            _values(index) = Math.Clamp(value, 0.0F, 1.0F)
        End Sub

        Public Function GetParameterName(index As Integer) As String
            Return _names(index)
        End Function

        Public Function GetParameterLabel(index As Integer) As String
            Return _labels(index)
        End Function

        Public Function GetParameterDisplay(index As Integer) As String
            Dim inv = Globalization.CultureInfo.InvariantCulture
            If index = 0 Then Return GainDb().ToString("0.0", inv)
            Return (_values(index) * 100.0F).ToString("0", inv)
        End Function

    End Class

    ''' <summary>One single-precision buffer per channel, each bufferSize samples long.</summary>
    Public NotInheritable Class VstAudioBufferManager

        Public Sub New(bufferCount As Integer, bufferSize As Integer)
            Dim list(bufferCount - 1) As VstAudioBuffer
            For i = 0 To bufferCount - 1
                list(i) = New VstAudioBuffer(bufferSize)
            Next
            Buffers = list
        End Sub

        Public ReadOnly Property Buffers As VstAudioBuffer()

    End Class

    ''' <summary>One double-precision buffer per channel, each bufferSize samples long.</summary>
    Public NotInheritable Class VstAudioPrecisionBufferManager

        Public Sub New(bufferCount As Integer, bufferSize As Integer)
            Dim list(bufferCount - 1) As VstAudioPrecisionBuffer
            For i = 0 To bufferCount - 1
                list(i) = New VstAudioPrecisionBuffer(bufferSize)
            Next
            Buffers = list
        End Sub

        Public ReadOnly Property Buffers As VstAudioPrecisionBuffer()

    End Class

End Namespace
