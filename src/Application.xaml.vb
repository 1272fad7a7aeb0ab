''' <summary>
''' Adds no members or handlers to the application class.
''' </summary>
Public Class Application

End Class
