''' <summary>Settings AudioEngine.Start opens its streams with.</summary>
Public Class AudioEngineConfig
    Public Property InputDeviceId As String
    Public Property OutputDeviceId As String
    Public Property MonitorDeviceId As String
    Public Property UseAsio As Boolean
    Public Property UseNAudio As Boolean
    Public Property AsioDriverName As String
    Public Property SampleRate As Integer = 48000
    ''' <summary>
    ''' At the default 48000 Hz, a 256-frame buffer holds 256 / 48000 ≈ 5.3 ms of audio.
    ''' </summary>
    Public Property BufferSize As Integer = 256
    Public Property Channels As Integer = 2
    Public Property WasapiLatencyMs As Integer
    Public Property WasapiExclusive As Boolean
End Class
