' Clones a virtual machine on a vSphere server through the VimApi binding and the shared
' Esxtool.cb helper. Clone_VM connects, finds the source VM by name, builds datacenter, host and
' datastore references from values Main has already stored in Esxtool's shared fields, and starts
' CloneVM_Task. WaitForCloneTask then polls that task until it succeeds, fails or is aborted.
' Failures are reported by setting Esxtool.iErrorType and logging, not by throwing.
' Esxtool.abortCheck is checked between steps, and once the connect call has succeeded every exit
' path disconnects.
Imports VimApi
Imports AppUtil


Public Class Clone

    ''' <summary>
    ''' Returns True only once info.state reads "success". It returns False when abortCheck is set,
    ''' or when the state turns "error", which also logs the fault text and records ERR_CLONE. Any
    ''' other state keeps the loop polling about every two seconds, logging info.progress on each
    ''' pass.
    ''' </summary>
    Private Shared Function WaitForCloneTask(ByVal _cloneTaskMor As ManagedObjectReference) As Boolean
        Dim task_progress As Integer = 0
        Log.Clone(task_progress)
        ' A one-second pause lets the task register before its first state read; progress 0 has
        ' already been logged.
        Threading.Thread.Sleep(1000)
        Dim taskState As String = Esxtool.cb.getServiceUtil().GetDynamicProperty(_cloneTaskMor, "info.state").ToString()
        While (taskState <> "success")
            If (Esxtool.abortCheck) Then
                Return False
            Else
                ' GetDynamicProperty returns an Object, so the progress value is converted to
                ' Integer implicitly under non-strict typing.
                task_progress = Esxtool.cb.getServiceUtil().GetDynamicProperty(_cloneTaskMor, "info.progress")
                Log.Clone(task_progress)
                Threading.Thread.Sleep(2000)
                taskState = Esxtool.cb.getServiceUtil().GetDynamicProperty(_cloneTaskMor, "info.state").ToString()
                ' The error check runs only after a fresh read, so a task that fails at once is
                ' caught on the first pass through the loop.
                If (taskState = "error") Then
                    ' The logged line has the form OER|18|<error text>.
                    Log.Operation(Esxtool.ESX_OP_OER & "|" & Esxtool.ERR_CLONE & "|" _
                                           & Esxtool.cb.getServiceUtil().GetDynamicProperty(_cloneTaskMor, "info.error").ToString())
                    Esxtool.iErrorType = Esxtool.ERR_CLONE
                    Return False
                End If
            End If
        End While
        Esxtool.cb.getServiceUtil().WaitForTask(_cloneTaskMor)
        ' Completion is logged as 100 whatever progress was last read.
        Log.Clone(100)
        Return True
    End Function

    ''' <summary>
    ''' Reads cli_url, cli_vmname, cli_datacenter_value, cli_hostsystem_value, cli_datastorevalue
    ''' and cli_target, which Main sets beforehand. The outcome is reported only through iErrorType,
    ''' which stays 0 on success, and through the log.
    ''' </summary>
    Public Shared Sub Clone_VM()
        If Esxtool.abortCheck Then
            Exit Sub
        End If

        Log.Operation(Esxtool.ESX_OP_CONNECTING & "|" & Esxtool.cli_url.Host)

        Try
            ' If connecting fails, the method returns before the Try/Finally below, so no
            ' disconnect is attempted.
            Esxtool.cb.connect()
        Catch ex As Exception
            Log.Operation(Esxtool.ESX_OP_OER & "|" & Esxtool.ERR_CONNECTION)
            Esxtool.iErrorType = Esxtool.ERR_CONNECTION
            Exit Sub
        End Try
        Try
            Dim sicVersion As String = Esxtool.cb.getConnection()._sic.about.fullName

            If Esxtool.abortCheck Then
                Exit Sub
            End If
            Log.Operation(Esxtool.ESX_OP_CONNECTED & "|" & Esxtool.cli_url.Host & "|" & sicVersion)


            If Esxtool.abortCheck Then
                Exit Sub
            End If
            Log.Operation(Esxtool.ESX_OP_SEARCHINGVM & "|" & Esxtool.cli_vmname)

            Dim vmmor As ManagedObjectReference
            ' Starts the search at the inventory root (Nothing) among VirtualMachine objects; a
            ' Nothing result means no VM has that name.
            vmmor = Esxtool.cb.getServiceUtil().GetDecendentMoRef(Nothing, "VirtualMachine", Esxtool.cli_vmname)
            Dim config_version As String = String.Empty
            If Esxtool.abortCheck Then
                Exit Sub
            End If
            If vmmor Is Nothing Then
                Log.Operation(Esxtool.ESX_OP_OER & "|" & Esxtool.ERR_VMNOTFOUND & "|" & Esxtool.cli_vmname)
                Esxtool.iErrorType = Esxtool.ERR_VMNOTFOUND
                Exit Sub
            Else
                config_version = Esxtool.cb.getServiceUtil().GetDynamicProperty(vmmor, "config.version").ToString()
                Log.Operation(Esxtool.ESX_OP_VMFOUND & "|" & Esxtool.cli_vmname & "|" & config_version)
            End If

            ' The three references are built from the managed-object IDs passed on the command
            ' line, not looked up, so a wrong ID only surfaces when the server uses it.
            Dim dc_mor As New ManagedObjectReference()
            dc_mor.type = "Datacenter"
            dc_mor.Value = Esxtool.cli_datacenter_value

            Dim host_mor As New ManagedObjectReference()
            host_mor.type = "HostSystem"
            host_mor.Value = Esxtool.cli_hostsystem_value

            Dim dataStore As New ManagedObjectReference
            dataStore.type = "Datastore"
            dataStore.Value = Esxtool.cli_datastorevalue

            If Esxtool.abortCheck Then
                Exit Sub
            End If
            'retrieve VM's folder
            Dim vMFolder As ManagedObjectReference
            vMFolder = Esxtool.cb.getServiceUtil().GetMoRefProp(dc_mor, "vmFolder")

            If Esxtool.abortCheck Then
                Exit Sub
            End If
            Dim resourcePool As ManagedObjectReference
            Dim computeResource As ManagedObjectReference

            ' A host's parent is its compute resource, and that resource's resourcePool is the
            ' pool the clone is placed in.
            computeResource = Esxtool.cb.getServiceUtil().GetMoRefProp(host_mor, "parent")
            resourcePool = Esxtool.cb.getServiceUtil().GetMoRefProp(computeResource, "resourcePool")

            Dim cloneSpec As New VirtualMachineCloneSpec
            Dim relocateSpec As New VirtualMachineRelocateSpec()
            relocateSpec.datastore = dataStore
            relocateSpec.host = host_mor
            relocateSpec.pool = resourcePool
            cloneSpec.location = relocateSpec
            ' The clone is created powered off and as an ordinary VM rather than a template.
            cloneSpec.powerOn = False
            cloneSpec.template = False

            Dim cloneTask As ManagedObjectReference

            If Esxtool.abortCheck Then
                Exit Sub
            End If
            ' The clone goes into the datacenter's VM folder under the name in cli_target.
            cloneTask = Esxtool.cb.getConnection().Service.CloneVM_Task(vmmor, vMFolder, Esxtool.cli_target, cloneSpec)

            If Not WaitForCloneTask(cloneTask) Then
                Exit Sub
            End If
            If Esxtool.abortCheck Then
                Exit Sub
            End If
            ' Only the success path logs this; the actual disconnect happens in the Finally block.
            Log.Operation(Esxtool.ESX_OP_DISCONNECTING & "|" & Esxtool.cli_url.Host)
        Finally
            ' Disconnect errors are ignored. This runs on every exit after connecting.
            Try
                Esxtool.cb.disConnect()
            Catch ex As Exception

            End Try
        End Try


    End Sub

End Class
