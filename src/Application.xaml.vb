''' <summary>
''' Application class of the WPF program; this declaration adds no members of its own.
''' </summary>
Class Application
End Class
