' Stand-in for the VMware SDK client bindings (namespace VimApi) and the SDK sample helper
' (namespace AppUtil), with only the members that PrireVan calls. Every call goes over HTTPS to the
' stand-in host of stubs/EsxHost at the program's URL, with the user's credentials; the call and
' its answer travel as BinaryFormatter graphs of these types.
Imports System.Net
Imports System.Runtime.Serialization.Formatters.Binary

Namespace VimApi

    <Serializable> Public Class ManagedObjectReference
        Public type As String
        Public Value As String
    End Class

    <Serializable> Public Class AboutInfo
        Public fullName As String
    End Class

    <Serializable> Public Class ServiceInstanceContent
        Public about As AboutInfo
    End Class

    <Serializable> Public Class VirtualMachineFileInfo
        Public vmPathName As String
    End Class

    <Serializable> Public Class VirtualMachineConfigInfo
        Public files As VirtualMachineFileInfo
    End Class

    <Serializable> Public Class VirtualMachineFileLayoutSnapshotLayout
        Public key As ManagedObjectReference
        Public snapshotFile As String()
    End Class

    <Serializable> Public Class VirtualMachineFileLayout
        Public configFile As String()
        Public snapshot As VirtualMachineFileLayoutSnapshotLayout()
    End Class

    <Serializable> Public Class VirtualMachineSnapshotTree
        Public name As String
        Public snapshot As ManagedObjectReference
        Public childSnapshotList As VirtualMachineSnapshotTree()
    End Class

    <Serializable> Public Class VirtualMachineSnapshotInfo
        Public rootSnapshotList As VirtualMachineSnapshotTree()
    End Class

    <Serializable> Public Class LocalizedMethodFault
        Public localizedMessage As String
        ''' <summary>
        ''' The SDK's generated LocalizedMethodFault keeps Object.ToString, which gives the type
        ''' name; this stub returns the message, so WaitForTask throws with the host's error text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return localizedMessage
        End Function
    End Class

    <Serializable> Public Class VirtualMachineRelocateSpec
        Public datastore, host, pool As ManagedObjectReference
    End Class

    <Serializable> Public Class VirtualMachineCloneSpec
        Public location As VirtualMachineRelocateSpec
        Public powerOn, template As Boolean
    End Class

    ''' <summary>The four tasks; each answers the task's reference at once.</summary>
    Public Class VimService
        Friend Owner As AppUtil.AppUtil

        Public Function CreateSnapshot_Task(vm As ManagedObjectReference, name As String, description As String, memory As Boolean, quiesce As Boolean) As ManagedObjectReference
            Return Owner.Ask("CreateSnapshot_Task", vm, name, description, memory, quiesce)
        End Function

        Public Function RemoveSnapshot_Task(snapshot As ManagedObjectReference, removeChildren As Boolean) As ManagedObjectReference
            Return Owner.Ask("RemoveSnapshot_Task", snapshot, removeChildren)
        End Function

        Public Function CloneVM_Task(vm As ManagedObjectReference, folder As ManagedObjectReference, name As String, spec As VirtualMachineCloneSpec) As ManagedObjectReference
            Return Owner.Ask("CloneVM_Task", vm, folder, name, spec)
        End Function

        Public Function RegisterVM_Task(folder As ManagedObjectReference, path As String, name As String, asTemplate As Boolean, pool As ManagedObjectReference, host As ManagedObjectReference) As ManagedObjectReference
            Return Owner.Ask("RegisterVM_Task", folder, path, name, asTemplate, pool, host)
        End Function
    End Class

End Namespace

Namespace AppUtil

    Public Class OptionSpec
        Friend Name As String
        Friend DefaultValue As Object

        Public Sub New(name As String, type As String, required As Integer, help As String, defaultValue As Object)
            Me.Name = name
            Me.DefaultValue = defaultValue
        End Sub
    End Class

    Public Class SvcConnection
        Public _sic As VimApi.ServiceInstanceContent
        Public _service As New VimApi.VimService

        Public ReadOnly Property Service As VimApi.VimService
            Get
                Return _service
            End Get
        End Property
    End Class

    Public Class ServiceUtil
        Friend Owner As AppUtil

        Public Function GetDynamicProperty(mor As VimApi.ManagedObjectReference, path As String) As Object
            Return Owner.Ask("get", mor, path)
        End Function

        Public Function GetMoRefProp(mor As VimApi.ManagedObjectReference, path As String) As VimApi.ManagedObjectReference
            Return GetDynamicProperty(mor, path)
        End Function

        ''' <summary>Every object of the type, each as {reference, name}. The root is the inventory's.</summary>
        Public Function GetDecendentMoRefs(root As VimApi.ManagedObjectReference, type As String) As ArrayList
            Return Owner.Ask("find", type)
        End Function

        ''' <summary>The first object of the type with that name, or Nothing.</summary>
        Public Function GetDecendentMoRef(root As VimApi.ManagedObjectReference, type As String, name As String) As VimApi.ManagedObjectReference
            For Each item As Object() In GetDecendentMoRefs(root, type)
                If item(1) = name Then Return item(0)
            Next
            Return Nothing
        End Function

        ''' <summary>Polls the task until it ends; a task that ends in error throws its message.</summary>
        Public Function WaitForTask(task As VimApi.ManagedObjectReference) As String
            Dim state As String = GetDynamicProperty(task, "info.state")
            While state <> "success"
                If state = "error" Then Throw New Exception(GetDynamicProperty(task, "info.error").ToString())
                Threading.Thread.Sleep(500)
                state = GetDynamicProperty(task, "info.state")
            End While
            Return state
        End Function
    End Class

    Public Class AppUtil
        Private ReadOnly options As New Dictionary(Of String, String)
        Private ReadOnly connection As New SvcConnection
        Private ReadOnly util As New ServiceUtil

        ''' <summary>
        ''' Keeps the "--name value" pairs of the command line, with the declared defaults for the
        ''' options that are absent, and accepts the host's self-signed certificate for the process.
        ''' </summary>
        Public Shared Function initialize(name As String, specs As OptionSpec(), args As String()) As AppUtil
            ServicePointManager.ServerCertificateValidationCallback = Function(s, c, ch, e) True
            Dim cb As New AppUtil
            cb.util.Owner = cb
            cb.connection._service.Owner = cb
            For Each spec In specs
                If spec.DefaultValue IsNot Nothing Then cb.options(spec.Name) = spec.DefaultValue.ToString()
            Next
            For i = 0 To args.Length - 2 Step 2
                If args(i).StartsWith("--") Then cb.options(args(i).Substring(2)) = args(i + 1)
            Next
            Return cb
        End Function

        Public Function get_option(name As String) As String
            Dim value As String = Nothing
            options.TryGetValue(name, value)
            Return value
        End Function

        ''' <summary>Logs in; a refused login or an unreachable host throws.</summary>
        Public Sub connect()
            connection._sic = New VimApi.ServiceInstanceContent With {.about = Ask("login")}
        End Sub

        Public Sub disConnect()
            Ask("logout")
        End Sub

        Public Function getServiceUtil() As ServiceUtil
            Return util
        End Function

        Public Function getConnection() As SvcConnection
            Return connection
        End Function

        Friend Function Ask(ParamArray call_() As Object) As Object
            Dim request = CType(WebRequest.Create(get_option("url")), HttpWebRequest)
            request.Method = "POST"
            request.Headers("Authorization") = "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(get_option("username") & ":" & get_option("password")))
            Using body = request.GetRequestStream()
                Call New BinaryFormatter().Serialize(body, call_)
            End Using
            Using response = request.GetResponse(), answer = response.GetResponseStream()
                Return CType(New BinaryFormatter().Deserialize(answer), Object())(0)
            End Using
        End Function
    End Class

End Namespace
