Imports Microsoft.Win32
Imports Xunit

Public Class UtilityClassTests
    Private Const JreKey As String = "SOFTWARE\JavaSoft\Java Runtime Environment"

    <Fact>
    Public Sub GetJavaInstallationPath_ReturnsJavaHomeOfCurrentVersion()
        ' Records whether JavaSoft already existed, so cleanup deletes the whole JavaSoft tree
        ' only when this test created it.
        Dim hadJavaSoft As Boolean = Registry.LocalMachine.OpenSubKey("SOFTWARE\JavaSoft") IsNot Nothing
        Using jre As RegistryKey = Registry.LocalMachine.CreateSubKey(JreKey)
            jre.CreateSubKey("1.6").SetValue("JavaHome", "C:\Program Files\Java\jre6")
            jre.CreateSubKey("1.7").SetValue("JavaHome", "C:\Program Files\Java\jre7")
            ' CurrentVersion names 1.7, so the expected result is the jre7 folder rather than the
            ' jre6 folder from the other subkey.
            jre.SetValue("CurrentVersion", "1.7")
        End Using
        Try
            Assert.Equal("C:\Program Files\Java\jre7", UtilityClass.GetJavaInstallationPath())
        Finally
            Registry.LocalMachine.DeleteSubKeyTree(If(hadJavaSoft, JreKey, "SOFTWARE\JavaSoft"))
        End Try
    End Sub

    <Fact>
    Public Sub GetJavaInstallationPath_WithoutJava_Throws()
        ' Precondition: the machine has no JRE key; otherwise this assertion fails before the
        ' throw is checked.
        Assert.Null(Registry.LocalMachine.OpenSubKey(JreKey))
        Assert.ThrowsAny(Of Exception)(Function() UtilityClass.GetJavaInstallationPath())
    End Sub
End Class
