Imports System.Windows.Forms

Public Class UtilityClass

    ''' <summary>
    ''' Folder that Java is installed in, as Java's installer for Windows records it: the value
    ''' CurrentVersion of the key below names the subkey whose value JavaHome is that folder.
    ''' Throws when the key or a value is missing; BuildRom treats that as "not found".
    ''' </summary>
    Public Shared Function GetJavaInstallationPath() As String
        Using jre As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\JavaSoft\Java Runtime Environment")
            Using current As Microsoft.Win32.RegistryKey = jre.OpenSubKey(jre.GetValue("CurrentVersion").ToString())
                Return current.GetValue("JavaHome").ToString()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Lets the user pick java.exe. BuildRom calls this on a thread-pool thread, where a
    ''' Windows Forms dialog cannot open, so the dialog is shown on the application's UI thread.
    ''' Returns String.Empty when the dialog is cancelled.
    ''' </summary>
    Public Shared Function GetJavaManually() As String
        Return System.Windows.Application.Current.Dispatcher.Invoke(Of String)(
            Function()
                Dim openfd As New OpenFileDialog()
                openfd.Filter = "java.exe|java.exe"
                Select Case openfd.ShowDialog()
                    Case DialogResult.OK, DialogResult.Yes
                        Return openfd.FileName
                End Select
                Return String.Empty
            End Function)
    End Function
End Class
