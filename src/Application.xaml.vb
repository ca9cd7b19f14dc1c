''' <summary>
''' Declares the program's Application class, which adds no members of its own.
''' </summary>
Class Application

End Class
