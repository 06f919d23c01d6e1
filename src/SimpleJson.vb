Imports System.Text.Json

''' <summary>
''' Drop-in replacement for JavaScriptSerializer calls. System.Web.Script.Serialization
''' is not available on .NET 8.0, so this thin facade wraps System.Text.Json with
''' the same one-line usage: SimpleJson.Serialize(obj) and SimpleJson.Deserialize(Of T)(json).
''' </summary>
Public Module SimpleJson
    ''' <summary>
    ''' One shared instance; the same options are used for both writing and reading.
    ''' </summary>
    Private ReadOnly _options As New JsonSerializerOptions With {.WriteIndented = True}

    Public Function Serialize(obj As Object) As String
        ' A Nothing value becomes the JSON literal null; GetType could not be called on it.
        If obj Is Nothing Then Return "null"
        ' Uses the runtime type, so properties of derived classes are written, not only those of
        ' the declared Object.
        Return JsonSerializer.Serialize(obj, obj.GetType(), _options)
    End Function

    Public Function Deserialize(Of T)(json As String) As T
        Return JsonSerializer.Deserialize(Of T)(json, _options)
    End Function
End Module
