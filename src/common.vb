' Shared helpers used by the operations: an MD5 hex digest, an HTTP size lookup using the
' command-line credentials, path and text utilities, a climb up the inventory tree to a
' datacenter, and a name-character check. The helpers that reach the server use Esxtool.cb or
' Esxtool's credentials, so Main must set those first.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports VimApi
Imports System.Net

Public Class Common

    ''' <summary>
    ''' Returns 32 uppercase hex digits. BitConverter yields "AB-CD-…", and the dashes are then
    ''' removed.
    ''' </summary>
    Public Shared Function EncryptMD5standard(ByVal cleanstring As String) As String
        Dim md5Obj As New MD5CryptoServiceProvider()
        Dim bytesToHash() As Byte
        Dim utf8 As New UTF8Encoding()
        bytesToHash = md5Obj.ComputeHash(utf8.GetBytes(cleanstring))
        cleanstring = BitConverter.ToString(bytesToHash)
        cleanstring = Replace(cleanstring, "-", "")
        Return cleanstring
    End Function

    ''' <summary>
    ''' Sends a request with the tool's username and password and returns the response's
    ''' ContentLength, which .NET reports as -1 when the header is absent. HTTP failures surface as
    ''' exceptions from GetResponse.
    ''' </summary>
    Public Shared Function GetHttpFileSize(ByVal sHttpFullPath As String) As Long
        Dim WebReq As HttpWebRequest = WebRequest.Create(sHttpFullPath)
        WebReq.KeepAlive = False
        WebReq.Credentials = New NetworkCredential(Esxtool.cli_username, Esxtool.cli_password)
        Dim response As HttpWebResponse = WebReq.GetResponse()
        Dim iSize As Long = response.ContentLength
        response.Close()
        Return iSize
    End Function

    ''' <summary>
    ''' Keeps the text after the last "/", e.g. "[ds1] web/web.vmx" gives "web.vmx"; a path without
    ''' "/" is returned unchanged.
    ''' </summary>
    Public Shared Function GetFileName(ByVal path As String) As String
        If path.Contains("/") Then
            Return path.Substring(path.LastIndexOf("/") + 1)
        End If
        Return path
    End Function

    ''' <summary>
    ''' Starts at the VM's grandparent and follows parent links until it reaches a Datacenter, then
    ''' returns that object's name. The VM must sit under a Datacenter for the loop to end.
    ''' </summary>
    Public Shared Function GetDatacenterName(ByVal vmmor As VimApi.ManagedObjectReference) As String
        Dim parentvm As ManagedObjectReference = Esxtool.cb.getServiceUtil().GetMoRefProp(vmmor, "parent")
        parentvm = Esxtool.cb.getServiceUtil().GetMoRefProp(parentvm, "parent")
        While (Not parentvm.type.Equals("Datacenter"))
            parentvm = Esxtool.cb.getServiceUtil().GetMoRefProp(parentvm, "parent")
        End While
        Dim dcname = Esxtool.cb.getServiceUtil().GetDynamicProperty(parentvm, "name")
        Return dcname.ToString()
    End Function

    ''' <summary>
    ''' Reads the whole file into memory, replaces every occurrence, then overwrites the file
    ''' through CreateText.
    ''' </summary>
    Public Shared Sub ReplaceString(ByVal filepath As String, ByVal oldstring As String, ByVal newstring As String)
        Dim content As String = String.Empty
        Dim str_stream As StreamReader = File.OpenText(filepath)
        content = str_stream.ReadToEnd()
        str_stream.Close()
        content = content.Replace(oldstring, newstring)
        Dim write_stream As StreamWriter = File.CreateText(filepath)
        write_stream.Write(content)
        write_stream.Close()
    End Sub

    ''' <summary>
    ''' Escapes characters that are structural in INI files and in the pipe-separated log lines,
    ''' e.g. "a=b|c" becomes "a{_U}b{_T}c".
    ''' </summary>
    Public Shared Function FormatString2TXT(ByVal sourcestring As String) As String
        Dim targetstring As String = sourcestring
        targetstring = targetstring.Replace("=", "{_U}")
        targetstring = targetstring.Replace("[", "{_Q1}")
        targetstring = targetstring.Replace("]", "{_Q2}")
        targetstring = targetstring.Replace("|", "{_T}")
        Return targetstring
    End Function

    ''' <summary>
    ''' Throws on the first name containing +, &amp;, # or %, after recording
    ''' ERR_NOTVALIDCHARACTERS; the message quotes both the character and the name.
    ''' </summary>
    Public Shared Sub CheckName(ByVal ParamArray objectName() As String)
        For Each name As String In objectName
            Dim invalidChars() As String = {"+", "&", "#", "%"}
            For Each invalidChar As String In invalidChars
                If name.Contains(invalidChar) Then
                    Esxtool.iErrorType = Esxtool.ERR_NOTVALIDCHARACTERS
                    Throw New Exception("Invalid char: " & Chr(34) & invalidChar & Chr(34) & " in " & Chr(34) & name & Chr(34))
                End If
            Next
            
        Next

    End Sub

End Class
