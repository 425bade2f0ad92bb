Imports ExportImages
Imports System.Net
Imports System.Net.Sockets

Public Class RemoteSessionTests
    ''' <summary>
    ''' The stand-in session that stubs/ugraf builds, as the README starts it.
    ''' </summary>
    Private ReadOnly ugrafPath As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "ugraf", "bin", "Debug", "net48", "ugraf"))

    <Fact>
    Public Sub ConnectsToARunningSessionAndDropsIt()
        SetNXEnvironment()
        ' Standard output is redirected because ugraf's first line, "NX session <id> listening on
        ' port <port>", gives the port it actually bound.
        Dim ugraf As Process = Process.Start(New ProcessStartInfo(ugrafPath) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Try
            ' The port is taken from ugraf's output rather than from id mod 65535, because ugraf
            ' moves to a later port when that one is taken.
            Dim port As String = ugraf.StandardOutput.ReadLine().Split(" "c).Last()
            Using frm As New frm_debug()
                Dim cmb_proc As ComboBox = CType(frm.Controls("cmb_proc"), ComboBox)
                CallPrivate(frm, "cmb_proc_MouseClick", Nothing, Nothing)
                ' The list holds the "NONE" entry plus the one running ugraf.
                Assert.Equal(2, cmb_proc.Items.Count)
                Assert.Equal("NONE", cmb_proc.Items(0).ToString())

                cmb_proc.SelectedIndex = 1
                Assert.Contains(cmb_proc.Items(1).ToString() & " is connected to Port " & port, LogOf(frm))
                ' Selecting NONE drops the connection, so Run has no session to use.
                cmb_proc.SelectedIndex = 0
                CallPrivate(frm, "btn_run_Click", frm, EventArgs.Empty)
                Assert.Equal("No Session available", LogOf(frm).Last())

                ' A connected session that has ended is dropped, and disconnected, at the next click.
                cmb_proc.SelectedIndex = 1
                ugraf.Kill()
                ' Waiting for the exit makes sure the process is gone before the next click lists
                ' processes again.
                ugraf.WaitForExit()
                CallPrivate(frm, "cmb_proc_MouseClick", Nothing, Nothing)
                ' Only NONE is left, so the selected session that ended was dropped from the list.
                Assert.Equal(1, cmb_proc.Items.Count)
                CallPrivate(frm, "btn_run_Click", frm, EventArgs.Empty)
                Assert.Equal("No Session available", LogOf(frm).Last())
            End Using
        Finally
            ' A failed assertion would otherwise leave the started ugraf running.
            If Not ugraf.HasExited Then ugraf.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub DoesNotConnectToAListenerThatIsNoSession()
        SetNXEnvironment()
        Dim fake As String = Path.Combine(NewFolder(), "ugraf")
        ' A copy of sleep named ugraf is a process with the right name that publishes no session
        ' and runs for 60 seconds.
        File.Copy("/bin/sleep", fake)
        Dim session As Process = Process.Start(New ProcessStartInfo(fake, "60") With {.UseShellExecute = False})
        ' Nothing listens on the session's own port, and the next one is taken by a listener that drops every call.
        Dim unrelated As New TcpListener(IPAddress.Any, session.Id Mod 65535 + 1)
        unrelated.Start()
        Dim server As New System.Threading.Thread(Sub()
                                                      Try
                                                          Do
                                                              Using client As TcpClient = unrelated.AcceptTcpClient()
                                                                  ' Each connection is read once and then closed with
                                                                  ' no reply, so a remoting call to it fails instead
                                                                  ' of hanging.
                                                                  client.GetStream().Read(New Byte(1023) {}, 0, 1024)
                                                              End Using
                                                          Loop
                                                      Catch ex As SocketException
                                                      End Try
                                                  End Sub) With {.IsBackground = True}
        server.Start()
        Try
            Using frm As New frm_debug()
                CallPrivate(frm, "cmb_proc_MouseClick", Nothing, Nothing)
                CType(frm.Controls("cmb_proc"), ComboBox).SelectedIndex = 1
                ' Neither the silent own port nor the listener that drops every call yields a
                ' session, so the selection logs that it is not connected.
                Assert.Equal("null is NOT connected", LogOf(frm).Last())
                CallPrivate(frm, "btn_run_Click", frm, EventArgs.Empty)
                Assert.Equal("No Session available", LogOf(frm).Last())
            End Using
        Finally
            unrelated.Stop()
            session.Kill()
        End Try
    End Sub
End Class
