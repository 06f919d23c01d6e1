' Stand-in for the Jacobi.Vst.Core library: only the types the project's VST host files use.

Namespace Jacobi.Vst.Core

    Public Enum VstCanDoResult
        Unknown = 0
    End Enum

    Public Enum VstAutomationStates
        Off = 0
    End Enum

    Public Enum VstHostLanguage
        NotSupported = 0
    End Enum

    Public Enum VstProcessLevels
        Unknown = 0
    End Enum

    <Flags>
    Public Enum VstTimeInfoFlags
        None = 0
    End Enum

    ''' <summary>Transport and tempo information a host may hand a plug-in.</summary>
    Public Class VstTimeInfo
    End Class

    ''' <summary>An event (MIDI and the like) passed between plug-in and host.</summary>
    Public Class VstEvent
    End Class

    ''' <summary>A plug-in's request for a file selector.</summary>
    Public Class VstFileSelect
        Public Property Command As Integer
    End Class

    ''' <summary>What a plug-in tells its host about itself.</summary>
    Public Class VstPluginInfo
        Public Property ParameterCount As Integer
        Public Property AudioInputCount As Integer
        Public Property AudioOutputCount As Integer
    End Class

    ''' <summary>One channel of single-precision samples.</summary>
    Public Class VstAudioBuffer
        Private ReadOnly _samples As Single()

        Public Sub New(sampleCount As Integer)
            _samples = New Single(sampleCount - 1) {}
        End Sub

        Public ReadOnly Property SampleCount As Integer
            Get
                Return _samples.Length
            End Get
        End Property

        Default Public Property Item(index As Integer) As Single
            Get
                Return _samples(index)
            End Get
            Set(value As Single)
                _samples(index) = value
            End Set
        End Property
    End Class

    ''' <summary>One channel of double-precision samples.</summary>
    Public Class VstAudioPrecisionBuffer
        Private ReadOnly _samples As Double()

        Public Sub New(sampleCount As Integer)
            _samples = New Double(sampleCount - 1) {}
        End Sub

        Public ReadOnly Property SampleCount As Integer
            Get
                Return _samples.Length
            End Get
        End Property

        Default Public Property Item(index As Integer) As Double
            Get
                Return _samples(index)
            End Get
            Set(value As Double)
                _samples(index) = value
            End Set
        End Property
    End Class

End Namespace
