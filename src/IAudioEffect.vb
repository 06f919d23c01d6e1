''' <summary>Interface for audio effects managed within AudioEngine's effect chain.
''' Buffers arrive as separate L/R arrays (passing the same array for both sides is allowed).
''' Process must not allocate and must be real-time safe.</summary>
Public Interface IAudioEffect
    ReadOnly Property Id As Guid
    Property Name As String
    ''' <summary>
    ''' VocoderEffect checks Bypassed once per block, so toggling it takes effect at the next
    ''' block boundary.
    ''' </summary>
    Property Bypassed As Boolean
    ''' <summary>Called when sample rate, block size, or channel count change.</summary>
    Sub Prepare(sampleRate As Integer, blockSize As Integer, channels As Integer)
    ''' <summary>Processes L/R buffers in place.</summary>
    Sub Process(left As Single(), right As Single(), frames As Integer)
    ''' <summary>
    ''' In VocoderEffect, Reset clears filter and envelope state without touching parameters.
    ''' </summary>
    Sub Reset()
End Interface
