' Relays Core Audio endpoint notifications onto a WPF dispatcher, so subscribers can handle them
' on that dispatcher's thread. Each callback posts a work item that raises the matching event
' later. Pass an enumerator to Register before any notifications arrive. Unregister detaches it,
' and calling it again does nothing.
Imports NAudio.CoreAudioApi
Imports NAudio.CoreAudioApi.Interfaces

''' <summary>
''' Proxies NAudio device notification events onto the UI thread.
''' </summary>
Public Class DeviceNotificationProxy
    Implements IMMNotificationClient

    Public Event DefaultDeviceChanged As Action(Of DataFlow, Role, String)
    Public Event DeviceAdded As Action(Of String)
    Public Event DeviceRemoved As Action(Of String)
    Public Event DeviceStateChanged As Action(Of String, DeviceState)

    Private ReadOnly _dispatcher As System.Windows.Threading.Dispatcher
    Private _enumerator As MMDeviceEnumerator

    Public Sub New(Optional dispatcher As System.Windows.Threading.Dispatcher = Nothing)
        ' The dispatcher is chosen in this order: the one passed in, then the running
        ' application's, then the calling thread's. Constructing this away from the UI thread
        ' without an application therefore binds events to that thread.
        _dispatcher = If(dispatcher, If(System.Windows.Application.Current IsNot Nothing, System.Windows.Application.Current.Dispatcher, System.Windows.Threading.Dispatcher.CurrentDispatcher))
    End Sub

    Public Sub Register(enumerator As MMDeviceEnumerator)
        _enumerator = enumerator
        _enumerator.RegisterEndpointNotificationCallback(Me)
    End Sub

    Public Sub Unregister()
        If _enumerator IsNot Nothing Then
            Try
                _enumerator.UnregisterEndpointNotificationCallback(Me)
            Catch
            End Try
            ' This is cleared even if unregistering threw, so a second Unregister is a no-op and
            ' Register can attach afresh.
            _enumerator = Nothing
        End If
    End Sub

    Private Sub Post(action As Action)
        If _dispatcher IsNot Nothing Then
            ' BeginInvoke returns at once, so the audio callback never waits on handlers. Items at
            ' equal priority run in the order they were posted.
            _dispatcher.BeginInvoke(action, System.Windows.Threading.DispatcherPriority.Background)
        Else
            action.Invoke()
        End If
    End Sub

    Public Sub OnDefaultDeviceChanged(dataFlow As DataFlow, role As Role, defaultDeviceId As String) Implements IMMNotificationClient.OnDefaultDeviceChanged
        Post(Sub() RaiseEvent DefaultDeviceChanged(dataFlow, role, defaultDeviceId))
    End Sub

    Public Sub OnDeviceAdded(deviceId As String) Implements IMMNotificationClient.OnDeviceAdded
        Post(Sub() RaiseEvent DeviceAdded(deviceId))
    End Sub

    Public Sub OnDeviceRemoved(deviceId As String) Implements IMMNotificationClient.OnDeviceRemoved
        Post(Sub() RaiseEvent DeviceRemoved(deviceId))
    End Sub

    Public Sub OnDeviceStateChanged(deviceId As String, newState As DeviceState) Implements IMMNotificationClient.OnDeviceStateChanged
        Post(Sub() RaiseEvent DeviceStateChanged(deviceId, newState))
    End Sub

    ''' <summary>
    ''' Property-value changes raise no event.
    ''' </summary>
    Public Sub OnPropertyValueChanged(deviceId As String, propertyKey As PropertyKey) Implements IMMNotificationClient.OnPropertyValueChanged
    End Sub
End Class
