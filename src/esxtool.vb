' Command-line entry point: it parses options through AppUtil, checks a credential-derived MD5
' digest against the "check" option, copies the options into shared fields read by the operation
' classes, and runs backup, restore, a listing or a clone. Operations report failure through
' iErrorType; Main folds this into iFinalErrorType and writes a closing status line: OKK, ABO for
' -1, or ERR with the code. A background thread runs Thr_abort.AbortCheck while Main works.
' Operations poll the shared abortCheck flag between steps.
Imports VimApi
Imports AppUtil
Imports System.Threading
Imports System.IO
Imports System.Windows.Forms

Public Class Esxtool

    '==========VARIABILI GLOBALI========
    Public Shared cb As AppUtil.AppUtil = Nothing
    Public Shared vmMor As VimApi.ManagedObjectReference = Nothing
    ''' <summary>
    ''' Cleared after each VM in the backup loop so data does not carry over between VMs.
    ''' </summary>
    Public Shared dsXML As New DataSet
    Public Shared cli_url As Uri
    Public Shared cli_username As String = String.Empty
    Public Shared cli_password As String = String.Empty
    Public Shared cli_vmname As String = String.Empty
    Public Shared cli_localpath As String = String.Empty
    Public Shared cli_datastore As String = String.Empty
    Public Shared cli_datastorevalue As String = String.Empty
    Public Shared cli_datacenter As String = String.Empty
    Public Shared cli_datacenter_value As String = String.Empty
    Public Shared cli_hostsystem_value As String = String.Empty
    ''' <summary>
    ''' Name given to the new VM by the clone operation.
    ''' </summary>
    Public Shared cli_target As String = String.Empty

    Public Shared sBackupPath As String = String.Empty
    Public Shared sDirectoryCfgName As String = String.Empty
    Public Shared sDirectoryDiskName As String = String.Empty
    Public Shared sDatacenter As String = String.Empty
    Public Shared sDatastoreCfg As String = String.Empty
    Public Shared sDatastoreDisk As String = String.Empty
    Public Shared snapMor As VimApi.ManagedObjectReference = Nothing
    ''' <summary>
    ''' Overwritten by the quiesce option during backup; 1 is also that option's declared default.
    ''' </summary>
    Public Shared iQuiesce As Int16 = 1
    '===================================
    Public Const ESX_OP_START = "STA"
    Public Const ESX_RES_START = "STR"
    Public Const ESX_OP_VMNAMEPATH = "NEP"
    Public Const ESX_OP_CONNECTING = "CIC"
    Public Const ESX_OP_CONNECTED = "CEF"
    Public Const ESX_OP_SEARCHINGVM = "SVM"
    Public Const ESX_OP_VMFOUND = "VMF"
    Public Const ESX_OP_DELETINGURSNAP = "DSU"
    Public Const ESX_OP_URSNAPDELETED = "USD"
    Public Const ESX_OP_CREATINGVMDIR = "CVD"
    Public Const ESX_OP_DLCONFFILES = "DCF"
    Public Const ESX_OP_DLCONFFILESDONE = "DCC"
    Public Const ESX_OP_CREATINGTEMPSNAP = "CTS"
    Public Const ESX_OP_TEMPSNAPCREATED = "TSC"
    Public Const ESX_OP_DLVMFILES = "DVM"
    Public Const ESX_OP_DLVMFILESDONE = "DVC"
    Public Const ESX_OP_DELTEMPSNAP = "DTS"
    Public Const ESX_OP_TEMPSNAPDELETED = "TSD"
    Public Const ESX_OP_DISCONNECTING = "DDS"
    Public Const ESX_OP_DELOLDBACK = "DOB"
    Public Const ESX_OP_DELBACKDIR = "DBD"
    Public Const ESX_OP_VERVMEXISTS = "VEM"
    Public Const ESX_OP_VERVMOK = "VEC"
    Public Const ESX_OP_MAKINGSERVERDIR = "CDS"
    Public Const ESX_OP_DELETESERVERDIR = "EDS"
    Public Const ESX_OP_SERVERDIRCREATED = "CDC"
    Public Const ESX_OP_RESTORINGVM = "RMI"
    Public Const ESX_OP_VMRESTOREDOK = "RMC"
    Public Const ESX_OP_SEARCHINGDC = "RDI"
    Public Const ESX_OP_DCFOUND = "DCT"
    Public Const ESX_OP_REGVM = "RMS"
    Public Const ESX_OP_REGVMDONE = "RMC"
    ''' <summary>
    ''' Semicolon-separated list appended to the closing status line; outer semicolons are trimmed
    ''' there.
    ''' </summary>
    Public Shared logVMFolders As String = String.Empty

    Public Const ESX_OP_OER = "OER"
    Public Const ESX_OP_OK = "OKK"
    Public Const ESX_OP_ERR = "ERR"
    Public Const ESX_OP_ABORT = "ABO"

    ''' <summary>
    ''' iErrorType holds the current operation's code, with 0 meaning success. iFinalErrorType is
    ''' the run's result, and -1 selects the abort status.
    ''' </summary>
    Public Shared iErrorType As Integer = 0
    Public Shared iFinalErrorType As Integer = 0
    Public Shared abortCheck As Boolean = False
    Public Shared eraseRestoreDir As Boolean = False
    Public Shared eraseBackupDir As Boolean = False
    
    Public Const ERR_INSUFFPARAM = 1
    Public Const ERR_MD5CHECK = 2
    Public Const ERR_VMNOTFOUND = 3
    Public Const ERR_PATHNOTFOUND = 4
    Public Const ERR_CONNECTION = 5
    Public Const ERR_DOWNLOADCONFIG = 6
    Public Const ERR_DOWNLOADDISK = 7
    Public Const ERR_XMLNOTFOUND = 8
    Public Const ERR_VMEXISTS = 9
    Public Const ERR_MAKINGDIR = 10
    Public Const ERR_AUTHENTICATION = 11
    Public Const ERR_RESTORINGVM = 12
    Public Const ERR_DCNOTFOUND = 13
    Public Const ERR_VMNOTCOMPATIBLE = 14
    Public Const ERR_GENERIC = 15
    Public Const ERR_NOTVALIDCHARACTERS = 16
    Public Const ERR_SNAPSHOT = 17
    Public Const ERR_CLONE = 18

    Public Shared sESXVersion() As String = {ERR_INSUFFPARAM, ERR_MD5CHECK, ERR_VMNOTFOUND, ERR_PATHNOTFOUND, ERR_CONNECTION}
    Public Shared sVMHVersion() As String = {ERR_PATHNOTFOUND, ERR_CONNECTION, ERR_DOWNLOADCONFIG, ERR_DOWNLOADDISK, ERR_XMLNOTFOUND}

    ''' <summary>
    ''' Declares the ten options this tool adds. url, username and password are read later but are
    ''' not declared here, so they come from AppUtil's own option set.
    ''' </summary>
    Private Function constructOptions() As AppUtil.OptionSpec()

        Dim options(9) As AppUtil.OptionSpec
        options(0) = New OptionSpec("vmname", "String", 0, "Error", Nothing)
        options(1) = New OptionSpec("localpath", "String", 0, "Error", Nothing)
        options(2) = New OptionSpec("datastore", "String", 0, "Error", Nothing)
        options(3) = New OptionSpec("operation", "String", 0, "Error", Nothing)
        options(4) = New OptionSpec("datacenter", "String", 0, "Error", Nothing)
        options(5) = New OptionSpec("check", "String", 0, "Error", Nothing)
        options(6) = New OptionSpec("keep", "String", 0, "Error", Nothing)
        options(7) = New OptionSpec("hostsystem", "String", 0, "Error", Nothing)
        options(8) = New OptionSpec("target", "String", 0, "Error", Nothing)
        options(9) = New OptionSpec("quiesce", "Int16", 0, "Error", 1)
        Return options
    End Function

    ''' <summary>
    ''' Returns False if any value is empty. A Nothing value also fails, because VB's = treats
    ''' Nothing as equal to String.Empty.
    ''' </summary>
    Private Shared Function checkParameters(ByVal cli_parameters() As String) As Boolean
        For Each parameter As String In cli_parameters
            If (parameter = String.Empty) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Reports any unhandled exception as ERR|15|message, with line breaks replaced by spaces and
    ''' the text cut to 255 characters, then kills the process so nothing else is logged.
    ''' </summary>
    Private Shared Sub EsxTool_Error_Handler(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        iFinalErrorType = ERR_GENERIC
        Dim excep As Exception = e.ExceptionObject
        Log.Operation(ESX_OP_ERR & "|" & iFinalErrorType & "|" & Mid(Replace(excep.Message, vbCrLf, " "), 1, 255))
        Process.GetCurrentProcess.Kill()
    End Sub

    <STAThread()> _
    Shared Sub Main(ByVal Args() As String)
        ' Registered before any other work so that every later failure goes through the handler.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf EsxTool_Error_Handler
        ' Clears files left by a previous run; File.Delete does not throw when a file is missing.
        ' list.txt is the INI file used by File_IO.
        File.Delete(Application.StartupPath & "\log_operation.txt")
        File.Delete(Application.StartupPath & "\log_files.txt")
        File.Delete(Application.StartupPath & "\list.txt")
        File.Delete(Application.StartupPath & "\abort")
        ' Marked as background so it cannot keep the process alive.
        Dim Abortion As New Thread(AddressOf Thr_abort.AbortCheck)
        Abortion.IsBackground = True
        Abortion.Start()

        ' An odd argument count means a name without a value; the error is logged, but processing
        ' continues.
        If (Args.Length Mod 2) = 1 Then
            Log.Operation(ESX_OP_ERR & "|" & ERR_INSUFFPARAM.ToString)
        End If

        For n As Integer = 0 To Args.Length - 1
            If Args.GetValue(n) = "--url" Then
                Args(n + 1) = "https://" & Args(n + 1) & "/sdk"
                Exit For
            End If
        Next

        Dim esxt As New Esxtool
        cb = AppUtil.AppUtil.initialize("ESXTool", esxt.constructOptions(), Args)
        cli_url = New Uri(cb.get_option("url"))
        cli_username = cb.get_option("username")
        cli_password = cb.get_option("password")
        ' Hashes the first two characters of the username, the host and the last two of the
        ' password. For example, admin / esx01 / secret hashes "adesx01et". A username or password
        ' shorter than two characters throws.
        Dim md5_check As String = Common.EncryptMD5standard(cli_username.Substring(0, 2) & cli_url.Host & cli_password.Substring(cli_password.Length - 2, 2))
        ' A mismatch exits before any operation and before the closing status line.
        If (cb.get_option("check") <> md5_check) Then
            Log.Operation(ESX_OP_ERR & "|" & ERR_MD5CHECK)
            Exit Sub
        End If

        Dim vms As String()
        Dim vm As String
        Select Case cb.get_option("operation")
            Case "backup"
                Log.Operation(ESX_OP_START)
                Dim cli_parameters(1) As String
                cli_parameters(0) = cb.get_option("vmname")
                cli_parameters(1) = cb.get_option("localpath")
                If Not checkParameters(cli_parameters) Then
                    Log.Operation(ESX_OP_ERR & "|" & ERR_INSUFFPARAM)
                    Exit Sub
                End If

                cli_vmname = cb.get_option("vmname")
                cli_localpath = cb.get_option("localpath")
                ' Converted implicitly from the option's value.
                iQuiesce = cb.get_option("quiesce")

                ' Several VMs can be listed with ";", e.g. "web;db" runs the backup twice.
                vms = cli_vmname.Split(";")
                For Each vm In vms
                    cli_vmname = vm
                    Backup.VirtualMachineBackup()
                    ' The backup directory is deleted only if this VM failed and the backup marked
                    ' the directory for removal.
                    If eraseBackupDir And iErrorType <> 0 Then
                        Directory.Delete(sBackupPath, True)
                        Log.Operation(ESX_OP_DELBACKDIR & "|" & sBackupPath)
                    End If
                    ' Each failure is moved into iFinalErrorType and iErrorType is reset, so a
                    ' later success does not clear it; the final code is that of the last VM that
                    ' failed.
                    If iErrorType <> 0 Then
                        iFinalErrorType = iErrorType
                        iErrorType = 0
                    End If
                    dsXML.Clear()
                    eraseBackupDir = False
                Next

            Case "restore"
                Log.Operation(ESX_RES_START & "|" & cb.get_option("vmname"))

                Dim cli_parameters(4) As String
                cli_parameters(0) = cb.get_option("vmname")
                cli_parameters(1) = cb.get_option("localpath")
                cli_parameters(2) = cb.get_option("datastore")
                cli_parameters(3) = cb.get_option("datacenter")
                cli_parameters(4) = cb.get_option("hostsystem")
                If Not checkParameters(cli_parameters) Then
                    Log.Operation(ESX_OP_ERR & "|" & ERR_INSUFFPARAM)
                    Exit Sub
                End If

                ' Options take the form "name|id"; restore uses the name part of datastore and
                ' datacenter and the id part of datacenter and hostsystem. A value without "|"
                ' throws when index 1 is read.
                cli_datastore = cb.get_option("datastore").Split("|")(0)
                cli_datacenter = cb.get_option("datacenter").Split("|")(0)
                cli_datacenter_value = cb.get_option("datacenter").Split("|")(1)
                cli_hostsystem_value = cb.get_option("hostsystem").Split("|")(1)
                cli_vmname = cb.get_option("vmname")
                cli_localpath = cb.get_option("localpath")

                Restore.VirtualMachineRestore()
                iFinalErrorType = iErrorType
            Case "listbackup"
                Log.Operation("Creazione della struttura DC/HS/DS del server: " & cli_url.Host)
                List.listbackup()
                iFinalErrorType = iErrorType
            Case "listrestore"
                Log.Operation("Creazione della struttura DC/HS/DS del server: " & cli_url.Host)
                List.listrestore()
                iFinalErrorType = iErrorType
            Case "clone"
                Log.Operation("Creazione della struttura DC/HS/DS del server: " & cli_url.Host)
                ' Clone needs all five values; for datacenter, hostsystem and datastore only the
                ' id after "|" is used.
                Dim cli_parameters(4) As String
                cli_parameters(0) = cb.get_option("vmname")
                cli_parameters(1) = cb.get_option("datacenter")
                cli_parameters(2) = cb.get_option("hostsystem")
                cli_parameters(3) = cb.get_option("datastore")
                cli_parameters(4) = cb.get_option("target")
                If Not checkParameters(cli_parameters) Then
                    Log.Operation(ESX_OP_ERR & "|" & ERR_INSUFFPARAM)
                    Exit Sub
                End If

                cli_vmname = cb.get_option("vmname")
                cli_datacenter_value = cb.get_option("datacenter").Split("|")(1)
                cli_hostsystem_value = cb.get_option("hostsystem").Split("|")(1)
                cli_datastorevalue = cb.get_option("datastore").Split("|")(1)
                cli_target = cb.get_option("target")

                Clone.Clone_VM()
                iFinalErrorType = iErrorType
            ' An unknown operation is treated as a parameter error.
            Case Else
                Log.Operation("Tipo di operazione non valida")
                iFinalErrorType = ERR_INSUFFPARAM
        End Select

        ' After a failed run with eraseRestoreDir set, the VM's folder on the target datastore is
        ' deleted.
        If eraseRestoreDir And iFinalErrorType <> 0 Then
            Restore.FileManager(cli_vmname, cli_datastore, cli_datacenter_value, "deleteFile")
            Log.Operation(ESX_OP_DELETESERVERDIR & "|[" & cli_datastore & "] " & cli_vmname)
        End If


        ' The outer Trim("|") drops the trailing separator when logVMFolders is empty, e.g. "OKK|"
        ' becomes "OKK".
        Select Case iFinalErrorType
            Case 0
                Log.Operation((ESX_OP_OK & "|" & logVMFolders.Trim(";")).Trim("|"))
            Case -1
                Log.Operation((ESX_OP_ABORT & "|" & logVMFolders.Trim(";")).Trim("|"))
            Case Else
                Log.Operation((ESX_OP_ERR & "|" & iFinalErrorType & "|" & logVMFolders.Trim(";")).Trim("|"))
        End Select

        ' A three-second pause comes before the abort-watcher thread is stopped.
        System.Threading.Thread.Sleep(3000)
        Abortion.Abort()
    End Sub
End Class
