Imports System.Windows

''' <summary>
''' Reads the version of the assembly running this code, as four dot-separated numbers such as
''' 1.0.0.0.
''' </summary>
Public Class AboutWindow

    Public ReadOnly Property Version As String
        Get
            Return Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        End Get
    End Property

    Private Sub ButtonClick_Close(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.Close()
    End Sub
End Class
