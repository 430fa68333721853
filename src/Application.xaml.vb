''' <summary>
''' Declares the WPF application class and adds no members of its own.
''' </summary>
Class Application

End Class
