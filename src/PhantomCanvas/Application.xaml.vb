''' <summary>
''' Declares an empty class with no members and no behavior of its own.
''' </summary>
Friend Class Application

End Class
