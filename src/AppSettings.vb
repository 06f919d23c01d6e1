Imports System.ComponentModel

''' <summary>
''' Persistent application settings shape.
''' </summary>
Public Class AppSettings
    Public Property Version As Integer = 1

    Public Property FirstRunCompleted As Boolean
    Public Property SimpleMode As Boolean = True
    Public Property AutoStart As Boolean
    ''' <summary>
    ''' Device IDs start as Nothing.
    ''' </summary>
    Public Property InputDeviceId As String
    Public Property OutputDeviceId As String
    Public Property MonitorDeviceId As String

    ' Audio backend (WASAPI or ASIO)
    Public Property UseAsio As Boolean
    Public Property AsioDriver As String
    Public Property WasapiExclusive As Boolean
    Public Property WasapiLatencyMs As Integer = 20
    Public Property SampleRate As Integer = 48000
    ''' <summary>
    ''' At the default 48000 Hz, 128 frames is about 2.67 ms of audio per buffer.
    ''' </summary>
    Public Property BufferSize As Integer = 128
    Public Property Channels As Integer = 2
    Public Property QualityPreset As String = "Balanced"
    Public Property SelectedPresetKey As String
    Public Property MuteWhileRecording As Boolean

    Public Property PreRecordPath As String
    Public Property PostRecordPath As String
    ''' <summary>
    ''' Software input gain in dB applied to the audio engine before effects.
    ''' Used to boost weak USB microphone input without touching Windows volume.
    ''' </summary>
    Public Property InputGainDb As Single
    ''' <summary>
    ''' No initializer, so this stays Nothing until assigned or loaded; readers must handle Nothing.
    ''' </summary>
    Public Property Pedals As List(Of PedalData)

    ' MIDI
    Public Property MidiDevice As String
    ''' <summary>
    ''' Also Nothing until assigned or loaded.
    ''' </summary>
    Public Property MidiBindings As List(Of MidiBindingData)
    ''' <summary>MIDI output port name for LED feedback (pedal state indicators).</summary>
    Public Property MidiFeedbackOutput As String

    ' Noise removal
    Public Property NoiseRemoval As Boolean
    Public Property NoiseRemovalStrength As Single = 1.0F
    Public Property TakeLatencyOffsetMs As Integer
    Public Property TrackVolume As Single = 0.8F
    Public Property SendTrackToStream As Boolean
End Class

''' <summary>
''' Metadata for a single preset tile in the horizontal carousel.
''' </summary>
Public Class PresetTile
    Implements INotifyPropertyChanged

    Private _Key As String
    Private _Description As String
    Private _Category As String
    Private _isLocked As Boolean
    ''' <summary>
    ''' Only IsLocked notifies; changes to Key, Description or Category after binding are not
    ''' reported to the view.
    ''' </summary>
    Public Property Key As String
        Get
            Return _Key
        End Get
        Set(value As String)
            _Key = value
        End Set
    End Property
    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            _Description = value
        End Set
    End Property
    Public Property Category As String
        Get
            Return _Category
        End Get
        Set(value As String)
            _Category = value
        End Set
    End Property
    Public Property IsLocked As Boolean
        Get
            Return _isLocked
        End Get
        Set(value As Boolean)
            ' Raises PropertyChanged only on an actual change, so setting the same lock state
            ' again triggers no refresh.
            If _isLocked <> value Then
                _isLocked = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsLocked)))
            End If
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class

''' <summary>
''' Minimal persisted shape of a user pedal.
''' </summary>
Public Class PedalData
    Public Property Name As String
    ''' <summary>
    ''' The pedal's chain is kept as raw JSON text, not as typed objects.
    ''' </summary>
    Public Property ChainJson As String
End Class
