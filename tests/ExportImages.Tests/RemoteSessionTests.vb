Imports ExportImages

Public Class RemoteSessionTests
    ''' <summary>
    ''' The stand-in session that stubs/ugraf builds, as the README starts it.
    ''' </summary>
    Private ReadOnly ugrafPath As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "ugraf", "bin", "Debug", "net48", "ugraf"))

    <Fact>
    Public Sub ConnectsToARunningSessionAndDropsIt()
        SetNXEnvironment()
        Dim ugraf As Process = Process.Start(New ProcessStartInfo(ugrafPath) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Try
            Dim port As String = ugraf.StandardOutput.ReadLine().Split(" "c).Last()
            Using frm As New frm_debug()
                Dim cmb_proc As ComboBox = CType(frm.Controls("cmb_proc"), ComboBox)
                CallPrivate(frm, "cmb_proc_MouseClick", Nothing, Nothing)
                Assert.Equal(2, cmb_proc.Items.Count)
                Assert.Equal("NONE", cmb_proc.Items(0).ToString())

                cmb_proc.SelectedIndex = 1
                Assert.Contains(cmb_proc.Items(1).ToString() & " is connected to Port " & port, LogOf(frm))
                cmb_proc.SelectedIndex = 0
                CallPrivate(frm, "btn_run_Click", frm, EventArgs.Empty)
                Assert.Equal("No Session available", LogOf(frm).Last())

                ' A connected session that has ended is dropped, and disconnected, at the next click.
                cmb_proc.SelectedIndex = 1
                ugraf.Kill()
                ugraf.WaitForExit()
                CallPrivate(frm, "cmb_proc_MouseClick", Nothing, Nothing)
                Assert.Equal(1, cmb_proc.Items.Count)
                CallPrivate(frm, "btn_run_Click", frm, EventArgs.Empty)
                Assert.Equal("No Session available", LogOf(frm).Last())
            End Using
        Finally
            If Not ugraf.HasExited Then ugraf.Kill()
        End Try
    End Sub
End Class
