''' <summary>
''' Saves the text box contents as key pw under section passwd of test.ini through the Win32
''' profile-string call, then confirms with a message box and closes the window.
''' </summary>
Public Class yz1
    Dim CurrentDirectory As String = System.IO.Directory.GetCurrentDirectory()
    ''' <summary>
    ''' Field initializers run at construction, so the path uses the working directory at the time
    ''' the form is created, not at the time of the click.
    ''' </summary>
    Dim path As String = CurrentDirectory + "\test.ini"

    '设置ini文件
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Returns the API result widened to Long: nonzero on success, zero on failure.
    ''' </summary>
    Function WriteINI(ByVal Section As String, ByVal KeyName As String, ByVal lpString As String, ByVal FileName As String) As Long

        WriteINI = WritePrivateProfileString(Section, KeyName, lpString, FileName)

    End Function

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        WriteINI("passwd", "pw", TextBox1.Text, path)
        MsgBox("设置完成", , "完成！")
        Close()
    End Sub

End Class
