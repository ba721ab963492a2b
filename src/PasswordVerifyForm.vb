''' <summary>
''' Checks a password and, if it matches, stops Form1's Timer3, kills a running "xsafe" process, and
''' closes both Form1 and this form. The stored password is read from test.ini in the working
''' directory through the ANSI profile API.
''' </summary>
Public Class PasswordVerifyForm
    Dim CurrentDirectory As String = System.IO.Directory.GetCurrentDirectory()
    ''' <summary>
    ''' Built once when the form is created, so it uses whatever the working directory is at that
    ''' moment.
    ''' </summary>
    Dim path As String = CurrentDirectory + "\test.ini"


    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    '设置ini文件
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    Function GetINI(ByVal Section As String, ByVal KeyName As String, ByVal lpDefault As String, ByVal FileName As String) As String

        Dim rtn As String

        rtn = Space(256)

        GetPrivateProfileString(Section, KeyName, lpDefault, rtn, Len(rtn), FileName)

        ' The API null-terminates the result inside the 256-character buffer, so cutting just
        ' before the first Chr(0) drops the padding spaces.
        GetINI = Microsoft.VisualBasic.Left(rtn, InStr(rtn, Chr(0)) - 1)

    End Function

    Function WriteINI(ByVal Section As String, ByVal KeyName As String, ByVal lpString As String, ByVal FileName As String) As Long

        WriteINI = WritePrivateProfileString(Section, KeyName, lpString, FileName)

    End Function

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        ' TextBox2's text is the default, so if test.ini has no pw key, TextBox1 is compared with
        ' TextBox2.
        Dim sz As String = GetINI("passwd", "pw", TextBox2.Text, path)
        If TextBox1.Text = sz Then
            Form1.Timer3.Enabled = False
            Dim ProcessInfo() As Process = Process.GetProcessesByName("xsafe")
            If ProcessInfo.Length > 0 Then
                Try
                    ' Only the first matching process is killed. A Win32Exception, such as one
                    ' raised when the process cannot be terminated, is swallowed so the forms
                    ' still close.
                    ProcessInfo(0).Kill()
                Catch ex As System.ComponentModel.Win32Exception
                End Try
            End If
            Form1.Close()
            Me.Close()
        Else
            MsgBox("密码错误", MsgBoxStyle.Question, "密码错误")
        End If

    End Sub

    Private Sub PasswordVerifyForm_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

        ShowInTaskbar = False

    End Sub

End Class
