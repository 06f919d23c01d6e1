' Represents one plugin parameter for binding. Setting Value pushes the change to the owning
' effect's plugin, UpdateFromPlugin mirrors changes that come from the plugin without sending them
' back, and Display asks the plugin for its text or falls back to three decimals. Differences of
' 1e-6 or less are ignored in both directions.
Imports System.ComponentModel

Public Class VstParameter
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' May be Nothing; then Value only stores locally and Display always uses the numeric fallback.
    ''' </summary>
    Friend Property Owner As VstEffect

    Public Property Index As Integer

    Public Property Name As String

    Public Property Label As String

    ''' <summary>
    ''' Friend so VstEffect can seed the initial value without a write-back to the plugin.
    ''' </summary>
    Friend _value As Single

    Public Property Value As Single
        Get
            Return _value
        End Get
        Set(value As Single)
            ' Example: going from 0.5 to 0.5000005 is within the tolerance, so nothing is sent and
            ' no event fires.
            If Math.Abs(_value - value) > 0.000001F Then
                _value = value
                Owner?.SetPluginParameter(Index, _value)
                OnPropertyChanged("Value")
                OnPropertyChanged("Display")
            End If
        End Set
    End Property

    ' Non-echoing update used when the real plugin reports a change. Mirrors the
    ' new value without writing back to the plugin (it already has it) and
    ' refreshes Value/Display.
    Friend Sub UpdateFromPlugin(value As Single)
        If Math.Abs(_value - value) <= 0.000001F Then Return
        _value = value
        OnPropertyChanged("Value")
        OnPropertyChanged("Display")
    End Sub

    Public ReadOnly Property Display As String
        Get
            Dim s = Owner?.GetPluginParameterDisplay(Index)
            ' Example: a value of 0.25 with no plugin text shows as "0.250", formatted with the
            ' current culture.
            Return If(Not String.IsNullOrWhiteSpace(s), s, _value.ToString("F3"))
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(prop As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(prop))
    End Sub

End Class
