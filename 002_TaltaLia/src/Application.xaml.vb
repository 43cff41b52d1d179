''' <summary>
''' Declares the application class and adds no members or behaviour of its own.
''' </summary>
Class Application

End Class
