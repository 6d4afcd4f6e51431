' Connects to a vSphere server, reads the HostSystem objects returned by GetDecendentMoRefs and
' writes one record per host through File_IO.WriteIniData. listbackup records each host's virtual
' machines with their power state, and listrestore records each host's datastores as a name and
' id. Both first collect one array per host into fullnamestate, in host order. A second loop then
' pairs those arrays with hostsystems by index, climbs three parent links to the enclosing object
' and writes that object's name and id, the host entry with its connection code, and the
' pipe-joined list.
Imports VimApi
Imports AppUtil

Public Class List

    ''' <summary>
    ''' Power-state codes written after each VM name; virtualMachineConnectionState maps any
    ''' unrecognized state to -1.
    ''' </summary>
    Private Const VM_POWEREDOFF As Integer = 0
    Private Const VM_SUSPENDED As Integer = 1
    Private Const VM_POWEREDON As Integer = 2

    ''' <summary>
    ''' Connection-state codes written into each host's record; unrecognized strings become -1.
    ''' </summary>
    Private Const HOST_DISCONNECTED As Integer = 0
    Private Const HOST_NOTRESPONDING As Integer = 1
    Private Const HOST_CONNECTED As Integer = 2


    ''' <summary>
    ''' Reads summary.runtime.connectionState and maps the string to a HOST_ code, so
    ''' "notResponding" gives 1.
    ''' </summary>
    Private Shared Function hostsystemConnectionState(ByVal _hostsystem As ManagedObjectReference) As Integer
        Dim hostState As String = Esxtool.cb.getServiceUtil.GetDynamicProperty(_hostsystem, "summary.runtime.connectionState").ToString
        Select Case hostState
            Case "connected"
                Return HOST_CONNECTED
            Case "disconnected"
                Return HOST_DISCONNECTED
            Case "notResponding"
                Return HOST_NOTRESPONDING
            Case Else
                Return -1
        End Select
    End Function

    ''' <summary>
    ''' Same mapping for runtime.powerState; Select Case compares exactly, so any other spelling
    ''' yields -1.
    ''' </summary>
    Private Shared Function virtualMachineConnectionState(ByVal _virtualMachine As ManagedObjectReference) As Integer
        Dim vmState As String = Esxtool.cb.getServiceUtil.GetDynamicProperty(_virtualMachine, "runtime.powerState").ToString
        Select Case vmState
            Case "poweredOff"
                Return VM_POWEREDOFF
            Case "poweredOn"
                Return VM_POWEREDON
            Case "suspended"
                Return VM_SUSPENDED
            Case Else
                Return -1
        End Select
    End Function

    Public Shared Sub listbackup()
        Dim hostsystems As New ArrayList
        Dim fullvmarray As ManagedObjectReference() = Nothing
        Dim vmnamestate As New ArrayList
        Dim fullnamestate As New ArrayList

        Log.Operation("Connessione al server vSphere " & Esxtool.cli_url.Host & " in corso...")
        Try
            Esxtool.cb.connect()
        Catch ex As Exception
            ' Logs the error code and stores it in Esxtool.iErrorType, then returns before any
            ' host is queried or any record is written.
            Log.Operation(Esxtool.ESX_OP_OER & "|" & Esxtool.ERR_CONNECTION)
            Esxtool.iErrorType = Esxtool.ERR_CONNECTION
            Exit Sub
        End Try
        Log.Operation("Connesso al server vSphere " & Esxtool.cli_url.Host & "!")

        Log.Operation("Ricerca degli Hostsystem in corso...")
        hostsystems = Esxtool.cb.getServiceUtil.GetDecendentMoRefs(Nothing, "HostSystem")

        For Each thishostsystem In hostsystems
            ' Index 0 of each host entry is its reference; its vm property is cast to an array of
            ' VM references.
            fullvmarray = CType(Esxtool.cb.getServiceUtil.GetDynamicProperty(thishostsystem(0), "vm"), ManagedObjectReference())
            For Each vm In fullvmarray
                vmnamestate.Add(Esxtool.cb.getServiceUtil.GetDynamicProperty(vm, "config.name"))
                ' Name and state alternate, so a host with VM a powered on and VM b suspended
                ' builds a, 2, b, 1.
                vmnamestate.Add(virtualMachineConnectionState(vm))
            Next
            ' ToArray copies the entries, so clearing the buffer next leaves the stored array
            ' intact and the buffer ready for the next host.
            fullnamestate.Add(vmnamestate.ToArray)
            vmnamestate.Clear()
        Next

        Dim i As Integer

        ' Index i lines up with hostsystems because the first loop appended exactly one array per
        ' host, in the same order.
        For i = 0 To hostsystems.Count - 1
            ' Three parent hops from the host; the object reached supplies the name and id for the
            ' first WriteIniData argument.
            Dim hostmor As ManagedObjectReference = Esxtool.cb.getServiceUtil.GetMoRefProp(hostsystems(i)(0), "parent")
            hostmor = Esxtool.cb.getServiceUtil.GetMoRefProp(hostmor, "parent") 'partendo da ComputerResource
            hostmor = Esxtool.cb.getServiceUtil.GetMoRefProp(hostmor, "parent") 'partendo da Datacenter
            Dim templist As String = String.Empty
            For j As Integer = 0 To fullnamestate(i).Length - 1
                ' The example a, 2, b, 1 becomes a|2|b|1|, and Trim below removes the trailing
                ' separator; an empty array gives an empty string.
                templist += fullnamestate(i)(j) & "|"
            Next
            ' The second argument joins element 1 of the host entry, the host reference value and
            ' its connection code, ending in |2 for a connected host.
            File_IO.WriteIniData( _
                Common.FormatString2TXT(Esxtool.cb.getServiceUtil.GetDynamicProperty(hostmor, "name").ToString & _
                "|" & Common.FormatString2TXT(hostmor.Value)), Common.FormatString2TXT(hostsystems(i)(1)) & "|" & _
                Common.FormatString2TXT(hostsystems(i)(0).value) & "|" & Common.FormatString2TXT(hostsystemConnectionState(CType(hostsystems(i)(0), ManagedObjectReference))), Common.FormatString2TXT(templist.Trim("|"c)))
        Next

    End Sub

    ''' <summary>
    ''' Same connect-then-two-pass flow as listbackup, but each host's list holds datastores instead
    ''' of virtual machines.
    ''' </summary>
    Public Shared Sub listrestore()
        Dim hostsystems As New ArrayList
        Dim datastorearray As ManagedObjectReference() = Nothing
        Dim datastorenameid As New ArrayList
        Dim fullnamestate As New ArrayList

        Log.Operation("Connessione al server vSphere " & Esxtool.cli_url.Host & " in corso...")
        Try
            Esxtool.cb.connect()
        Catch ex As Exception
            Log.Operation(Esxtool.ESX_OP_OER & "|" & Esxtool.ERR_CONNECTION)
            Esxtool.iErrorType = Esxtool.ERR_CONNECTION
            Exit Sub
        End Try
        Log.Operation("Connesso al server vSphere " & Esxtool.cli_url.Host & "!")

        Log.Operation("Ricerca degli Hostsystem in corso...")
        hostsystems = Esxtool.cb.getServiceUtil.GetDecendentMoRefs(Nothing, "HostSystem")

        For Each thishostsystem In hostsystems
            datastorearray = CType(Esxtool.cb.getServiceUtil.GetDynamicProperty(thishostsystem(0), "datastore"), ManagedObjectReference())
            For Each datastore In datastorearray
                ' Each datastore adds one name|id item, so the joined list alternates datastore
                ' names and ids.
                datastorenameid.Add(Esxtool.cb.getServiceUtil.GetDynamicProperty(datastore, "info.name") & "|" & datastore.Value)
            Next
            fullnamestate.Add(datastorenameid.ToArray)
            datastorenameid.Clear()
        Next

        Dim i As Integer

        For i = 0 To hostsystems.Count - 1
            Dim hostmor As ManagedObjectReference = Esxtool.cb.getServiceUtil.GetMoRefProp(hostsystems(i)(0), "parent")
            hostmor = Esxtool.cb.getServiceUtil.GetMoRefProp(hostmor, "parent") 'partendo da ComputerResource
            hostmor = Esxtool.cb.getServiceUtil.GetMoRefProp(hostmor, "parent") 'partendo da Datacenter
            Dim templist As String = String.Empty
            For j As Integer = 0 To fullnamestate(i).Length - 1
                templist += fullnamestate(i)(j) & "|"
            Next
            ' Writes the same record layout as listbackup, with name|id pairs in the third
            ' argument.
            File_IO.WriteIniData( _
                Common.FormatString2TXT(Esxtool.cb.getServiceUtil.GetDynamicProperty(hostmor, "name").ToString & _
                "|" & Common.FormatString2TXT(hostmor.Value)), Common.FormatString2TXT(hostsystems(i)(1)) & "|" & _
                Common.FormatString2TXT(hostsystems(i)(0).value) & "|" & Common.FormatString2TXT(hostsystemConnectionState(CType(hostsystems(i)(0), ManagedObjectReference))), Common.FormatString2TXT(templist.Trim("|"c)))
        Next

    End Sub

End Class
