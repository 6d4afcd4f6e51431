' Backs up one virtual machine from an ESX host to a local timestamped folder, using the VimApi
' web service and datastore HTTP downloads. VirtualMachineBackup drives the run in order: it
' connects, finds the VM, clears leftover snapshots named UraniumBackup, downloads the config
' files, creates a temporary snapshot, downloads the disk files, removes the snapshot, prunes old
' backup folders and finally writes an XML manifest. The download methods add one row per file to
' the shared dsXML table. They rely on sBackupPath, sDatacenter and snapMor having been set by the
' earlier steps. Most steps check abortCheck and, when it is set, return without logging.
Imports System.IO
Imports System.Threading.Thread
Imports VimApi

Public Class Backup

    ''' <summary>
    ''' Removes repeated entries in place, comparing by ToString and keeping the first occurrence,
    ''' so order is preserved. For each i it scans backwards from the end, so RemoveAt(j) never
    ''' shifts an index still to be checked. Example: a,b,a,c,b becomes a,b,c,b after i=0 and a,b,c
    ''' after i=1.
    ''' </summary>
    Private Shared Sub RemoveDuplicate(ByVal arr As ArrayList)
        Dim i As Integer = 0
        ' The list only shrinks above i, so i reaches Count and the loop ends; an empty list exits
        ' at once.
        While i <> arr.Count
            For j As Integer = arr.Count - 1 To i + 1 Step -1
                If arr.Item(i).ToString = arr.Item(j).ToString Then arr.RemoveAt(j)
            Next
            i += 1
        End While
    End Sub

    ' This method nukes old backups. Careful!
    Private Shared Sub DeleteOldBackups(ByVal iBackupsToKeep As Integer)

        ' Only subfolders whose names are shaped like the yyyyMMdd-HHmmss stamp made by
        ' VirtualMachineBackup are candidates.
        Dim vSubdirs() As String = Directory.GetDirectories(Esxtool.cli_localpath & "\" & cli_vmname, "????????-??????")
        Dim backupDirs As New ArrayList

        For Each subDir In vSubdirs
            ' A folder counts only if it holds the manifest XML, which is written as the last step
            ' of a run. So the run in progress and folders left by failed runs are neither counted
            ' nor deleted.
            If (Directory.GetFiles(subDir, "UraniumBackup_" & Esxtool.cli_vmname & ".xml").Length <> 0) Then
                backupDirs.Add(subDir)
            End If
        Next

        ' The stamp sorts in time order, so the oldest backups come first.
        backupDirs.Sort()

        If (backupDirs.Count + 1 > iBackupsToKeep) Then
            ' Deletes Count - keep + 1 folders because the new backup is not counted yet. Example:
            ' keep 3 with 5 finished backups deletes indexes 0 to 2, leaving 2 old ones plus the
            ' new one.
            For i As Integer = 0 To backupDirs.Count - iBackupsToKeep
                Directory.Delete(backupDirs(i), True)
            Next
        End If


    End Sub

    ''' <summary>
    ''' Downloads the .vmx and every file in the layout's configfile list into sBackupPath, then
    ''' rewrites fileName lines in the saved .vmx. It also sets the shared sDatacenter,
    ''' sDatastoreCfg and sDirectoryCfgName; DownloadVmDiskFiles reuses sDatacenter.
    ''' </summary>
    Private Shared Sub DownloadVmConfigFiles(ByVal vmMor As ManagedObjectReference)

        Dim config As String
        Dim reader As StreamReader
        Dim sMORInfo, sConfigFile As String
        Dim sDir As String
        Dim cfgFile As String
        Dim oVmFilesObject, config_CfgObject As Object

        oVmFilesObject = cb.getServiceUtil().GetDynamicProperty(vmMor, "layout")
        config_CfgObject = cb.getServiceUtil().GetDynamicProperty(vmMor, "config")

        Dim arrayConfigfile As String() = oVmFilesObject.configfile

        sConfigFile = GetFileName(config_CfgObject.files.vmpathname)

        sMORInfo = sConfigFile & ";"
        For Each cfgFile In arrayConfigfile
            sMORInfo = sMORInfo & cfgFile & ";"
        Next

        ' The logged count is the extra config files plus the .vmx itself, matching the names
        ' joined in sMORInfo.
        Log.Operation(ESX_OP_DLCONFFILES & "|" & CStr(arrayConfigfile.Length + 1) & "|" & sMORInfo.Trim(";"))

        sDir = config_CfgObject.files.vmpathname.ToString ' This is the path of config file. Something like [storagename] vmname/vmname.vmx

        sDatacenter = GetDatacenterName(vmMor)
        ' For [ds1] vm/vm.vmx the last bracket is at 4, so Substring(1, 3) gives ds1; the length
        ' LastIndexOf("]") - 1 assumes the path starts with the bracket.
        sDatastoreCfg = sDir.Substring(sDir.IndexOf("[") + 1, sDir.LastIndexOf("]") - 1) 'Extracts the storage name from the layout
        ' Takes the text between "] " and the last slash: for [ds1] vm/vm.vmx that is start 6,
        ' length 8 - 4 - 2 = 2, giving vm.
        sDirectoryCfgName = sDir.Substring(sDir.LastIndexOf("]") + 2, sDir.LastIndexOf("/") - sDir.LastIndexOf("]") - 2)

        'Config file first
        If abortCheck Then Exit Sub
        CheckName(sConfigFile)
        ' Datastore files are fetched over the host's /folder/ HTTP path, with the datacenter and
        ' datastore passed as query arguments.
        Dim url As String = "https://" & cli_url.Host & "/folder/" & sDirectoryCfgName & "/" & sConfigFile & "?dcPath=" & sDatacenter & "&dsName=" & sDatastoreCfg
        SDK.DownloadFile(url, sBackupPath & "\" & sConfigFile)

        For Each cfgFile In arrayConfigfile
            If abortCheck Then Exit Sub
            CheckName(cli_url.Host, sDirectoryCfgName, cfgFile, sDatacenter, sDatastoreCfg)
            url = "https://" & cli_url.Host & "/folder/" & sDirectoryCfgName & "/" & cfgFile & "?dcPath=" & sDatacenter & "&dsName=" & sDatastoreCfg
            SDK.DownloadFile(url, sBackupPath & "\" & cfgFile)
            ' Each extra file gets a manifest row as soon as it is downloaded; the .vmx row is
            ' added only after it has been rewritten.
            dsXML.Tables(cli_vmname).Rows.Add(New String() {cfgFile, sDatastoreCfg, sDatacenter})
        Next

        Sleep(1000) 'We have some configs to fix, so we need to give some time to sleep...

        reader = New StreamReader(sBackupPath & "\" & sConfigFile)
        config = String.Empty

        Dim pathSnap As New ArrayList
        Dim aFilename As String
        Dim myArray As String()

        ' Collects every line mentioning fileName whose GetFileName result differs from the whole
        ' line, pairing the old line with its replacement.
        While (reader.EndOfStream = False)
            Try
                config = reader.ReadLine
            Catch ex As Exception
                reader.Close()
                Throw ex
            End Try

            If config.Contains("fileName") Then
                aFilename = GetFileName(config)
                If aFilename <> config Then
                    ' The replacement keeps the text up to two characters past "=" (the key, "="
                    ' and the following space), then a quote and the GetFileName result.
                    myArray = New String() {config, config.Substring(0, config.IndexOf("=") + 2) & ControlChars.Quote & aFilename}
                    pathSnap.Add(myArray)
                End If
            End If

        End While
        reader.Close()

        ' Replacements run only after the reader is closed, since ReplaceString works on the same
        ' file that was being read.
        For Each content As Object In pathSnap
            ReplaceString(sBackupPath & "\" & sConfigFile, content(0), content(1))
        Next
        dsXML.Tables(cli_vmname).Rows.Add(New String() {sConfigFile, sDatastoreCfg, sDatacenter})
    End Sub

    ''' <summary>
    ''' Downloads the disk files listed under the VM layout's snapshots. For each .vmdk descriptor
    ''' it also rewrites parentFileNameHint and fetches the extent file the descriptor names. Needs
    ''' snapMor from the temporary snapshot and sDatacenter from DownloadVmConfigFiles.
    ''' </summary>
    Private Shared Sub DownloadVmDiskFiles(ByVal vmMor As ManagedObjectReference)

        Dim strHost As String = New System.Uri(Esxtool.cb.get_option("url")).Host

        Dim oVmFilesObject As Object = cb.getServiceUtil().GetDynamicProperty(vmMor, "layout")

        If abortCheck Then Exit Sub

        Dim disksArrayList As New ArrayList
        For Each item In oVmFilesObject.snapshot
            ' For the temporary snapshot in snapMor only .vmdk files are taken; for every other
            ' snapshot all listed files are.
            If item.key.value = snapMor.Value.ToString Then
                For i = 0 To item.snapshotfile.Length - 1
                    If item.snapshotfile(i).ToString.EndsWith(".vmdk") Then
                        disksArrayList.Add(item.snapshotfile(i))
                    End If
                Next
            Else
                For i = 0 To item.snapshotfile.Length - 1
                    disksArrayList.Add(item.snapshotfile(i))
                Next
            End If
        Next

        ' The same path can be listed under several snapshots, so the list is cut to one entry per
        ' path before counting and downloading.
        RemoveDuplicate(disksArrayList)

        Dim fileItem As Object
        Dim reader As StreamReader = Nothing
        Dim threadKeepAlive As Threading.Thread
        Dim url As String

        ' Runs Thr_keepalive.KeepAlive beside the long downloads; as a background thread it does
        ' not keep the process running on its own.
        threadKeepAlive = New Threading.Thread(AddressOf Thr_keepalive.KeepAlive)
        threadKeepAlive.IsBackground = True
        threadKeepAlive.Start()

        Dim iCountDiskFiles As Integer = 0
        Dim diskFileList As String = String.Empty
        Dim extentFileName As String 'The descriptor's extent file

        For Each fileItem In disksArrayList
            diskFileList = diskFileList & fileItem.ToString & ";"
            ' Just to update the percentage in monitor.
            If fileItem.ToString.EndsWith("vmdk") Then
                ' A .vmdk counts as two downloads: the descriptor and the extent file read from
                ' it.
                iCountDiskFiles = iCountDiskFiles + 2
            Else
                iCountDiskFiles = iCountDiskFiles + 1
            End If
        Next
        Log.Operation(ESX_OP_DLVMFILES & "|" & CStr(iCountDiskFiles) & "|" & diskFileList.Trim(";"))

        Try
            For i As Integer = 0 To disksArrayList.Count - 1
                If abortCheck Then Exit Sub
                'Retrieving info from each file
                sDirectoryDiskName = disksArrayList(i).Substring(disksArrayList(i).LastIndexOf("]") + 2, disksArrayList(i).LastIndexOf("/") - disksArrayList(i).LastIndexOf("]") - 2)
                ' Layout paths look like [ds1] vm/vm-000001.vmdk. The directory is the text
                ' between "] " and the last slash (vm). The datastore is the text from index 1 up
                ' to the first "]" (ds1).
                sDatastoreDisk = disksArrayList(i).ToString.Substring(1, disksArrayList(i).ToString.IndexOf("]") - 1)
                CheckName(strHost, sDirectoryDiskName, GetFileName(disksArrayList(i)), sDatacenter, sDatastoreDisk)
                url = "https://" & strHost & "/folder/" & sDirectoryDiskName & "/" & GetFileName(disksArrayList(i)) & "?dcPath=" & sDatacenter & "&dsName=" & sDatastoreDisk
                SDK.DownloadFile(url, sBackupPath & "\" & GetFileName(disksArrayList(i)))
                dsXML.Tables(cli_vmname).Rows.Add(New String() {GetFileName(disksArrayList(i)), sDatastoreDisk, sDatacenter})
                'If we download a vmdk file, we need to patch it with the parent hint for the backup VM.
                If GetFileName(disksArrayList(i)).EndsWith("vmdk") Then
                    If abortCheck Then Exit Sub
                    'Initializing variables
                    reader = File.OpenText(sBackupPath & "\" & GetFileName(disksArrayList(i)))
                    Dim line As String = String.Empty
                    Dim fileSearch As String = String.Empty
                    Dim diskFile As String = String.Empty
                    Dim found As Boolean = False
                    'Fin initializing variables
                    reader.ReadLine()
                    While Not line.Contains("# Extent description")
                        If line.Contains("parentFileNameHint") Then
                            ' Takes the text between the first and last quote. fileSearch becomes
                            ' the exact original key="value" text, and diskFile the same key
                            ' holding only GetFileName of the value.
                            fileSearch = line.Substring(line.IndexOf(ControlChars.Quote) + 1, line.LastIndexOf(ControlChars.Quote) - line.IndexOf(ControlChars.Quote) - 1)
                            diskFile = fileSearch
                            fileSearch = "parentFileNameHint=" & ControlChars.Quote & fileSearch & ControlChars.Quote
                            diskFile = "parentFileNameHint=" & ControlChars.Quote & GetFileName(diskFile) & ControlChars.Quote
                            found = True
                        End If
                        line = reader.ReadLine
                    End While
                    ' The first extent line, for example RW 41943040 VMFS "vm-flat.vmdk". Its quoted part,
                    ' kept below, is the file fetched.
                    extentFileName = reader.ReadLine
                    reader.Close()
                    'If we find parentFileNameHint, we replace it and then we download the parent file.
                    If found = True Then
                        ' Runs after reader.Close, since ReplaceString rewrites the same file.
                        ReplaceString(sBackupPath & "\" & GetFileName(disksArrayList(i)), fileSearch, diskFile)
                    End If
                    If abortCheck Then Exit Sub
                    ' The extent name is the text between the first and last quote of that line.
                    ' It is fetched from the same datastore directory as its descriptor, reusing
                    ' sDirectoryDiskName and sDatastoreDisk.
                    extentFileName = extentFileName.Substring(extentFileName.IndexOf(ControlChars.Quote) + 1, extentFileName.LastIndexOf(ControlChars.Quote) - extentFileName.IndexOf(ControlChars.Quote) - 1)
                    CheckName(strHost, sDirectoryDiskName, extentFileName, sDatacenter, sDatastoreDisk)
                    url = "https://" & strHost & "/folder/" & sDirectoryDiskName & "/" & extentFileName & "?dcPath=" & sDatacenter & "&dsName=" & sDatastoreDisk
                    SDK.DownloadFile(url, sBackupPath & "\" & extentFileName)
                    dsXML.Tables(cli_vmname).Rows.Add(New String() {extentFileName, sDatastoreDisk, sDatacenter})
                End If
            Next
        Finally
            ' Also on an abort or an error, so no keep-alive thread or descriptor is left open.
            threadKeepAlive.Abort()
            If reader IsNot Nothing Then reader.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Polls a snapshot task every 2 seconds, logging progress to the monitor, and returns True
    ''' once info.state is success. It returns False when abortCheck is set or the state turns to
    ''' error. On error it logs the fault's message and sets iErrorType to ERR_SNAPSHOT, and each
    ''' caller then stops the backup.
    ''' </summary>
    Private Shared Function WaitForSnapTask(ByVal _snapTaskMor As ManagedObjectReference, _
                                                ByVal operation As String) As Boolean

        Dim currentSnapState As String
        Dim currentPercent As Integer = 0
        'Feedback monitor: 0% snapnot task scheduled
        Log.Snapshot(currentPercent, operation)
        'Give some time for the retrasmission. Thus, we don't consume so much resources
        'at start. After al, we don't sleep al the process...
        Sleep(1000)

        currentSnapState = cb.getServiceUtil().GetDynamicProperty(_snapTaskMor, "info.state").ToString()
        While currentSnapState <> "success"

            If abortCheck Then Return False

            ' info.progress is read only while running; in other states the last percent is logged
            ' again.
            If currentSnapState = "running" Then
                currentPercent = cb.getServiceUtil().GetDynamicProperty(_snapTaskMor, "info.progress")
            End If
            Log.Snapshot(currentPercent, operation)
            ' Feedback monitor: X% snapshot task running    
            System.Threading.Thread.Sleep(2000)
            currentSnapState = cb.getServiceUtil().GetDynamicProperty(_snapTaskMor, "info.state").ToString()
            ' Checked only after each wait, so an error state seen on the first read is reported
            ' one poll later.
            If currentSnapState = "error" Then
                Dim fault As LocalizedMethodFault = cb.getServiceUtil().GetDynamicProperty(_snapTaskMor, "info.error")
                Log.Operation(ESX_OP_OER & "|" & ERR_SNAPSHOT & "|" & fault.localizedMessage)
                iErrorType = ERR_SNAPSHOT
                Return False
            End If

        End While

        'Feedback monitor: 100% snapshot task completed
        cb.getServiceUtil().WaitForTask(_snapTaskMor)
        Log.Snapshot(100, operation)

        Return True

    End Function

    ''' <summary>
    ''' Runs one complete backup of cli_vmname into a new folder under cli_localpath. A failure in
    ''' connecting, finding the VM, downloading or a snapshot task logs an ESX_OP_OER line, sets
    ''' iErrorType and returns before the manifest is written.
    ''' </summary>
    Public Shared Sub VirtualMachineBackup()

        Dim serverFullName As String
        Dim sVersion As String
        Dim keep As Integer
        'For snapshots
        Dim taskMoRef As ManagedObjectReference
        Dim groupName As String
        Dim description As String

        ' DeleteOldBackups later matches and sorts folders by this yyyyMMdd-HHmmss stamp.
        sBackupPath = cli_localpath & "\" & cli_vmname & "\" & Date.Now.ToString("yyyyMMdd-HHmmss")
        Log.Operation(ESX_OP_VMNAMEPATH & "|" & cli_vmname & "|" & sBackupPath)

        dsXML.DataSetName = "UraniumBackup"

        ' <vm>_info gets one row with server name and VM version at the end; <vm> gets one
        ' FileName, Datastore, Datacenter row per downloaded file.
        dsXML.Tables.Add(cli_vmname & "_info")
        dsXML.Tables(cli_vmname & "_info").Columns.Add("Server")
        dsXML.Tables(cli_vmname & "_info").Columns.Add("VirtualMachine")
        dsXML.Tables.Add(cli_vmname)
        dsXML.Tables(cli_vmname).Columns.Add("FileName")
        dsXML.Tables(cli_vmname).Columns.Add("Datastore")
        dsXML.Tables(cli_vmname).Columns.Add("Datacenter")

        taskMoRef = Nothing
        groupName = "UraniumBackup"
        description = "Temporary Snaphost for Backup"

        If abortCheck Then Exit Sub
        Log.Operation(ESX_OP_CONNECTING & "|" & cli_url.Host)

        Try
            cb.connect()
        Catch ex As Exception
            Log.Operation(ESX_OP_OER & "|" & ERR_CONNECTION)
            iErrorType = ERR_CONNECTION
            Exit Sub
        End Try

        ' Exit Sub inside this Try still runs the Finally, so every path after a successful
        ' connect disconnects.
        Try
            serverFullName = Esxtool.cb.getConnection()._sic.about.fullName
            If abortCheck Then Exit Sub
            Log.Operation(ESX_OP_CONNECTED & "|" & cli_url.Host & "|" & serverFullName)

            If abortCheck Then Exit Sub
            Log.Operation(ESX_OP_SEARCHINGVM & "|" & cli_vmname)
            ' Searches from the root for a VirtualMachine with this name; Nothing means it was not
            ' found.
            Dim vmMor As ManagedObjectReference = cb.getServiceUtil().GetDecendentMoRef(Nothing, "VirtualMachine", cli_vmname)
            sVersion = ""
            If abortCheck Then Exit Sub
            If vmMor Is Nothing Then
                Log.Operation(ESX_OP_OER & "|" & ERR_VMNOTFOUND & "|" & cli_vmname)
                iErrorType = ERR_VMNOTFOUND
                Exit Sub
            End If

            sVersion = cb.getServiceUtil().GetDynamicProperty(vmMor, "config.version").ToString
            Log.Operation(ESX_OP_VMFOUND & "|" & cli_vmname & "|" & sVersion)

            If abortCheck Then Exit Sub
            Log.Operation(ESX_OP_DELETINGURSNAP & "|" & groupName)

            'Checking the tree if there is an old snapshot with the same name that we're going to use.
            'That happens, for example, if the program has crashed while creating the snapshot.
            Dim VmSnapInfo As VirtualMachineSnapshotInfo = cb.getServiceUtil().GetDynamicProperty(vmMor, "snapshot")
            If Not VmSnapInfo Is Nothing Then
                ' Only the first root snapshot and then the first child at each level are checked,
                ' walking a single chain down the tree read before any removal.
                If VmSnapInfo.rootSnapshotList(0).name = "UraniumBackup" Then
                    taskMoRef = cb.getConnection()._service.RemoveSnapshot_Task(VmSnapInfo.rootSnapshotList(0).snapshot, False)
                    If (WaitForSnapTask(taskMoRef, "delete") = False) Then
                        Exit Sub
                    End If
                End If
                Dim rootArray As VirtualMachineSnapshotTree() = VmSnapInfo.rootSnapshotList(0).childSnapshotList
                While Not rootArray Is Nothing
                    If rootArray(0).name = "UraniumBackup" Then
                        taskMoRef = cb.getConnection()._service.RemoveSnapshot_Task(rootArray(0).snapshot, False)
                        If (WaitForSnapTask(taskMoRef, "delete") = False) Then
                            Exit Sub
                        End If
                    End If
                    rootArray = rootArray(0).childSnapshotList
                End While
            End If

            If abortCheck Then Exit Sub
            Log.Operation(ESX_OP_URSNAPDELETED & "|" & groupName)

            If abortCheck Then Exit Sub
            Log.Operation(ESX_OP_CREATINGVMDIR)

            Directory.CreateDirectory(sBackupPath)
            eraseBackupDir = True    'If something fails, we're going to erase the backup directory.

            If abortCheck Then Exit Sub
            Try
                ' Config files are fetched before the snapshot is taken, and they set the
                ' sDatacenter that DownloadVmDiskFiles needs.
                DownloadVmConfigFiles(vmMor)
            Catch ex As Exception
                ' Keeps ERR_NOTVALIDCHARACTERS if it was set during the download, otherwise
                ' reports the config download error.
                If iErrorType <> ERR_NOTVALIDCHARACTERS Then iErrorType = ERR_DOWNLOADCONFIG
                Log.Operation(ESX_OP_OER & "|" & CStr(iErrorType) & "|" & ex.Message)
                Exit Sub
            End Try
            If abortCheck Then Exit Sub
            Log.Operation(ESX_OP_DLCONFFILESDONE)

            If abortCheck Then Exit Sub
            Log.Operation(ESX_OP_CREATINGTEMPSNAP)

            ' Take snapshot operation
            taskMoRef = cb.getConnection()._service.CreateSnapshot_Task(vmMor, groupName, description, False, iQuiesce = 1)
            ' The snapshot is taken without memory, and quiesced only when iQuiesce is 1.
            If (WaitForSnapTask(taskMoRef, "create") = False) Then
                Exit Sub
            End If
            If abortCheck Then Exit Sub
            Log.Operation(ESX_OP_TEMPSNAPCREATED)

            'Get the snapshot MOR from the task info
            snapMor = CType(cb.getServiceUtil().GetDynamicProperty(taskMoRef, "info.result"), ManagedObjectReference)

            If abortCheck Then Exit Sub
            Try
                ' snapMor must be set before this call, since DownloadVmDiskFiles uses it to
                ' choose which snapshot's files are limited to .vmdk.
                DownloadVmDiskFiles(vmMor)
            Catch ex As Exception
                If iErrorType <> ERR_NOTVALIDCHARACTERS Then iErrorType = ERR_DOWNLOADDISK
                Log.Operation(ESX_OP_OER & "|" & CStr(iErrorType) & "|" & ex.Message)
                Exit Sub
            End Try

            If abortCheck Then Exit Sub
            Log.Operation(ESX_OP_DLVMFILESDONE)

            If abortCheck Then Exit Sub
            Log.Operation(ESX_OP_DELTEMPSNAP)

            ' Delete Snapshot operation (child snapshots will also be deleted)
            taskMoRef = cb.getConnection()._service.RemoveSnapshot_Task(snapMor, False)
            ' If removal fails the run ends here, so no manifest is written and old backups are
            ' not pruned.
            If (WaitForSnapTask(taskMoRef, "delete") = False) Then
                Exit Sub
            End If
            If abortCheck Then Exit Sub
            Log.Operation(ESX_OP_TEMPSNAPDELETED)

            If abortCheck Then Exit Sub
            Log.Operation(ESX_OP_DISCONNECTING & "|" & cli_url.Host)
        Finally
            Try
                ' Errors from disconnecting are discarded, so they never replace an earlier
                ' failure or stop the pruning that follows.
                cb.disConnect()
            Catch ex As Exception

            End Try
        End Try

        If abortCheck Then Exit Sub
        'Keeping the backups
        keep = IIf(cb.get_option("keep") <> "", Convert.ToInt32(cb.get_option("keep")), 1)

        Try
            ' Pruning runs before the manifest is written, so the new folder is not counted. A
            ' failure here only logs a warning, and the backup still completes.
            DeleteOldBackups(keep)
        Catch ex As Exception
            Log.Operation("WARNING: Error while deleting old backups!" & vbCrLf & ex.Message)
        End Try

        If abortCheck Then Exit Sub
        Log.Operation(ESX_OP_DELOLDBACK & "|" & keep.ToString)

        If abortCheck Then Exit Sub

        'And finally, if we get here... we write the whole XML file.
        dsXML.Tables(cli_vmname & "_info").Rows.Add(New String() {serverFullName, sVersion})
        ' Written last: this file's presence is what marks a folder as a finished backup for
        ' DeleteOldBackups.
        dsXML.WriteXml(sBackupPath & "\UraniumBackup_" & cli_vmname & ".xml")
        If abortCheck Then Exit Sub
        ' Appends name>path; for each finished backup to the shared logVMFolders list.
        logVMFolders = logVMFolders & cli_vmname & ">" & sBackupPath & ";"

    End Sub

End Class
