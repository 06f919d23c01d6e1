''' <summary>
''' Pairs a device id with a name; ToString shows the name.
''' </summary>
Public Class DeviceInfo
        Public Property Id As String
        Public Property Name As String
        Public Overrides Function ToString() As String
            Return Me.Name
        End Function
    End Class
