Imports System.IO
Imports System.Xml.Linq
Imports Xunit

<Collection("host")>
Public Class BadCallTests

    <Fact>
    Public Sub WrongCheckLogsErr2AndNothingElse()
        ' With a wrong check the run must stop before connecting; the second assertion proves that
        ' the log holds just this one line.
        Dim p = Host.Start("--url", "localhost", "--username", "root", "--password", "vmware", "--check", "0123", "--operation", "listbackup")
        p.WaitForExit()
        Assert.Equal("ERR|2", Host.Final(Host.Log()))
        Assert.Single(Host.Log().Trim().Split(ControlChars.Lf))
    End Sub

    <Fact>
    Public Sub UnknownOperationIsRefused()
        Dim log = Host.Run("nothing")
        Assert.Contains("|Tipo di operazione non valida" & Environment.NewLine, log)
        Assert.Equal("ERR|1", Host.Final(log))
    End Sub

    <Fact>
    Public Sub MissingParameterStopsTheRun()
        Assert.Equal("ERR|1", Host.Final(Host.Run("backup", "--vmname", "web01")))
    End Sub

    <Fact>
    Public Sub OddArgumentCountIsLoggedAndTheRunGoesOn()
        ' Run passes ten arguments, so the lone --keep makes eleven. The first line, past its
        ' 15-character prefix, is ERR|1, yet the listing still ends in OKK.
        Dim log = Host.Run("listrestore", "--keep")
        Assert.StartsWith("ERR|1", log.Substring(15))
        Assert.Equal("OKK", Host.Final(log))
    End Sub

    <Fact>
    Public Sub WrongPasswordIsAConnectionError()
        ' The check follows the pattern of Host.Token, which is built from "ro", "localhost" and
        ' "re" for user root and password vmware. Here "ng" ends "wrong", so the check passes and
        ' the refused login logs OER|5.
        Dim p = Host.Start("--url", "localhost", "--username", "root", "--password", "wrong", "--check", PrireVan.Common.EncryptMD5standard("rolocalhostng"), "--operation", "listbackup")
        p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Assert.Contains("|OER|5" & Environment.NewLine, Host.Log())
        Assert.Equal("ERR|5", Host.Final(Host.Log()))
    End Sub
End Class

<Collection("host")>
Public Class ListTests

    <Fact>
    Public Sub ListbackupWritesTheHostWithItsVmsAndPowerCodes()
        ' StartsWith, because later tests add VMs such as db01-restored and web01-clone to the
        ' same host line.
        Assert.StartsWith("web01{_T}2{_T}db01{_T}0{_T}mail01{_T}1", Host.Listed("listbackup"))
    End Sub

    <Fact>
    Public Sub ListrestoreWritesTheHostWithItsDatastores()
        Assert.Equal("datastore1{_T}ds-1{_T}datastore2{_T}ds-2", Host.Listed("listrestore"))
    End Sub
End Class

<Collection("host")>
Public Class BackupTests

    Private Shared Function Folder(log As String, vm As String) As String
        ' For the final line "OKK|web01>C:\b\x;db01>..." and vm "web01", the split gives
        ' "web01>C:\b\x", and the result is "C:/b/x".
        Return Host.Final(log).Split("|"c, ";"c).First(Function(f) f.StartsWith(vm & ">")).Substring(vm.Length + 1).Replace("\", "/")
    End Function

    Private Shared Function Listed(folder As String) As IEnumerable(Of String)
        ' The folder must hold exactly one .xml. Its FileName values sort ordinally, so
        ' "db01-000001-delta.vmdk" precedes "db01-000001.vmdk", because "-" sorts below ".".
        Return XDocument.Load(Directory.GetFiles(folder, "*.xml").Single()).Descendants("FileName").Select(Function(f) f.Value).OrderBy(Function(f) f, StringComparer.Ordinal)
    End Function

    <Fact>
    Public Sub BackupOfTwoVmsKeepsEveryFileWithBareNames()
        Dim log = Host.Backup("web01;db01")
        Assert.Matches("^OKK\|web01>.*;db01>.*$", Host.Final(log))
        Dim db01 = Folder(log, "db01")
        Assert.Equal({"db01-000001-delta.vmdk", "db01-000001.vmdk", "db01-Snapshot1.vmsn", "db01-flat.vmdk", "db01.nvram", "db01.vmdk", "db01.vmsd", "db01.vmx"}, Listed(db01))
        ' Every file but the .xml itself is listed, so the folder holds one file more than the
        ' list.
        Assert.Equal(Directory.GetFiles(db01).Length - 1, Listed(db01).Count())
        Assert.Contains("ide1:0.fileName = ""tools.iso""", File.ReadAllText(Path.Combine(db01, "db01.vmx")))
        Assert.Contains("parentFileNameHint=""db01.vmdk""", File.ReadAllText(Path.Combine(db01, "db01-000001.vmdk")))
        Assert.Equal({"web01-flat.vmdk", "web01.nvram", "web01.vmdk", "web01.vmsd", "web01.vmx"}, Listed(Folder(log, "web01")))
    End Sub

    <Fact>
    Public Sub KeepOneLeavesOneBackupFolder()
        Host.Backup("mail01", "--keep", "1")
        Assert.StartsWith("OKK|mail01>", Host.Final(Host.Backup("mail01", "--keep", "1")))
        Assert.Single(Directory.GetDirectories(Path.Combine(Host.Work, "backups", "mail01")))
    End Sub

    <Fact>
    Public Sub DiskOverTwentyMegabytesServedWithoutALengthIsBackedUp()
        Dim flat As New FileStream(Path.Combine(Host.Work, "datastore2", "mail01", "mail01-flat.vmdk"), FileMode.Open)
        Dim size = flat.Length
        ' 22 MiB passes the twenty megabytes in the test's name, and the host streams the file
        ' without a length.
        flat.SetLength(22 * 1024 * 1024)
        flat.Close()
        Dim log = Host.Backup("mail01")
        flat = New FileStream(flat.Name, FileMode.Open)
        ' The size is restored before asserting, so a failure cannot leave the sample disk grown
        ' for later tests.
        flat.SetLength(size)
        flat.Close()
        Assert.StartsWith("OKK|mail01>", Host.Final(log))
    End Sub

    <Fact>
    Public Sub UnknownVmIsNotFound()
        Dim log = Host.Backup("nosuchvm")
        Assert.Contains("|OER|3|nosuchvm", log)
        Assert.Equal("ERR|3", Host.Final(log))
    End Sub

    <Fact>
    Public Sub MissingDiskDeletesTheFolderAndTheNextBackupClearsTheLeftoverSnapshot()
        Dim flat = Path.Combine(Host.Work, "datastore1", "web01", "web01-flat.vmdk")
        File.Move(flat, flat & ".away")
        Dim log = Host.Backup("web01")
        ' The disk is put back before asserting, so later tests find web01 whole.
        File.Move(flat & ".away", flat)
        Assert.Contains("|OER|7|", log)
        Assert.Equal("ERR|7", Host.Final(log))
        ' Once trimmed, the DBD line is a 15-character prefix, then "DBD|", then the deleted
        ' backup folder, so index 19 is where the path starts.
        Dim dbd = log.Split(ControlChars.Lf).Single(Function(l) l.Contains("|DBD|")).Trim().Substring(19).Replace("\", "/")
        Assert.False(Directory.Exists(dbd))
        ' Reloads inventory.xml at each call, since the host saves it after every /sdk request and
        ' the snapshot sits inside the VM element.
        Dim web01 = Function() XDocument.Load(Path.Combine(Host.Work, "inventory.xml")).Descendants("VirtualMachine").Single(Function(v) v.@name = "web01").ToString()
        Assert.Contains("UraniumBackup", web01())
        Assert.StartsWith("OKK|web01>", Host.Final(Host.Backup("web01")))
        Assert.DoesNotContain("UraniumBackup", web01())
    End Sub
End Class

<Collection("host")>
Public Class RestoreTests
    ''' <summary>
    ''' One db01 backup, made on first use, serves all restore tests; its path is what follows
    ''' "&gt;" in a final line that holds only db01.
    ''' </summary>
    Private Shared ReadOnly made As New Lazy(Of String)(Function() Host.Final(Host.Backup("db01")).Split(">"c)(1).Replace("\", "/"))

    Private Shared Function Restore(vmname As String, folder As String) As String
        Return Host.Run("restore", "--vmname", vmname, "--localpath", folder, "--datastore", "datastore2|ds-2", "--datacenter", "ha-datacenter|ha-datacenter", "--hostsystem", "esx01.local|ha-host")
    End Function

    <Fact>
    Public Sub BackupRestoredUnderANewNameIsRegistered()
        Assert.Equal("OKK", Host.Final(Restore("db01-restored", made.Value)))
        For Each f In XDocument.Load(Directory.GetFiles(made.Value, "*.xml").Single()).Descendants("FileName")
            Assert.Equal(File.ReadAllText(Path.Combine(made.Value, f.Value)), File.ReadAllText(Path.Combine(Host.Work, "datastore2", "db01-restored", f.Value)))
        Next
        ' The host registers the VM powered off, which listbackup shows as 0.
        Assert.Contains("db01-restored{_T}0", Host.Listed("listbackup"))
    End Sub

    <Fact>
    Public Sub ReadOnlyBackupFilesAreRestored()
        ' As root, only an immutable file refuses to be opened for writing.
        Dim chattr = Sub(flag As String) Process.Start("chattr", flag & " " & String.Join(" ", Directory.GetFiles(made.Value).Select(Function(f) """" & f & """"))).WaitForExit()
        ' Marks every file of the shared backup immutable; Finally clears the flag, since
        ' Host.Dispose cannot delete immutable files under the working folder.
        chattr("+i")
        Try
            Assert.Equal("OKK", Host.Final(Restore("db01-readonly", made.Value)))
        Finally
            chattr("-i")
        End Try
    End Sub

    <Fact>
    Public Sub ExistingFolderOnTheDatastoreIsRefused()
        ' The sample already has a mail01 folder on datastore2, the same one the disk-size test
        ' uses.
        Assert.Contains("|OER|9|mail01", Restore("mail01", made.Value))
    End Sub

    <Fact>
    Public Sub NamesWithReservedCharactersAreRefused()
        Assert.Contains("|OER|16|", Restore("db#01", made.Value))
    End Sub

    <Fact>
    Public Sub FolderWithoutOneBackupXmlIsRefused()
        Dim empty = Directory.CreateDirectory(Path.Combine(Host.Work, "empty")).FullName
        Assert.Contains("|OER|8", Restore("db01-none", empty))
        Assert.Contains("|OER|4|", Restore("db01-none", empty & "-missing"))
    End Sub

    <Fact>
    Public Sub HardwareNewerThanTheHostIsRefused()
        Dim inventory = Path.Combine(Host.Work, "inventory.xml")
        Dim sample = File.ReadAllText(inventory)
        ' The host reports 4.1.0 for this restore only; the original inventory is written back
        ' before asserting.
        File.WriteAllText(inventory, sample.Replace("version=""5.1.0""", "version=""4.1.0"""))
        Dim log = Restore("db01-old", made.Value)
        File.WriteAllText(inventory, sample)
        Assert.Contains("|OER|14|5", log)
    End Sub

    <Fact>
    Public Sub MissingFileDeletesTheFolderMadeOnTheDatastore()
        Dim incomplete = Path.Combine(Host.Work, "partial")
        Directory.CreateDirectory(incomplete)
        ' Copies everything but the .nvram, so the restore fails after it has created the
        ' datastore folder.
        For Each f In Directory.GetFiles(made.Value).Where(Function(n) Not n.EndsWith(".nvram"))
            File.Copy(f, Path.Combine(incomplete, Path.GetFileName(f)))
        Next
        Dim log = Restore("db01-partial", incomplete)
        Assert.Contains("|OER|12|", log)
        Assert.Contains("|EDS|[datastore2] db01-partial", log)
        Assert.False(Directory.Exists(Path.Combine(Host.Work, "datastore2", "db01-partial")))
    End Sub
End Class

<Collection("host")>
Public Class CloneTests

    Private Shared Function Clone(target As String) As String
        Return Host.Run("clone", "--vmname", "web01", "--datacenter", "ha-datacenter|ha-datacenter", "--hostsystem", "esx01.local|ha-host", "--datastore", "datastore2|ds-2", "--target", target)
    End Function

    <Fact>
    Public Sub CloneCopiesTheFilesAndAddsTheVm()
        Assert.Equal("OKK", Host.Final(Clone("web01-clone")))
        Dim names = Function(dir As String) Directory.GetFiles(Path.Combine(Host.Work, dir)).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n)
        ' The host copies the source files without renaming them, so both folders list the same
        ' names.
        Assert.Equal(names("datastore1/web01"), names("datastore2/web01-clone"))
        Assert.Contains("web01-clone{_T}0", Host.Listed("listbackup"))
    End Sub

    <Fact>
    Public Sub CloneOntoAnExistingNameFails()
        ' db01 is already a VM name, so the host's clone task ends in error.
        Dim log = Clone("db01")
        Assert.Contains("|OER|18|", log)
        Assert.Equal("ERR|18", Host.Final(log))
    End Sub

    <Fact>
    Public Sub AbortFileStopsABackupAndDeletesItsFolder()
        ' Deleted so the wait loop cannot see a CVD line from an earlier run.
        File.Delete(Host.Bin & "log_operation.txt")
        Dim p = Host.Start("--url", "localhost", "--username", "root", "--password", "vmware", "--check", Host.Token, "--operation", "backup", "--vmname", "db01", "--localpath", Path.Combine(Host.Work, "aborted"))
        While Not p.HasExited AndAlso Not (File.Exists(Host.Bin & "log_operation.txt") AndAlso Host.Log().Contains("|CVD"))
            Threading.Thread.Sleep(100)
        End While
        ' An abort file beside PrireVan.exe stops the running backup, which then logs ABO and
        ' removes its folder.
        File.Create(Host.Bin & "abort").Close()
        p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Dim log = Host.Log()
        Assert.Contains("|ABO|Interruzione dall'utente", log)
        Assert.Contains("|DBD|", log)
        Assert.Equal("ABO", Host.Final(log))
        Assert.Empty(Directory.GetDirectories(Path.Combine(Host.Work, "aborted", "db01")))
    End Sub
End Class
