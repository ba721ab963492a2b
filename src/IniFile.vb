''' <summary>
''' Reads values from INI files through the Unicode Win32 profile API, using a 1024-character buffer
''' cut to the length the call reports. The shorter overloads forward to the four-argument form with
''' an empty default. Passing Nothing for the key returns a section's key names, and Nothing for
''' both returns the section names, each as a null-separated list.
''' </summary>
Public Class IniFile

    '读
    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String,
     ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    '写
    Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String,
    ByVal lpKeyName As String,
    ByVal lpstring As String,
    ByVal lpFileName As String) As Integer
    Public Function INIRead(ByVal INIpath As String, ByVal sectionName As String,
  ByVal keyName As String, ByVal defaultValue As String) As String
        Dim iResult As Integer
        Dim strResult As String
        strResult = Space(1024)
        iResult = GetPrivateProfileString(sectionName, keyName, defaultValue, strResult, strResult.Length, INIpath)
        ' The count excludes the terminating null, so a missing key with an empty default gives 0
        ' and returns "".
        If iResult > 0 Then
            INIRead = strResult.Substring(0, iResult)
        Else
            INIRead = ""
        End If
    End Function
    Public Function INIRead(ByVal INIpath As String, ByVal sectionName As String, ByVal keyName As String) As String
        INIRead = INIRead(INIpath, sectionName, keyName, "")
    End Function
    Public Function INIRead(ByVal INIpath As String, ByVal sectionName As String) As String
        INIRead = INIRead(INIpath, sectionName, Nothing, "")
    End Function
    Public Function INIRead(ByVal INIpath As String) As String
        INIRead = INIRead(INIpath, Nothing, Nothing, "")
    End Function
End Class
