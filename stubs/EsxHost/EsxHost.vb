' Plain stand-in for a vSphere host, not a rebuilt ESX. It keeps an inventory (inventory.xml) and
' datastores that are plain folders, in a copy of the sample beside this program, and serves over
' https://+:443/ what stubs/VimApi and PrireVan ask: /sdk calls, /folder files and the /mob pages
' of content.about and the file manager. Every request must carry the inventory's user and
' password. Usage: mono EsxHost.exe [DIR]; the sample is copied to DIR (a new temporary folder by
' default) unless DIR holds an inventory already.
Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web
Imports VimApi

Module EsxHost
    Private root, invFile As String
    Private inv As XDocument
    Private ReadOnly nonces As New Dictionary(Of String, String)

    Sub Main(args As String())
        root = If(args.Length > 0, Path.GetFullPath(args(0)), Path.Combine(Path.GetTempPath(), "esxhost-" & Guid.NewGuid().ToString("N")))
        invFile = Path.Combine(root, "inventory.xml")
        Dim sample = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample")
        If Not File.Exists(invFile) Then
            For Each f In Directory.GetFiles(sample, "*", SearchOption.AllDirectories)
                Dim target = Path.Combine(root, f.Substring(sample.Length + 1))
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                File.Copy(f, target)
            Next
        End If
        ' Mono's HttpListener takes its certificate from here.
        Dim certs = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "httplistener")
        If Not File.Exists(Path.Combine(certs, "443.cer")) Then
            Directory.CreateDirectory(certs)
            Dim mk = Process.Start(New ProcessStartInfo("makecert", "-r -n CN=localhost -sv 443.pvk 443.cer") With {.WorkingDirectory = certs, .UseShellExecute = False, .RedirectStandardOutput = True})
            mk.StandardOutput.ReadToEnd()
            mk.WaitForExit()
        End If
        Dim listener As New HttpListener With {.AuthenticationSchemes = AuthenticationSchemes.Basic}
        listener.Prefixes.Add("https://+:443/")
        listener.Start()
        Console.WriteLine("Serving " & root)
        While True
            Dim c = listener.GetContext()
            Call New Threading.Thread(Sub() Serve(c)).Start()
        End While
    End Sub

    ''' <summary>
    ''' Answers on a thread of its own, so that a file is streamed while other requests go on; the
    ''' inventory is read and written by one request at a time.
    ''' </summary>
    Private Sub Serve(c As HttpListenerContext)
        Try
            Dim data As Stream
            SyncLock nonces
                data = Handle(c)
            End SyncLock
            If data IsNot Nothing Then
                ' Streamed as read, so the reply carries no length.
                Using data
                    data.CopyTo(c.Response.OutputStream)
                End Using
            End If
        Catch ex As Exception
            Try
                c.Response.StatusCode = 500
                Dim message = Text.Encoding.UTF8.GetBytes(ex.Message)
                c.Response.OutputStream.Write(message, 0, message.Length)
            Catch
            End Try
        End Try
        Try
            c.Response.Close()
        Catch
        End Try
    End Sub

    ''' <summary>Answers the request, or gives the file that a /folder GET asks for.</summary>
    Private Function Handle(c As HttpListenerContext) As Stream
        inv = XDocument.Load(invFile)
        Dim id = CType(c.User.Identity, HttpListenerBasicIdentity)
        If id.Name <> inv.Root.@user OrElse id.Password <> inv.Root.@password Then
            c.Response.StatusCode = 401
            Return Nothing
        End If
        Dim p = c.Request.Url.AbsolutePath, q = c.Request.QueryString
        If p = "/sdk" Then
            Dim answer = Sdk(New BinaryFormatter().Deserialize(c.Request.InputStream))
            inv.Save(invFile)
            Call New BinaryFormatter().Serialize(c.Response.OutputStream, New Object() {answer})
        ElseIf p.StartsWith("/folder/") Then
            Dim f = Path.Combine(root, q("dsName"), Uri.UnescapeDataString(p.Substring(8)))
            If c.Request.HttpMethod = "PUT" Then
                Using s = File.Create(f)
                    c.Request.InputStream.CopyTo(s)
                End Using
            ElseIf c.Request.HttpMethod = "HEAD" Then
                If Not File.Exists(f) AndAlso Not Directory.Exists(f) Then c.Response.StatusCode = 404
            ElseIf Not File.Exists(f) Then
                c.Response.StatusCode = 404
            Else
                Return File.OpenRead(f)
            End If
        ElseIf q("moid") = "ServiceInstance" Then
            Page(c, "<version>" & inv.Root.@version & "</version><apiType>" & inv.Root.@apiType & "</apiType>")
        ElseIf c.Request.HttpMethod = "GET" Then
            Dim session = Guid.NewGuid().ToString("N")
            nonces(session) = Guid.NewGuid().ToString()
            c.Response.AppendCookie(New Cookie("vmware_soap_session", session))
            Page(c, "<form method=""post""><input name=""vmware-session-nonce"" type=""hidden"" value=""" & nonces(session) & """></form>")
        Else
            FileManager(c, q("method"))
        End If
        Return Nothing
    End Function

    Private Sub Page(c As HttpListenerContext, body As String)
        Dim data = Text.Encoding.UTF8.GetBytes("<html><body>" & body & "</body></html>")
        c.Response.OutputStream.Write(data, 0, data.Length)
    End Sub

    ''' <summary>makeDirectory or deleteFile of "[datastore] path" in the datacenter of the form.</summary>
    Private Sub FileManager(c As HttpListenerContext, method As String)
        Dim form = HttpUtility.ParseQueryString(New StreamReader(c.Request.InputStream).ReadToEnd())
        Dim session = c.Request.Cookies("vmware_soap_session")
        If session Is Nothing OrElse Not nonces.ContainsKey(session.Value) OrElse nonces(session.Value) <> form("vmware-session-nonce") Then
            Throw New Exception("The session nonce is missing or wrong.")
        End If
        Dim dc = XElement.Parse(form("datacenter").Trim()).Value
        If El(dc) Is Nothing Then Throw New Exception("No datacenter " & dc)
        Dim f = DsPath(form("name"))
        If method = "makeDirectory" Then
            Directory.CreateDirectory(f)
        ElseIf Directory.Exists(f) Then
            Directory.Delete(f, True)
        Else
            File.Delete(f)
        End If
    End Sub

    ''' <summary>"[datastore] dir/file" as a path of this host's folders.</summary>
    Private Function DsPath(path As String) As String
        Return IO.Path.Combine(root, path.Substring(1, path.IndexOf("]") - 1), path.Substring(path.IndexOf("]") + 1).Trim())
    End Function

    Private Function El(id As String) As XElement
        Return inv.Root.Descendants().FirstOrDefault(Function(e) e.@id = id)
    End Function

    Private Function Mor(e As XElement) As ManagedObjectReference
        Return New ManagedObjectReference With {.type = e.Name.LocalName, .Value = e.@id}
    End Function

    ''' <summary>The "key = ""value""" lines of the VM's .vmx.</summary>
    Private Function Vmx(vm As XElement) As Dictionary(Of String, String)
        Dim lines As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each line In File.ReadAllLines(DsPath(vm.@vmx)).Where(Function(l) l.Contains("="))
            lines(line.Substring(0, line.IndexOf("=")).Trim()) = line.Substring(line.IndexOf("=") + 1).Trim().Trim(""""c)
        Next
        Return lines
    End Function

    ''' <summary>The VM's current disk descriptors, as "[datastore] dir/file" paths.</summary>
    Private Function Disks(vm As XElement) As IEnumerable(Of String)
        Dim dir = vm.@vmx.Substring(0, vm.@vmx.LastIndexOf("/") + 1)
        Return Vmx(vm).Where(Function(kv) kv.Key.EndsWith(".fileName", StringComparison.OrdinalIgnoreCase) AndAlso kv.Value.EndsWith(".vmdk") AndAlso Not kv.Value.StartsWith("/")).Select(Function(kv) dir & kv.Value)
    End Function

    Private Function Tree(parent As XElement) As VirtualMachineSnapshotTree()
        Dim list = parent.Elements("VirtualMachineSnapshot").Select(Function(s) New VirtualMachineSnapshotTree With {.name = s.@name, .snapshot = Mor(s), .childSnapshotList = Tree(s)}).ToArray()
        Return If(list.Length = 0, Nothing, list)
    End Function

    Private Function Prop(e As XElement, path As String) As Object
        Select Case path
            Case "name", "config.name", "info.name"
                Return e.@name
            Case "runtime.powerState"
                Return e.@powerState
            Case "summary.runtime.connectionState"
                Return e.@connectionState
            Case "config.version"
                Return "vmx-" & Vmx(e)("virtualHW.version").PadLeft(2, "0"c)
            Case "vm"
                Return inv.Root.Elements("VirtualMachine").Where(Function(v) v.@host = e.@id).Select(AddressOf Mor).ToArray()
            Case "datastore"
                Return e.@datastore.Split(" "c).Select(Function(ds) Mor(El(ds))).ToArray()
            Case "config"
                Return New VirtualMachineConfigInfo With {.files = New VirtualMachineFileInfo With {.vmPathName = e.@vmx}}
            Case "layout"
                Return New VirtualMachineFileLayout With {
                    .configFile = Directory.GetFiles(IO.Path.GetDirectoryName(DsPath(e.@vmx))).Where(Function(f) f.EndsWith(".nvram") OrElse f.EndsWith(".vmsd")).Select(AddressOf IO.Path.GetFileName).ToArray(),
                    .snapshot = e.Descendants("VirtualMachineSnapshot").Select(Function(s) New VirtualMachineFileLayoutSnapshotLayout With {.key = Mor(s), .snapshotFile = s.Elements("file").Select(Function(f) f.Value).ToArray()}).ToArray()}
            Case "snapshot"
                Dim roots = Tree(e)
                Return If(roots Is Nothing, Nothing, New VirtualMachineSnapshotInfo With {.rootSnapshotList = roots})
            Case "info.state"
                Return e.@state
            Case "info.progress"
                ' Progress is fixed at 100 because Task finishes the work before it answers; on
                ' vSphere a task runs in the background, so its state and progress change while
                ' callers poll.
                Return 100
            Case "info.result"
                Return Mor(El(e.@result))
            Case "info.error"
                Return New LocalizedMethodFault With {.localizedMessage = e.@error}
            Case Else
                Return Mor(El(e.Attribute(path).Value))
        End Select
    End Function

    ''' <summary>Runs a task at once and keeps its state, result and error in the inventory.</summary>
    Private Function Task(work As Func(Of XElement)) As ManagedObjectReference
        Dim t = <Task id=<%= "task-" & (inv.Root.Elements("Task").Count() + 1) %>/>
        Try
            ' The work runs inside the request, so the reference comes back with the task already
            ' in success or error, unlike vSphere, which returns it while it is still queued or
            ' running.
            t.@result = work().@id
            t.@state = "success"
        Catch ex As Exception
            t.@state = "error"
            t.@error = ex.Message
        End Try
        inv.Root.Add(t)
        Return Mor(t)
    End Function

    Private Function AddVm(name As String, vmx As String, folder As ManagedObjectReference, pool As ManagedObjectReference, host As ManagedObjectReference) As XElement
        Dim vm = <VirtualMachine id=<%= "vm-" & DateTime.Now.Ticks %> name=<%= name %> parent=<%= folder.Value %> host=<%= host.Value %>
                     resourcePool=<%= pool.Value %> powerState="poweredOff" vmx=<%= vmx %>/>
        inv.Root.Add(vm)
        Return vm
    End Function

    Private Function Sdk(a As Object()) As Object
        Select Case a(0)
            Case "login"
                Return New AboutInfo With {.fullName = inv.Root.@fullName}
            Case "logout"
                Return Nothing
            Case "find"
                Return New ArrayList(inv.Root.Elements(CStr(a(1))).Select(Function(e) New Object() {Mor(e), e.@name}).ToArray())
            Case "get"
                Return Prop(El(a(1).Value), a(2))
            Case "CreateSnapshot_Task"
                Return Task(Function()
                                Dim vm = El(a(1).Value)
                                ' No delta disk is created: the VM keeps its current disks, which
                                ' are only recorded as the snapshot's files, whereas vSphere gives
                                ' each disk a new delta .vmdk. Description, memory and quiesce
                                ' (a(3) to a(5)) are ignored.
                                Dim snap = <VirtualMachineSnapshot id=<%= "snapshot-" & DateTime.Now.Ticks %> name=<%= a(2) %>>
                                               <%= From d In Disks(vm) Select <file><%= d %></file> %>
                                           </VirtualMachineSnapshot>
                                Dim current = If(vm.Descendants("VirtualMachineSnapshot").LastOrDefault(), vm)
                                current.Add(snap)
                                Return snap
                            End Function)
            Case "RemoveSnapshot_Task"
                Return Task(Function()
                                Dim snap = El(a(1).Value)
                                ' removeChildren (a(2)) is ignored. Children always move up in
                                ' place of the removed snapshot, which vSphere does only when it
                                ' is false, and no delta disk is merged into its parent.
                                snap.AddBeforeSelf(snap.Elements("VirtualMachineSnapshot"))
                                snap.Remove()
                                Return snap
                            End Function)
            Case "CloneVM_Task"
                Return Task(Function()
                                Dim vm = El(a(1).Value), name As String = a(3), spec As VirtualMachineCloneSpec = a(4)
                                If inv.Root.Elements("VirtualMachine").Any(Function(v) v.@name = name) Then Throw New Exception("The name '" & name & "' already exists.")
                                Dim ds = El(spec.location.datastore.Value).@name, target = Path.Combine(root, ds, name)
                                Directory.CreateDirectory(target)
                                ' Files are copied under their old names, and the spec's powerOn
                                ' and template flags are ignored; vSphere names the clone's files
                                ' after the clone.
                                For Each f In Directory.GetFiles(Path.GetDirectoryName(DsPath(vm.@vmx)))
                                    File.Copy(f, Path.Combine(target, Path.GetFileName(f)))
                                Next
                                Return AddVm(name, "[" & ds & "] " & name & "/" & Path.GetFileName(DsPath(vm.@vmx)), a(2), spec.location.pool, spec.location.host)
                            End Function)
            Case "RegisterVM_Task"
                Return Task(Function()
                                If Not File.Exists(DsPath(a(2))) Then Throw New Exception("File " & a(2) & " was not found")
                                ' asTemplate (a(4)) is ignored.
                                Return AddVm(a(3), a(2), a(1), a(5), a(6))
                            End Function)
        End Select
        Throw New Exception("Unknown call " & a(0))
    End Function
End Module
