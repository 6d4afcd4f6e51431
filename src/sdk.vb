' Moves files between the local disk and server URLs over HTTP, using the shared cli_username and
' cli_password credentials. PreAuthHttp is a HEAD probe that throws when the request fails.
' DownloadFile and UploadFile stream 4096-byte chunks, add to shared byte counters, log progress
' through Log, and stop early when abortCheck is set. Both run a timer on _TimerCallBack every two
' seconds and log mid-transfer only when the shared writePercent flag is true, clearing it
' afterward.
Imports System.IO
Imports System.Net
Imports System.Threading

Public Class SDK
    ' Richiede i permessi http
    Public Shared Sub PreAuthHttp(ByVal remotePath As String)
        ' GetResponse throws a WebException for an error status code or after the 10-second
        ' timeout, and callers treat that as "not found" or as failed authentication.
        Dim AuthReq As HttpWebRequest = DirectCast(WebRequest.Create(remotePath), HttpWebRequest)
        AuthReq.Credentials = New NetworkCredential(cli_username, cli_password)
        AuthReq.PreAuthenticate = True
        AuthReq.UserAgent = "Upload Test"
        AuthReq.Method = "HEAD"
        AuthReq.KeepAlive = False
        AuthReq.Timeout = 10 * 1000
        AuthReq.GetResponse.Close()
    End Sub
    ' Download files http
    Public Shared Sub DownloadFile(ByVal remoteurl As String, ByVal localpath As String)
        ' The timer lives only for the transfer and is disposed when the Using block ends. A
        ' 10,000-byte file reads as 4096, 4096 and 1808 bytes, bringing iBytesDownloaded to 10000
        ' before it is reset to 0.
        Using timer As New Threading.Timer(_TimerCallBack, Nothing, 2000, 2000)
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(remoteurl), HttpWebRequest)
            request.KeepAlive = False
            request.Timeout = 10 * 1000
            request.Method = WebRequestMethods.Http.Get
            request.Credentials = New NetworkCredential(cli_username, cli_password)
            Dim response As HttpWebResponse = CType(request.GetResponse, HttpWebResponse)
            Dim datastream As Stream = response.GetResponseStream()
            datastream.ReadTimeout = 10 * 1000
            Dim buFFer(4095) As Byte
            Dim readBytes As Integer = datastream.Read(buFFer, 0, buFFer.Length)
            Log.CalcTotalBytesDownload(remoteurl)
            Log.FilesBackup(localpath)
            ' FileMode.Create overwrites an existing local file.
            Dim fileWrite As New FileStream(localpath, FileMode.Create)
            While readBytes > 0
                ' On abort the partial local file is closed and left on disk.
                If abortCheck Then
                    Try
                        fileWrite.Close()
                        datastream.Close()
                        response.Close()
                    Catch ex As Exception
                    End Try
                    Exit Sub
                End If
                iBytesDownloaded += readBytes
                Try
                    fileWrite.Write(buFFer, 0, readBytes)
                    fileWrite.Flush()
                    readBytes = datastream.Read(buFFer, 0, buFFer.Length)
                Catch ex As Exception
                    fileWrite.Close()
                    datastream.Close()
                    response.Close()
                    Throw ex
                End Try
                If writePercent Then
                    Log.FilesBackup(localpath)
                    writePercent = False
                End If
            End While
            iBytesDownloaded += readBytes
            If iTotalBytesDownload <> 0 Then Log.FilesBackup(localpath)
            iBytesDownloaded = 0
            fileWrite.Close()
            datastream.Close()
            response.Close()
        End Using
        Threading.Thread.Sleep(500)
    End Sub
    ' Upload files http
    Public Shared Sub UploadFile(ByVal localpath As String, ByVal remoteurl As String)
        ' The body is the raw file bytes, sent unbuffered with ContentLength set to the file size,
        ' and the boundary appears only in the Content-Type header. Timeout -1 waits without limit
        ' for the request stream and response, while each chunk write is limited to 30 seconds.
        Using timer As New Threading.Timer(_TimerCallBack, Nothing, 2000, 2000),
              writeFile As New FileStream(localpath, FileMode.Open, FileAccess.Read)
            Dim boundary = "----------------------------" + System.DateTime.Now.Ticks.ToString("x")
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(remoteurl), HttpWebRequest)
            request.ContentType = "multipart/form-data; boundary=" + boundary
            request.Method = "PUT"
            request.Credentials = New NetworkCredential(cli_username, cli_password)
            request.AllowWriteStreamBuffering = False
            request.ContentLength = writeFile.Length
            request.PreAuthenticate = True
            request.Timeout = -1
            Dim datastream As Stream = request.GetRequestStream()
            datastream.WriteTimeout = 30 * 1000
            Dim buFFer(4095) As Byte
            Dim readBytes As Integer = writeFile.Read(buFFer, 0, buFFer.Length)
            Log.CalcTotalBytesUpload(localpath)
            Log.FilesRestore(localpath)
            While readBytes > 0
                If abortCheck Then
                    Try
                        writeFile.Close()
                        datastream.Close()
                    Catch ex As Exception
                    End Try
                    Exit Sub
                End If
                iBytesUploaded += readBytes
                Try
                    datastream.Write(buFFer, 0, readBytes)
                    readBytes = writeFile.Read(buFFer, 0, buFFer.Length)
                Catch ex As Exception
                    ' The stream cannot be closed short of ContentLength, so the request is aborted.
                    request.Abort()
                    Throw
                End Try
                If writePercent Then
                    Log.FilesRestore(localpath)
                    writePercent = False
                End If
            End While
            iBytesUploaded += readBytes
            If iTotalBytesUpload <> 0 Then Log.FilesRestore(localpath)
            iBytesUploaded = 0
            writeFile.Close()
            datastream.Close()
            ' The response is fetched only after the full body is written, and an error status
            ' throws here.
            request.GetResponse.Close()
        End Using
        Threading.Thread.Sleep(500)
    End Sub
End Class
