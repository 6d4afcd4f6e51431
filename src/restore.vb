' Restores a virtual machine from a local backup folder onto a datastore and registers it.
' VirtualMachineRestore runs the sequence: name checks, HEAD probes through SDK.PreAuthHttp,
' reading the backup XML, a version check via GetContentAbout, directory creation through
' FileManager, uploads through SDK.UploadFile, then registration over the cb connection.
' FileManager relies on str_serverType, which VirtualMachineRestore sets from apiType beforehand.
' Each failure sets Esxtool.iErrorType, logs a pipe-separated line and ends the restore.
Imports System.Net
Imports System.IO
Imports System.Xml
Public Class Restore
    'Tipo di Server
    Private Shared str_serverType As String = String.Empty
    ''' <summary>
    ''' Calls method on the file manager page in two requests that share one cookie container. A GET
    ''' reads the session nonce, then a form POST carries it with the datastore path and datacenter.
    ''' HTTP errors propagate as exceptions.
    ''' </summary>
    Public Shared Sub FileManager(ByVal filepath As String, ByVal datastore As String, ByVal datacenter As String, ByVal method As String)
        'Crea una directory
        Dim cookieJar As New CookieContainer
        Dim strResult, strPost As String
        Dim myReader As StreamReader
        Dim writer As StreamWriter
        Dim strSN As String = String.Empty
        Dim moid As String = String.Empty
        If str_serverType = "ESX" Then
            moid = "ha%2dnfc%2dfile%2dmanager"
        ElseIf str_serverType = "vCenter" Then
            moid = "FileManager"
        End If
        Dim moUri = cb.get_option("url").Replace("sdk", "mob") & "/?moid=" & moid & "&method=" & method
        Dim wRequest = DirectCast(WebRequest.Create(moUri), HttpWebRequest)
        wRequest.Credentials = New NetworkCredential(cli_username, cli_password)
        wRequest.CookieContainer = cookieJar
        Dim myWebResponse As WebResponse = wRequest.GetResponse
        myReader = New StreamReader(myWebResponse.GetResponseStream)
        strResult = myReader.ReadToEnd()
        myReader.Close()
        strSN = String.Empty
        ' The nonce is the 36 characters starting 43 past the marker, so strSN reads
        ' "vmware-session-nonce=", then those characters, then "&". Without the marker the POST
        ' carries no nonce.
        If strResult.Contains("vmware-session-nonce") Then
            strSN = strResult.Substring(strResult.IndexOf("vmware-session-nonce"), 20) & "=" & strResult.Substring(strResult.IndexOf("vmware-session-nonce") + 43, 36) & "&"
        End If
        wRequest.GetResponse.Close()
        myWebResponse.Close()
        wRequest = DirectCast(WebRequest.Create(moUri), HttpWebRequest)
        wRequest.CookieContainer = cookieJar
        wRequest.Credentials = New NetworkCredential(cli_username, cli_password)
        wRequest.ContentType = "application/x-www-form-urlencoded"
        wRequest.Method = "POST"
        ' Decoded, name reads "[datastore] filepath". The arguments are inserted unescaped, so
        ' they must need no URL encoding.
        strPost = strSN & "name=%5B" & datastore & "%5D+" & filepath & "&datacenter=%3Cdatacenter+type%3D%22Datacenter%22%3E" & datacenter & "%3C%2Fdatacenter%3E%0D%0A"
        writer = New StreamWriter(wRequest.GetRequestStream)
        writer.Write(strPost)
        writer.Close()
        wRequest.GetResponse()
        writer.Close()
        wRequest.GetResponse.Close()
    End Sub
    'Legge le info da Content.about 
    Public Shared Function GetContentAbout(ByVal info As String) As String
        ' Returns the text between the first <info> and </info> of the content.about page. For
        ' info "name" with "<name>" at index 10 and "</name>" at 19, start is 10+4+2 = 16 and
        ' length is 19-10-4-2 = 3. A missing tag can make Substring throw.
        Dim strResult, strReturn As String
        Dim moUri = cb.get_option("url").Replace("sdk", "mob") & "/?moid=ServiceInstance&doPath=content%2eabout"
        Dim wRequest = DirectCast(WebRequest.Create(moUri), HttpWebRequest)
        wRequest.Credentials = New NetworkCredential(cli_username, cli_password)
        Dim myWebResponse As WebResponse = wRequest.GetResponse
        Dim myReader = New StreamReader(myWebResponse.GetResponseStream)
        strResult = myReader.ReadToEnd()
        myReader.Close()
        strReturn = strResult.Substring(strResult.IndexOf("<" & info & ">") + info.Length + 2, strResult.IndexOf("</" & info & ">") - strResult.IndexOf("<" & info & ">") - info.Length - 2)
        wRequest.GetResponse.Close()
        myWebResponse.Close()
        Return strReturn
    End Function
    Public Shared Sub VirtualMachineRestore()
        Dim datacenterMor, registerTask, vmFolder, resourcePool, hostMor, computeResource As VimApi.ManagedObjectReference
        Dim lPath As String
        Dim srcFileName As String = String.Empty
        Dim tarFileName As String
        Dim apiType As String
        Dim fileRow As Object
        Dim listFile() As String
        Dim strFolder As String
        strFolder = Esxtool.cli_url.ToString.Replace("sdk", "folder")
        ' Imposta Default ha-datacenter
        If cli_datacenter = vbNullString Then
            cli_datacenter = "ha-datacenter"
        End If
        Try
            CheckName(strFolder, cli_datastore, cli_datacenter, cli_vmname)
        Catch ex As Exception
            Esxtool.iErrorType = ERR_NOTVALIDCHARACTERS
            Log.Operation(ESX_OP_OER & "|" & Esxtool.iErrorType & "|" & ex.Message)
            Exit Sub
        End Try
        ' Inizio Operazioni restore
        Log.Operation(ESX_OP_VERVMEXISTS & "|" & cli_vmname)
        ' Controllo Esistenza cartella della VM su Datastore
        Try
            ' A successful HEAD means the VM folder exists, so the restore ends with ERR_VMEXISTS.
            ' Any exception, a 404 included, counts as absent and jumps to checkLocalDir.
            SDK.PreAuthHttp(strFolder & "/" & cli_vmname & "?dcPath=" & cli_datacenter & "&dsName=" & cli_datastore)
            Log.Operation(ESX_OP_OER & "|" & ERR_VMEXISTS & "|" & cli_vmname)
            Esxtool.iErrorType = ERR_VMEXISTS
        Catch ex As Exception
            Log.Operation(ESX_OP_VERVMOK)
            GoTo checkLocalDir
        End Try
        Exit Sub
checkLocalDir:
        ' Controllo Esistenza Path Locale
        If Not Directory.Exists(cli_localpath) Then
            Log.Operation(ESX_OP_OER & "|" & ERR_PATHNOTFOUND & "|" & cli_localpath)
            Esxtool.iErrorType = ERR_PATHNOTFOUND
            Exit Sub
        End If
        ' Controllo se è presente UraniumBackup.xml nel path locale
        listFile = Directory.GetFiles(cli_localpath, "UraniumBackup*.xml")
        ' Zero or several matching backup files both stop the restore.
        If listFile.Length <> 1 Then
            Log.Operation(ESX_OP_OER & "|" & ERR_XMLNOTFOUND)
            Esxtool.iErrorType = ERR_XMLNOTFOUND
            Exit Sub
        End If
        dsXML.ReadXml(listFile(0))
        ' The character at index 5 of row 0, column 1 of table 0 is found in sVMHVersion, and the
        ' server version's first character in sESXVersion. A higher backup position refuses the VM
        ' and logs the sESXVersion entry at that position.
        If Array.IndexOf(sVMHVersion, dsXML.Tables(0).Rows(0)(1).ToString.Substring(5, 1)) > Array.IndexOf(sESXVersion, GetContentAbout("version").Substring(0, 1)) Then
            Log.Operation(ESX_OP_OER & "|" & ERR_VMNOTCOMPATIBLE & "|" & sESXVersion(Array.IndexOf(sVMHVersion, dsXML.Tables(0).Rows(0)(1).ToString.Substring(5, 1))))
            Esxtool.iErrorType = ERR_VMNOTCOMPATIBLE
            Exit Sub
        End If
        ' Must run before FileManager, which picks its moid from str_serverType.
        apiType = GetContentAbout("apiType")
        If apiType.Contains("HostAgent") Then
            str_serverType = "ESX"
        ElseIf apiType.Contains("VirtualCenter") Then
            str_serverType = "vCenter"
        End If
        If abortCheck Then Exit Sub
        Log.Operation(ESX_OP_MAKINGSERVERDIR)
        Try
            FileManager(cli_vmname, cli_datastore, cli_datacenter_value, "makeDirectory")
        Catch ex As Exception
            Log.Operation(ESX_OP_OER & "|" & ERR_MAKINGDIR & "|" & ex.Message)
            Esxtool.iErrorType = ERR_MAKINGDIR
            Exit Sub
        End Try
        If abortCheck Then Exit Sub
        Log.Operation(ESX_OP_SERVERDIRCREATED)
        ' Inizio Copia file su DS
        If abortCheck Then Exit Sub
        Log.Operation(ESX_OP_RESTORINGVM & "|" & dsXML.Tables(1).TableName & "|" & cli_vmname)
        Try
            ' Re-probes the created folder, and eraseRestoreDir is set only once this succeeds.
            SDK.PreAuthHttp(strFolder & "/" & cli_vmname & "?dcPath=" & cli_datacenter & "&dsName=" & cli_datastore)
            eraseRestoreDir = True
        Catch ex As Exception
            Log.Operation(ESX_OP_OER & "|" & ERR_AUTHENTICATION & "|" & ex.Message)
            Esxtool.iErrorType = ERR_AUTHENTICATION
            Exit Sub
        End Try
        ' Uploads each file named in table 1 into the VM folder. The last name ending in "vmx"
        ' becomes srcFileName for registration. A failed upload ends the restore with earlier
        ' files left on the server.
        For Each fileRow In dsXML.Tables(1).Rows
            If abortCheck Then Exit For
            lPath = cli_localpath & "\" & fileRow.item("FileName")
            If lPath.EndsWith("vmx") Then
                srcFileName = lPath
            End If
            tarFileName = strFolder & "/" & cli_vmname & "/" & Path.GetFileName(lPath) & "?dcPath=" & cli_datacenter & "&dsName=" & cli_datastore
            Try
                SDK.UploadFile(lPath, tarFileName)
            Catch ex As Exception
                Log.Operation(ESX_OP_OER & "|" & ERR_RESTORINGVM & "|" & ex.Message)
                Esxtool.iErrorType = ERR_RESTORINGVM
                Exit Sub
            End Try
        Next
        ' Registra VM
        If abortCheck Then Exit Sub
        Log.Operation(ESX_OP_VMRESTOREDOK)
        If abortCheck Then Exit Sub
        Log.Operation(ESX_OP_CONNECTING & "|" & cli_url.Host)
        Try
            cb.connect()
        Catch ex As Exception
            Log.Operation(ESX_OP_OER & "|" & ERR_CONNECTION)
            Esxtool.iErrorType = ERR_CONNECTION
            Exit Sub
        End Try
        Try
            Dim about As String = cb.getConnection()._sic.about.fullName
            If abortCheck Then Exit Sub
            Log.Operation(ESX_OP_CONNECTED & "|" & cli_url.Host & "|" & about)
            If abortCheck Then Exit Sub
            datacenterMor = New VimApi.ManagedObjectReference
            datacenterMor.type = "Datacenter"
            datacenterMor.Value = cli_datacenter_value
            If abortCheck Then Exit Sub
            hostMor = New VimApi.ManagedObjectReference
            hostMor.type = "HostSystem"
            hostMor.Value = cli_hostsystem_value
            ' The host's parent is its compute resource. That resource's resourcePool and the
            ' datacenter's vmFolder are passed to RegisterVM_Task.
            computeResource = cb.getServiceUtil().GetMoRefProp(hostMor, "parent")
            resourcePool = cb.getServiceUtil().GetMoRefProp(computeResource, "resourcePool")
            'Define the folder to register the VM
            vmFolder = cb.getServiceUtil().GetMoRefProp(datacenterMor, "vmFolder")
            If abortCheck Then Exit Sub
            Log.Operation(ESX_OP_REGVM & "|" & cli_vmname)
            'Perform VM registration task
            registerTask = cb.getConnection()._service.RegisterVM_Task(vmFolder, "[" & cli_datastore & "] " & cli_vmname & "/" & Path.GetFileName(srcFileName), cli_vmname, False, resourcePool, hostMor)
            cb.getServiceUtil().WaitForTask(registerTask)
            If abortCheck Then Exit Sub
            Log.Operation(ESX_OP_REGVMDONE & "|" & cli_vmname)
            If abortCheck Then Exit Sub
            Log.Operation(ESX_OP_DISCONNECTING & "|" & cli_url.Host)
        Finally
            Try
                cb.disConnect()
            Catch ex As Exception
            End Try
        End Try
    End Sub
End Class
