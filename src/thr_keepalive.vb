' Every twenty minutes, endlessly, looks up the VirtualMachine named cli_vmname through the
' service connection.
Imports System.Threading
Public Class Thr_keepalive
    Public Shared Sub KeepAlive()
        While True
            Thread.Sleep(1200000)
            cb.getServiceUtil.GetDecendentMoRef(Nothing, "VirtualMachine", cli_vmname)
        End While
    End Sub
End Class
