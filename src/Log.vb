' Writes operation messages with a yyyyMMddHHmmss timestamp to log_operation.txt beside the
' executable and to the console, and prints progress lines to the console that start with %|.
' Transfer progress uses shared byte counters: the Calc methods set the totals, and FilesRestore
' and FilesBackup turn each done/total pair into a percentage. TimerTick, reached through
' _TimerCallBack, only raises writePercent.
Imports System.Threading


Public Class Log

    Public Shared iBytesUploaded As Long = 0
    Public Shared iTotalBytesUpload As Long = 0
    Public Shared iBytesDownloaded As Long = 0
    Public Shared iTotalBytesDownload As Long = 0
    Public Shared writePercent As Boolean = False
    ''' <summary>
    ''' Delegate for a System.Threading.Timer; each tick sets writePercent to True.
    ''' </summary>
    Public Shared _TimerCallBack As New TimerCallback(AddressOf TimerTick)

    Private Shared Sub FileWrite(ByVal log As String)
        Dim fileName As String = System.Windows.Forms.Application.StartupPath & "\log_files.txt"
        Dim objWriter As New System.IO.StreamWriter(fileName, True)
        objWriter.WriteLine(log)
        objWriter.Flush()
        objWriter.Close()
    End Sub

    Public Shared Sub Operation(ByVal log As String)
        Dim fileName As String = System.Windows.Forms.Application.StartupPath & "\log_operation.txt"
        ' Opens in append mode and closes after each message, so every line is on disk before the
        ' call returns.
        Dim objWriter As New System.IO.StreamWriter(fileName, True)
        objWriter.Write(Now.ToString("yyyyMMddHHmmss") & "|")
        objWriter.WriteLine(log)
        objWriter.Flush()
        objWriter.Close()
        Console.Write(Now.ToString("yyyyMMddHHmmss") & "|")
        Console.WriteLine(log)
    End Sub

    Public Shared Sub CalcTotalBytesDownload(ByVal remoteurl As String)
        ' The total comes from the remote HTTP file size rather than from any local file.
        iTotalBytesDownload = Common.GetHttpFileSize(remoteurl)
    End Sub

    Public Shared Sub CalcTotalBytesUpload(ByVal localpath As String)
        Dim fInfo As New IO.FileInfo(localpath)
        iTotalBytesUpload = fInfo.Length
    End Sub

    Public Shared Sub FilesRestore(ByVal localpath As String)
        ' A zero total prints 100 percent with zero counts instead of dividing by zero.
        If iTotalBytesUpload = 0 Then Console.WriteLine("%|" & localpath & "|" & 100 & "|" & 0 & "|" & 0) : Exit Sub
        ' Example: 512 of 2048 bytes gives 25; CInt rounds, so 1 of 3 bytes gives 33.
        Dim percent As Integer = CInt((iBytesUploaded / iTotalBytesUpload) * 100)
        Console.WriteLine("%|" & localpath & "|" & percent & "|" & iBytesUploaded & "|" & iTotalBytesUpload)
    End Sub

    Public Shared Sub FilesBackup(ByVal localpath As String)
        ' A server that sends no length gives a total of -1, reported like a zero total.
        If iTotalBytesDownload <= 0 Then Console.WriteLine("%|" & localpath & "|" & 100 & "|" & 0 & "|" & 0) : Exit Sub
        ' Output format matches FilesRestore, but it reads the download counters.
        Dim percent As Integer = CInt((iBytesDownloaded / iTotalBytesDownload) * 100)
        Console.WriteLine("%|" & localpath & "|" & percent & "|" & iBytesDownloaded & "|" & iTotalBytesDownload)
    End Sub

    Public Shared Sub Snapshot(ByVal progress As Integer, ByVal operation As String)
        ' Any operation other than create or delete prints nothing.
        If operation = "create" Then
            Console.WriteLine("%|<csnapshot>|" & progress.ToString)
        ElseIf operation = "delete" Then
            Console.WriteLine("%|<dsnapshot>|" & progress.ToString)
        End If
    End Sub

    Public Shared Sub Clone(ByVal progress As Integer)
        Console.WriteLine("%|<clone>|" & progress.ToString)
    End Sub

    Private Shared Sub TimerTick(ByVal state As Object)
        writePercent = True
    End Sub

End Class
