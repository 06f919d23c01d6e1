' Hosts a plugin's native editor inside WPF by creating a child "static" Win32 window under the
' parent handle WPF supplies and asking the plugin host to open its editor into it. The window is
' resized to the editor's reported size, and that size is what MeasureOverride gives to layout.
' While the editor is open, a background-priority timer calls the editor's idle routine every 40
' ms. DestroyWindowCore stops the timer, closes the editor only if it was opened, and then
' destroys the window. The plugin host is looked up from the effect each time it is needed rather
' than stored.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Threading

Public Class VstEditorHost
    Inherits HwndHost

    ''' <summary>
    ''' Effect whose current plugin host supplies the editor; when it is Nothing an empty child
    ''' window is still created and returned.
    ''' </summary>
    Private ReadOnly _effect As VstEffect
    ''' <summary>
    ''' Child window the editor is opened into; it is created in BuildWindowCore and destroyed in
    ''' DestroyWindowCore.
    ''' </summary>
    Private _hwnd As IntPtr
    ''' <summary>
    ''' Created only after OpenEditor succeeds, so DestroyWindowCore can find it Nothing.
    ''' </summary>
    Private _idleTimer As DispatcherTimer

    ''' <summary>
    ''' Standard Win32 style bits; the clip flags keep this window from painting over its siblings
    ''' and over the editor's own child windows.
    ''' </summary>
    Private Const WS_CHILD As Integer = &H40000000
    Private Const WS_VISIBLE As Integer = &H10000000
    Private Const WS_CLIPSIBLINGS As Integer = &H4000000
    Private Const WS_CLIPCHILDREN As Integer = &H2000000

    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Private Shared Function CreateWindowEx(dwExStyle As Integer, lpClassName As String,
        lpWindowName As String, dwStyle As Integer, X As Integer, Y As Integer,
        nWidth As Integer, nHeight As Integer, hWndParent As IntPtr,
        hMenu As IntPtr, hInstance As IntPtr, lpParam As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function DestroyWindow(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function MoveWindow(hWnd As IntPtr, X As Integer, Y As Integer,
        nWidth As Integer, nHeight As Integer, bRepaint As Boolean) As Boolean
    End Function

    Public Sub New(effect As VstEffect)
        _effect = effect
    End Sub

    ''' <summary>
    ''' Size used before the editor reports one; it stays 400x300 if the editor gives no size or a
    ''' non-positive one.
    ''' </summary>
    Private _w As Integer = 400
    Private _h As Integer = 300
    ''' <summary>
    ''' Guards CloseEditor so it runs only after a successful OpenEditor.
    ''' </summary>
    Private _opened As Boolean = False

    Protected Overrides Function BuildWindowCore(parentWindowHandle As HandleRef) As HandleRef
        ' "static" is a predefined system window class, so no class has to be registered; the
        ' window starts at the current _w by _h.
        _hwnd = CreateWindowEx(0, "static", "",
            WS_CHILD Or WS_VISIBLE Or WS_CLIPSIBLINGS Or WS_CLIPCHILDREN,
            0, 0, _w, _h, parentWindowHandle.Handle, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero)

        If _effect IsNot Nothing Then
            Dim host = GetHost()
            If host IsNot Nothing Then
                If host.OpenEditor(_hwnd) Then
                    Dim w As Integer = 0, h As Integer = 0
                    ' Example: the editor reports 600x420, so the window becomes 600x420; a report
                    ' of 0x420 keeps the default 400x300.
                    If host.GetEditorSize(w, h) AndAlso w > 0 AndAlso h > 0 Then
                        _w = w : _h = h
                        MoveWindow(_hwnd, 0, 0, _w, _h, True)
                    End If
                    _opened = True
                    ' Background priority lets higher-priority dispatcher work run first; 40 ms
                    ' gives about 25 idle calls per second.
                    _idleTimer = New DispatcherTimer(DispatcherPriority.Background) With {
                        .Interval = TimeSpan.FromMilliseconds(40)
                    }
                    AddHandler _idleTimer.Tick, Sub()
                                                    ' Exceptions from the idle call are swallowed, so
                                                    ' the timer keeps ticking after a failing call.
                                                    Try : host.EditorIdle() : Catch : End Try
                                                End Sub
                    _idleTimer.Start()
                Else
                    ' Open failed; collapse our window so it doesn't render empty.
                    MoveWindow(_hwnd, 0, 0, 0, 0, True)
                End If
            End If
        End If

        Return New HandleRef(Me, _hwnd)
    End Function

    ''' <summary>
    ''' Reads the effect's _plugin field at each call, so it returns whichever plugin is current; it
    ''' returns Nothing if the effect, the field or a VstPluginHost value is missing.
    ''' </summary>
    Private Function GetHost() As VstPluginHost
        If _effect Is Nothing Then Return Nothing
        ' _plugin is internal to the assembly but reachable
        Dim fi = GetType(VstEffect).GetField("_plugin",
            System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
        If fi Is Nothing Then Return Nothing
        Return TryCast(fi.GetValue(_effect), VstPluginHost)
    End Function

    ''' <summary>
    ''' The timer stops first so no idle call follows the close, and the editor closes before its
    ''' parent window goes away; errors are swallowed so DestroyWindow still runs.
    ''' </summary>
    Protected Overrides Sub DestroyWindowCore(hwnd As HandleRef)
        Try
            If _idleTimer IsNot Nothing Then
                _idleTimer.Stop()
                _idleTimer = Nothing
            End If
            Dim host = GetHost()
            If host IsNot Nothing AndAlso _opened Then host.CloseEditor()
        Catch : End Try
        _opened = False

        DestroyWindow(hwnd.Handle)
    End Sub

    ''' <summary>
    ''' Ignores the constraint and reports the editor size, so layout reserves exactly the child
    ''' window's area.
    ''' </summary>
    Protected Overrides Function MeasureOverride(constraint As Size) As Size
        Return New Size(_w, _h)
    End Function

End Class
