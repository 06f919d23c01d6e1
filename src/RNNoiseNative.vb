Imports System.Runtime.InteropServices

''' <summary>
''' P/Invoke surface for the native <c>rnnoise</c> library.
'''
''' One frame is 480 samples at 48 kHz. <see cref="State.ProcessFrame"/> both denoises it
''' and returns the voice-activity probability for that frame.
'''
''' If the native state could not be created, <see cref="State.ProcessFrame"/> passes audio
''' through untouched.
''' </summary>
Friend NotInheritable Class RNNoiseNative

    ''' <summary>
    ''' One library name for all three imports. If it cannot be loaded, the first call to any of
    ''' them throws; the class itself still loads.
    ''' </summary>
    Private Const NativeLib As String = "rnnoise"

    ''' <summary>One frame, in samples, at the model's <see cref="SampleRate"/>.</summary>
    Public Const FrameSize As Integer = 480

    ''' <summary>The sample rate the model is trained for.</summary>
    Public Const SampleRate As Integer = 48000

    <DllImport(NativeLib, EntryPoint:="rnnoise_create", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function rnnoise_create(model As IntPtr) As IntPtr
    End Function

    <DllImport(NativeLib, EntryPoint:="rnnoise_destroy", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub rnnoise_destroy(state As IntPtr)
    End Sub

    <DllImport(NativeLib, EntryPoint:="rnnoise_process_frame", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function rnnoise_process_frame(state As IntPtr, output As Single(),
                                                  input As Single()) As Single
    End Function

    ''' <summary>
    ''' -1 means not yet probed, 0 unavailable, 1 usable. The result is cached for the life of the
    ''' process, so a library that appears later is not noticed.
    ''' </summary>
    Private Shared _available As Integer = -1

    ''' <summary>
    ''' True when the native library can be called. Resolved lazily, once - touching the
    ''' export when the DLL is missing would throw out of a static initializer.
    ''' </summary>
    Public Shared ReadOnly Property IsAvailable As Boolean
        Get
            If _available < 0 Then
                Try
                    ' A zero model pointer is the same call State makes. If the library or entry
                    ' point is missing, the throw is caught below and counts as unavailable.
                    Dim h As IntPtr = rnnoise_create(IntPtr.Zero)
                    If h <> IntPtr.Zero Then
                        rnnoise_destroy(h)
                        _available = 1
                    Else
                        _available = 0
                    End If
                Catch
                    _available = 0
                End Try
            End If
            Return _available = 1
        End Get
    End Property

    ''' <summary>A denoiser state. One per effect instance.</summary>
    Friend NotInheritable Class State
        Inherits SafeHandle

        ''' <summary>
        ''' Construct only after IsAvailable is true, because a missing library makes the create
        ''' call throw out of this constructor. A zero handle instead leaves the state invalid, and
        ''' ProcessFrame then copies input through.
        ''' </summary>
        Public Sub New()
            MyBase.New(IntPtr.Zero, ownsHandle:=True)
            SetHandle(rnnoise_create(IntPtr.Zero))
        End Sub

        Public Overrides ReadOnly Property IsInvalid As Boolean
            Get
                Return handle = IntPtr.Zero
            End Get
        End Property

        ''' <summary>
        ''' Runs only for a non-zero handle, because SafeHandle skips release while IsInvalid is
        ''' true.
        ''' </summary>
        Protected Overrides Function ReleaseHandle() As Boolean
            rnnoise_destroy(handle)
            Return True
        End Function

        ''' <summary>
        ''' Denoise <paramref name="input"/> into <paramref name="output"/> - both
        ''' <see cref="FrameSize"/> samples of 48 kHz audio - and return the voice-activity
        ''' probability (0-1) for the frame.
        ''' </summary>
        Public Function ProcessFrame(output As Single(), input As Single()) As Single
            If IsInvalid OrElse IsClosed Then
                Array.Copy(input, output, FrameSize)
                Return 0.0F
            End If
            ' Both arrays are passed as pointers to their first element and must hold at least
            ' FrameSize samples.
            Return rnnoise_process_frame(handle, output, input)
        End Function

    End Class

End Class
