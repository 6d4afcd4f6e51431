Imports System.IO
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the stand-in host on a fresh copy of the sample for the whole run, and runs the built
''' PrireVan.exe beside the tests as its users do: under mono with MONO_IOMAP=all.
''' </summary>
Public Class Host
    Implements IDisposable

    Public Shared ReadOnly Bin As String = Path.GetDirectoryName(GetType(Host).Assembly.Location) & "/"
    Public Shared ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "esxtool-tests-" & Guid.NewGuid().ToString("N"))
    Public Shared ReadOnly Token As String = PrireVan.Common.EncryptMD5standard("ro" & "localhost" & "re")
    Private ReadOnly server As Process

    Public Sub New()
        server = Process.Start(New ProcessStartInfo("mono", """" & Bin & "EsxHost.exe"" """ & Work & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        server.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
        Directory.Delete(Work, True)
    End Sub

    Public Shared Function Start(ParamArray args As String()) As Process
        Dim info As New ProcessStartInfo("mono", """" & Bin & "PrireVan.exe"" " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    ''' <summary>Runs an operation with the sample's credentials; returns log_operation.txt.</summary>
    Public Shared Function Run(operation As String, ParamArray args As String()) As String
        Dim p = Start({"--url", "localhost", "--username", "root", "--password", "vmware", "--check", Token, "--operation", operation}.Concat(args).ToArray())
        p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return Log()
    End Function

    Public Shared Function Log() As String
        Return File.ReadAllText(Bin & "log_operation.txt")
    End Function

    ''' <summary>The last line of the log, without its timestamp.</summary>
    Public Shared Function Final(log As String) As String
        Return log.Trim().Split(ControlChars.Lf).Last().Substring(15)
    End Function

    ''' <summary>The value that listbackup or listrestore wrote for the sample host.</summary>
    Public Shared Function Listed(operation As String) As String
        Assert.Equal("OKK", Final(Run(operation)))
        PrireVan.File_IO.str_INI_fullpath = Bin & "list.txt"
        Return PrireVan.File_IO.ReadIniData("ha-datacenter{_T}ha-datacenter", "esx01.local|ha-host|2")
    End Function

    Public Shared Function Backup(vmname As String, ParamArray more As String()) As String
        Return Run("backup", {"--vmname", vmname, "--localpath", Path.Combine(Work, "backups")}.Concat(more).ToArray())
    End Function
End Class

<CollectionDefinition("host")>
Public Class HostCollection
    Implements ICollectionFixture(Of Host)
End Class
