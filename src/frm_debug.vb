' Provides a debug launcher dialog that either runs inside an NX session or attaches from outside
' to a running ugraf process through .NET Remoting. It then runs a chosen form or method of this
' assembly against the shared sess, ufs and nxui objects. The assembly's architecture decides the
' mode on load: X86 fills the process list and waits for a selection, and any other value takes
' the in-process session directly. Selecting a process releases the old proxies, derives a port
' from the process id, probes it with a TCP connection and a remote call, and keeps it as
' connectedProc only if every check passes. The listener and connection searches pass their port
' through the shared tmpport field, so each search sets it before filtering.
Imports System.Windows.Forms
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.NetworkInformation

Public Class frm_debug
    ''' <summary>
    ''' Wraps a process for the process combo box; an entry with no process is the NONE placeholder,
    ''' and connected and Port hold the result of the last connect attempt.
    ''' </summary>
    Private Class NamedProcess
        Public Sub New(proc As Process)
            Me.Proc = proc
        End Sub

        Public Proc As Process
        Public connected As Boolean
        Public Port As Integer

        ''' <summary>
        ''' Supplies the combo box text, and the other handlers also use it to recognise the
        ''' placeholder by comparing it with NoStr.
        ''' </summary>
        Public Overrides Function ToString() As String
            If Proc Is Nothing Then
                Return NoStr
            End If
            Return Proc.MainWindowTitle
        End Function
        Public Shared NoStr As String = "NONE"
    End Class

    ''' <summary>
    ''' Set by the constructor so that the shared ResetState can reach the open dialog.
    ''' </summary>
    Private Shared frm As frm_debug
    ''' <summary>
    ''' Shared so that launched forms use the same objects; these are either in-process objects or
    ''' remoting proxies, and disconnect sets them to Nothing.
    ''' </summary>
    Friend Shared sess As NXOpen.Session
    Friend Shared ufs As NXOpen.UF.UFSession
    Friend Shared nxui As NXOpen.UI
    Private ug_root_dir As String
    ''' <summary>
    ''' Processor architecture name of this assembly, such as X86 or MSIL, compared as text in Load
    ''' and btn_run.
    ''' </summary>
    Private arch As String
    ''' <summary>
    ''' Window titles already listed in cmb_proc; the title is the key that keeps the same NX
    ''' session from being added twice.
    ''' </summary>
    Private nxtitles As List(Of String)
    Private connectedProc As NamedProcess

    <STAThread()> _
    Shared Sub Main()
        Dim frm As New frm_debug()
        frm.ShowDialog()
    End Sub

    Sub New()

        InitializeComponent()

        frm = Me
        nxtitles = New List(Of String)
        arch = System.Reflection.Assembly.GetAssembly(GetType(frm_debug)).GetName.ProcessorArchitecture.ToString()
        ' The trailing backslash is added so that resolver can append managed\ directly.
        ug_root_dir = System.Environment.GetEnvironmentVariable("UGII_ROOT_DIR")
        If Not ug_root_dir Is Nothing AndAlso Not ug_root_dir.EndsWith("\") Then
            ug_root_dir &= "\"
        End If

        ' Set Resolver to handle Assembly not found
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf resolver

    End Sub
    '-----------------------------------------------------------------------------
    'This is the main dialog handling function 
    '-----------------------------------------------------------------------------
    Private Sub frm_main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' In X86 mode the process list is filled right away; otherwise the in-process session is
        ' taken and the process list is disabled, since there is nothing to attach to.
        If arch = "X86" Then
            'when running as X86 app the remote must be called once to initialize the combobox
            cmb_proc_MouseClick(Nothing, Nothing)
        ElseIf arch = "MSIL" Then
            sess = NXOpen.Session.GetSession
            ufs = NXOpen.UF.UFSession.GetUFSession
            nxui = NXOpen.UI.GetUI
            cmb_proc.Enabled = False
        Else
            'assume that the app was started from NX in which case there is no need to connect first
            sess = NXOpen.Session.GetSession
            ufs = NXOpen.UF.UFSession.GetUFSession
            nxui = NXOpen.UI.GetUI
            cmb_proc.Enabled = False
        End If

        ' Lists every type whose direct base is Form, other than this dialog, as a runnable entry
        ' whose Main btn_run calls.
        For Each t As Type In System.Reflection.Assembly.GetAssembly(GetType(frm_debug)).GetTypes()
            If t.BaseType Is GetType(System.Windows.Forms.Form) AndAlso t IsNot GetType(frm_debug) Then
                cmb_run.Items.Add(New KeyValuePair(Of String, Type)("Form", t))
            End If
        Next

        ' Adds non-public, parameterless Sub methods declared on this class, except
        ' InitializeComponent, as entries that run on this instance; handlers and helpers with
        ' parameters are left out.
        For Each mi As System.Reflection.MemberInfo In GetType(frm_debug).GetMembers(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
            If mi.DeclaringType Is GetType(frm_debug) AndAlso TypeOf mi Is System.Reflection.MethodInfo Then
                Dim method As System.Reflection.MethodInfo = mi
                If method.ReturnType Is GetType(Void) AndAlso method.GetParameters.Length = 0 AndAlso mi.Name <> "InitializeComponent" Then
                    cmb_run.Items.Add(New KeyValuePair(Of String, System.Reflection.MethodInfo)("Method", method))
                End If
            End If
        Next
        cmb_run.SelectedIndex = 0
        ' Two entries means the NONE placeholder plus exactly one NX session, so that session is
        ' selected, which raises SelectedIndexChanged and connects to it.
        If cmb_proc.Items.Count = 2 Then
            cmb_proc.SelectedIndex = 1
        End If

        'restore geometry
        Me.Size = My.Settings.remotesize
        Me.Location = My.Settings.remotepos

    End Sub

    Private Sub frm_main_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Returning to Normal first makes Location and Size report the normal window bounds, not
        ' minimized or maximized ones, before they are saved.
        If Not Me.WindowState = FormWindowState.Normal Then
            Me.WindowState = FormWindowState.Normal
        End If
        My.Settings.remotepos = Me.Location
        My.Settings.remotesize = Me.Size
        My.Settings.Save()
    End Sub

    Private Sub btn_exit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_exit.Click
        Me.Close()
    End Sub

    Private Sub btn_clear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_clear.Click
        lst_log.Items.Clear()
    End Sub

    Private Sub btn_run_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_run.Click
        If sess Is Nothing Then
            log("No Session available")
            Exit Sub
        End If
        log("running in " & sess.ToString() & " Title " & If(connectedProc Is Nothing, "", connectedProc.Proc.MainWindowTitle))
        ' X86 mode has no local session, so a run also needs an attached process.
        If arch = "X86" AndAlso connectedProc Is Nothing Then
            log("No Connection")
            Exit Sub
        End If

        If TypeOf cmb_run.SelectedItem Is KeyValuePair(Of String, Type) Then
            Dim vp As KeyValuePair(Of String, Type) = CType(cmb_run.SelectedItem, KeyValuePair(Of String, Type))
            Dim tp As Type = vp.Value
            Try
                ' GetMethod finds only a public Main; it is invoked statically with no arguments,
                ' and the dialog is then minimized, which ResetState can undo.
                Dim mainmethod As System.Reflection.MethodInfo = tp.GetMethod("Main")
                If mainmethod Is Nothing Then
                    log("No MAIN found in " & tp.Name)
                    Exit Sub
                End If
                mainmethod.Invoke(Nothing, Nothing)
                Me.WindowState = FormWindowState.Minimized
            Catch ex As Exception
                ' Exceptions thrown inside invoked code reach here wrapped by Invoke, so the
                ' logged message is the wrapper's.
                log(ex.Message)
            End Try
        ElseIf TypeOf cmb_run.SelectedItem Is KeyValuePair(Of String, System.Reflection.MethodInfo) Then
            Dim vp As KeyValuePair(Of String, System.Reflection.MethodInfo) = CType(cmb_run.SelectedItem, KeyValuePair(Of String, System.Reflection.MethodInfo))
            Dim md As System.Reflection.MethodInfo = vp.Value
            Try
                ' Listed methods are instance methods of this dialog, so they run on Me with no
                ' arguments.
                md.Invoke(Me, Nothing)
            Catch ex As Exception
                log(ex.Message)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Restores the dialog after btn_run minimized it; it goes through the shared frm, so callers
    ''' need no instance.
    ''' </summary>
    Friend Shared Sub ResetState()
        frm.WindowState = FormWindowState.Normal
    End Sub

    ''' <summary>
    ''' Handles assemblies the runtime could not find: an already loaded assembly with the exact
    ''' full name wins, otherwise the four NXOpen names map to DLLs in the managed folder under
    ''' UGII_ROOT_DIR, and any other name returns Nothing so the load fails.
    ''' </summary>
    Public Function resolver(ByVal sender As Object, ByVal args As ResolveEventArgs) As Reflection.Assembly
        For Each asem As Reflection.Assembly In My.Application.Info.LoadedAssemblies
            If asem.FullName = args.Name Then
                Return asem
            End If
        Next
        log("Resolving " & args.Name)
        Select Case True
            ' The comma keeps longer names with the same prefix out of a case; for example, a name
            ' starting with NXOpen.UF, does not start with NXOpen, and so reaches its own case.
            Case args.Name.StartsWith("NXOpen,") OrElse args.Name = "NXOpen"
                Return System.Reflection.Assembly.LoadFile(ug_root_dir & "managed\NXOpen.dll")
            Case args.Name.StartsWith("NXOpen.Utilities")
                Return System.Reflection.Assembly.LoadFile(ug_root_dir & "managed\NXOpen.Utilities.dll")
            Case args.Name.StartsWith("NXOpen.UF,")
                Return System.Reflection.Assembly.LoadFile(ug_root_dir & "managed\NXOpen.UF.dll")
            Case args.Name.StartsWith("NXOpenUI,")
                Return System.Reflection.Assembly.LoadFile(ug_root_dir & "managed\NXOpenUI.dll")

        End Select
        System.Console.WriteLine("Could not load " & args.Name)
        Return Nothing
    End Function
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub log(ByVal msg As String)
        ' DoEvents lets the list repaint while the UI thread is blocked, as it is during the
        ' one-second retry loops in connect and SelectedIndexChanged.
        lst_log.Items.Add(msg)
        lst_log.TopIndex = lst_log.Items.Count - 1
        Application.DoEvents()
    End Sub

    ' Mono raises Click, and no MouseClick, for a click on a ComboBox.
    Private Sub cmb_proc_MouseClick(sender As Object, e As System.EventArgs) Handles cmb_proc.MouseClick, cmb_proc.Click
        'purge exited processes
        Dim purgelist As New List(Of NamedProcess)
        ' Exited entries are collected first and removed in a second loop, because Items cannot
        ' change while it is being enumerated; the NONE entry is skipped, since it has no process.
        For Each proc As NamedProcess In cmb_proc.Items
            If proc.Proc Is Nothing Then
                Continue For
            End If
            If proc.Proc.HasExited Then
                purgelist.Add(proc)
            End If
        Next
        For Each proc As NamedProcess In purgelist
            If nxtitles.Contains(proc.Proc.MainWindowTitle) Then
                nxtitles.Remove(proc.Proc.MainWindowTitle)
            End If
            cmb_proc.Items.Remove(proc)
        Next

        ' NX processes are found by the name ugraf; windows titled Work in Progress or without a
        ' title are skipped, so only sessions with a real main window title are listed.
        Dim RegisteredNxProcs() As Process = Process.GetProcessesByName("ugraf")

        Dim currentnx As New List(Of String)
        'find new processes
        For Each proc As Process In RegisteredNxProcs
            If proc.MainWindowTitle = "Work in Progress" Then
                Continue For
            End If
            If proc.MainWindowTitle = "" Then
                Continue For
            End If
            currentnx.Add(proc.MainWindowTitle)
            ' An entry is added only for a title not seen yet, so two processes with the same
            ' title appear once.
            If Not nxtitles.Contains(proc.MainWindowTitle) Then
                nxtitles.Add(proc.MainWindowTitle)
                cmb_proc.Items.Add(New NamedProcess(proc))
            End If
        Next
        'purge titles of closed NX processes
        purgelist.Clear()
        ' An entry whose title is no longer among the running processes is dropped together with
        ' its title.
        For Each proc As NamedProcess In cmb_proc.Items
            If proc.Proc Is Nothing Then
                Continue For
            End If
            If Not currentnx.Contains(proc.Proc.MainWindowTitle) Then
                nxtitles.Remove(proc.Proc.MainWindowTitle)
                purgelist.Add(proc)
            End If
        Next
        For Each proc As NamedProcess In purgelist
            cmb_proc.Items.Remove(proc)
        Next
        ' Keeps the NONE placeholder at index 0; inserting it also selects it, which raises
        ' SelectedIndexChanged.
        If cmb_proc.Items.Count = 0 OrElse cmb_proc.Items(0).ToString() <> NamedProcess.NoStr Then
            cmb_proc.Items.Insert(0, New NamedProcess(Nothing))
            cmb_proc.SelectedIndex = 0
        End If

    End Sub

    Private Sub cmb_proc_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmb_proc.SelectedIndexChanged
        Dim selected As NamedProcess = CType(cmb_proc.SelectedItem, NamedProcess)
        ' A held session is released first: disconnect runs on a worker thread, then the
        ' connection table is checked, up to ten times and one second apart, until no connection
        ' on the old port remains.
        If Not connectedProc Is Nothing AndAlso connectedProc.connected Then
            log("Disconnecting " & connectedProc.ToString())
            ' The text and port are taken before the loop, because disconnect sets connectedProc
            ' to Nothing.
            Dim discnfo As String = String.Format("{0} disconnected from Port {1}", connectedProc.ToString(), connectedProc.Port)
            tmpport = connectedProc.Port
            For trys As Integer = 0 To 9
                log("Try to disconnect ...")
                Dim worker As New System.Threading.Thread(New System.Threading.ParameterizedThreadStart(AddressOf disconnect))
                worker.Start(connectedProc)
                worker.Join()
                If GetConnection(tmpport) Is Nothing Then
                    log(discnfo)
                    Exit For
                End If
                System.Threading.Thread.Sleep(1000)
            Next
        End If
        ' Choosing the NONE entry, or losing the selection to a session that ended, only disconnects.
        If selected Is Nothing OrElse selected.ToString() = NamedProcess.NoStr Then
            Exit Sub
        End If
        Try
            ' An exception from connect is only logged; connected stays False, as connect set it
            ' at its start, so the branch below clears the proxies.
            connect(selected)
        Catch ex As Exception
            log(ex.Message)
        End Try
        If selected.connected Then
            connectedProc = selected
            log(selected.ToString() & " is connected to Port " & connectedProc.Port)
        Else
            log(selected.ToString() & " is NOT connected")
            disconnect(selected)
        End If
        cmb_proc.Update()
        cmb_proc.SelectionLength = 0
    End Sub
    ''' <summary>
    ''' Falls back to the next ten ports when nothing listens on the derived one, creates remoting
    ''' proxies, and sets connected only when a TCP connection, a remote call and three session
    ''' checks all succeed; after a failed connection check Port is -1.
    ''' </summary>
    Private Sub connect(ByRef procobj As NamedProcess)
        procobj.connected = False
        ' Example: process id 70000 gives 70000 Mod 65535 = 4465; if nothing listens there, ports
        ' 4466 to 4475 are tried one second apart.
        procobj.Port = procobj.Proc.Id Mod 65535
        'read current listeners
        Dim listener As IPEndPoint = GetListener(procobj.Port)
        If listener Is Nothing Then
            log(procobj.ToString() & " not listening on Port " & procobj.Port)
            For trys As Integer = 0 To 9
                procobj.Port += 1
                log("Trying Port " & procobj.Port & " ...")
                listener = GetListener(procobj.Port)
                If Not listener Is Nothing Then
                    Exit For
                End If
                System.Threading.Thread.Sleep(1000)
            Next
            If listener Is Nothing Then
                Exit Sub
            End If
        End If
        ' Activator.GetObject only builds proxies for URLs on this port; no request is sent until
        ' a member is used.
        sess = CType(Activator.GetObject(GetType(NXOpen.Session), "http://localhost:" & procobj.Port & "/Session"), NXOpen.Session)
        ufs = CType(Activator.GetObject(GetType(NXOpen.UF.UFSession), "http://localhost:" & procobj.Port & "/UFSession"), NXOpen.UF.UFSession)
        nxui = CType(Activator.GetObject(GetType(NXOpen.UI), "http://localhost:" & procobj.Port & "/UI"), NXOpen.UI)


        ' The connection check runs while this client is open, so it sees both ends of the local
        ' connection in the system table.
        Dim clnt As New TcpClient()
        clnt.Connect(Dns.GetHostName(), procobj.Port)

        Dim conninf As TcpConnectionInformation = GetConnection(procobj.Port)
        clnt.Close()
        If conninf Is Nothing Then
            log("Connection to " & procobj.Port & " failed")
            procobj.Port = -1
            Exit Sub
        End If

        Dim ReturnStr As String = ""
        ' This is the first call through a proxy, so it tests the remoting channel; afterwards the
        ' table must show the connection as Established.
        ufs.UF.AskSyslogFilename(ReturnStr)

        conninf = GetConnection(procobj.Port)
        If conninf Is Nothing OrElse conninf.State <> TcpState.Established Then
            log("Connection to " & System.Runtime.Remoting.RemotingServices.GetRealProxy(ufs).GetProxiedType().Name & " failed")
            procobj.Port = -1
            Exit Sub
        End If
        ' Connected requires a log file object, a non-empty syslog file name and a selection
        ' manager from the remote session.
        If Not sess.LogFile Is Nothing AndAlso ReturnStr.Length > 0 AndAlso Not nxui.SelectionManager Is Nothing Then
            procobj.connected = True
        Else
            procobj.connected = False
        End If
    End Sub
    ''' <summary>
    ''' Takes Object so that it can serve as a ParameterizedThreadStart, and does not use the
    ''' argument; it drops the shared proxies and the current entry, then forces a garbage
    ''' collection.
    ''' </summary>
    Private Sub disconnect(ByVal procobj As Object)

        sess = Nothing
        ufs = Nothing
        nxui = Nothing
        connectedProc = Nothing
        GC.Collect()

    End Sub

    Private Shared Function GetListenerPorts() As Integer()
        Dim Listeners As New List(Of Integer)
        'read current listeners
        For Each listener As IPEndPoint In IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpListeners()
            If Not Listeners.Contains(listener.Port) Then
                Listeners.Add(listener.Port)
            End If
        Next
        Return Listeners.ToArray()
    End Function
    ''' <summary>
    ''' Returns the server side of a loopback connection on port: an entry with that local port
    ''' whose remote port equals the local port of an entry that has port as its remote port. For
    ''' example, a client on 51000 talking to 4465 gives entries 4465 to 51000 and 51000 to 4465,
    ''' and the first one is returned.
    ''' </summary>
    Private Shared Function GetConnection(ByVal port As Integer) As TcpConnectionInformation

        Dim Connections() As TcpConnectionInformation = IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections()

        ' Both predicates read tmpport, so it must be set before the FindAll calls.
        tmpport = port
        For Each matchLocal As TcpConnectionInformation In Array.FindAll(Connections, New Predicate(Of TcpConnectionInformation)(AddressOf FindLocalPort))
            For Each matchRemote As TcpConnectionInformation In Array.FindAll(Connections, New Predicate(Of TcpConnectionInformation)(AddressOf FindRemotePort))
                If matchLocal.RemoteEndPoint.Port = matchRemote.LocalEndPoint.Port Then
                    Return matchLocal
                End If
            Next
        Next
        Return Nothing
    End Function


    Private Shared Function FindLocalPort(ByVal connection As TcpConnectionInformation) As Boolean
        If connection.LocalEndPoint.Port = tmpport Then
            Return True
        End If
        Return False
    End Function

    Private Shared Function FindRemotePort(ByVal connection As TcpConnectionInformation) As Boolean
        If connection.RemoteEndPoint.Port = tmpport Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the first active TCP listener on port, or Nothing when nothing listens there.
    ''' </summary>
    Private Shared Function GetListener(ByVal port As Integer) As IPEndPoint
        Dim Listeners() As IPEndPoint = IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpListeners()

        tmpport = port
        Return Array.Find(Listeners, New Predicate(Of IPEndPoint)(AddressOf FindListener))
    End Function

    Private Shared Function FindListener(ByVal listener As IPEndPoint) As Boolean
        If listener.Port = tmpport Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' The Find predicates receive only the item, so the port reaches them through this field,
    ''' which each search function sets first.
    ''' </summary>
    Private Shared tmpport As Integer 'to connection searches
End Class
