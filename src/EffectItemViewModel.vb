' Wraps one IAudioEffect for data binding. Name and Bypassed read and write straight through to
' the effect, while IsExpanded is view-only state kept here. Each setter reports its change
' through PropertyChanged.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public Class EffectItemViewModel : Implements INotifyPropertyChanged

    Public Property Effect As IAudioEffect
    Private _isExpanded As Boolean = False

    Public Sub New(effect As IAudioEffect)
        Me.Effect = effect
    End Sub
    ''' <summary>
    ''' Raises PropertyChanged on every assignment, even when the value is unchanged, unlike
    ''' IsExpanded.
    ''' </summary>
    Public Property Name As String
        Get
            Return Effect.Name
        End Get
        Set(value As String)
            Effect.Name = value
            OnPropertyChanged()
        End Set
    End Property

    Public Property Bypassed As Boolean
        Get
            Return Effect.Bypassed
        End Get
        Set(value As Boolean)
            Effect.Bypassed = value
            OnPropertyChanged()
        End Set
    End Property

    Public Property IsExpanded As Boolean
        Get
            Return _isExpanded
        End Get
        Set(value As Boolean)
            If _isExpanded <> value Then
                _isExpanded = value
                OnPropertyChanged()
            End If
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' CallerMemberName fills name with the calling property's name, so setters call this without
    ''' arguments.
    ''' </summary>
    Protected Sub OnPropertyChanged(<CallerMemberName> Optional name As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

End Class
