' Reads and writes single key values in an INI-format file through the kernel32 private-profile
' functions. Both methods work on list.txt next to the executable, which Main deletes at startup.
Imports System.Windows.Forms


Public Class File_IO

    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, _
ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, _
ByVal lpString As String, ByVal lpFileName As String) As Long

    ''' <summary>
    ''' Fixed when the class is first used; both methods rely on it.
    ''' </summary>
    Public Shared str_INI_fullpath As String = Application.StartupPath & "\list.txt"


    Public Shared Function ReadIniData(ByVal Section As String, ByVal Key As String) As String
        Dim Rtn As Integer
        Dim sData As String  ' Buffer Variable
        Dim sKey As String = String.Empty

        ' 255 spaces serve as the output buffer; the API fills at most 254 characters plus a
        ' terminating null, so longer values are truncated.
        sData = New String(" ", 255)
        Rtn = GetPrivateProfileString(Section, Key, String.Empty, sData, sData.Length, str_INI_fullpath)

        ' Rtn counts the characters copied, excluding the null. Zero, whether from a missing key
        ' or an empty value, yields String.Empty.
        If Rtn > 0 Then sKey = sData.Substring(0, Rtn)
        Return sKey
    End Function

    Public Shared Sub WriteIniData(ByVal Section As String, ByVal Key As String, ByVal Value As String)
        ' The API result is discarded.
        WritePrivateProfileString(Section, Key, Value, str_INI_fullpath)
    End Sub

End Class
