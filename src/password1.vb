''' <summary>
''' Sets or checks the password stored under the pw key of the passwd section in test.ini. On load,
''' the title shows whether a password is stored. The button then either saves TextBox1 as the first
''' password or, once one exists, requires a match before opening yz1.
''' </summary>
Public Class password1
    Dim CurrentDirectory As String = System.IO.Directory.GetCurrentDirectory()
    Dim path As String = CurrentDirectory + "\test.ini"


    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    '设置ini文件
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    Function GetINI(ByVal Section As String, ByVal KeyName As String, ByVal lpDefault As String, ByVal FileName As String) As String

        Dim rtn As String

        rtn = Space(256)

        GetPrivateProfileString(Section, KeyName, lpDefault, rtn, Len(rtn), FileName)

        GetINI = Microsoft.VisualBasic.Left(rtn, InStr(rtn, Chr(0)) - 1)

    End Function

    Function WriteINI(ByVal Section As String, ByVal KeyName As String, ByVal lpString As String, ByVal FileName As String) As Long

        WriteINI = WritePrivateProfileString(Section, KeyName, lpString, FileName)

    End Function


    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' With an empty default, a missing key and an empty stored value look the same, so both
        ' count as no password.
        Dim sz As String = GetINI("passwd", "pw", "", path)
        If sz = "" Then
            ' Saving an empty TextBox1 leaves the password unset, so the next click takes this
            ' branch again.
            WriteINI("passwd", "pw", TextBox1.Text, path)
            Dim mrv As MsgBoxResult = MsgBox("设置完成", , "完成！")
            ' A MsgBox with no style shows only an OK button, so the form closes after the prompt.
            If mrv = MsgBoxResult.Ok Then
                Close()
            End If
        Else

            If sz <> "" Then
                If TextBox1.Text <> sz Then
                    MsgBox("密码错误", MsgBoxStyle.Question, "密码验证")
                Else
                    yz1.Show()
                    Me.Close()
                End If
            End If

        End If
    End Sub

    Private Sub password1_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

        ShowInTaskbar = False
        Dim sz As String = GetINI("passwd", "pw", "", path)
        ' This is the same emptiness test the button uses, so the title and button label match the
        ' branch a click will take.
        If sz = "" Then
            Me.Text = "未设置密码请设置密码"
        Else
            Me.Text = "已设置密码，请输入旧密码"
            Button1.Text = "验证"
        End If
    End Sub
End Class
