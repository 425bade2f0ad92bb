Imports ExportImages

''' <summary>
''' Each test checks frm_debug, the form that picks which session and which entry point to run.
''' </summary>
Public Class DebuggerTests
    <Fact>
    Public Sub StartsWithTheLocalSessionAndRunsFrmTest()
        SetNXEnvironment()
        Dim opened As frm_test = Nothing
        Using frm As New frm_debug()
            frm.Show()
            Dim cmb_run As ComboBox = CType(frm.Controls("cmb_run"), ComboBox)
            ' With no running session listed, the run list starts on frm_test and the process list
            ' cannot be used yet, so the local session of this process is the one used.
            Assert.Equal(New KeyValuePair(Of String, Type)("Form", GetType(frm_test)), cmb_run.SelectedItem)
            Assert.False(frm.Controls("cmb_proc").Enabled)

            ' frm_test's Main shows it as a dialog: the timer closes it from within that dialog's loop.
            Using closer As New Timer With {.Interval = 200}
                AddHandler closer.Tick, Sub()
                                            opened = Application.OpenForms.OfType(Of frm_test)().FirstOrDefault()
                                            If opened IsNot Nothing Then opened.Close()
                                        End Sub
                closer.Start()
                ' frm_test blocks in its dialog loop inside this call, so the timer must already
                ' be running to close it and let the call return.
                CallPrivate(frm, "btn_run_Click", frm, EventArgs.Empty)
            End Using
            Assert.NotNull(opened)
            ' The single log line names the session type, which shows the run used the local
            ' NXOpen.Session.
            Assert.Equal("running in NXOpen.Session Title ", LogOf(frm).Single())
        End Using
    End Sub

    <Fact>
    Public Sub OpensAgainWhereItWasClosed()
        SetNXEnvironment()
        Using frm As New frm_debug()
            frm.Show()
            frm.Bounds = New Rectangle(123, 145, 420, 310)
            frm.Close()
        End Using
        Using frm As New frm_debug()
            frm.Show()
            ' A new instance opens at the bounds the closed one had, so the bounds outlive the
            ' disposed form.
            Assert.Equal(New Rectangle(123, 145, 420, 310), frm.Bounds)
            frm.Close()
        End Using
    End Sub
End Class
