' Polls every two seconds for an abort file in the startup folder. When it appears, sets
' abortCheck and iErrorType -1, then stops.
Imports System.IO
Imports System.Threading

Public Class Thr_abort
    Public Shared Sub AbortCheck()
        While True
            If File.Exists(System.Windows.Forms.Application.StartupPath & "\abort") Then
                Log.Operation(Esxtool.ESX_OP_ABORT & "|Interruzione dall'utente")
                Esxtool.iErrorType = -1
                Esxtool.abortCheck = True
                Exit While
            End If
            Thread.Sleep(2000)
        End While
    End Sub
End Class
