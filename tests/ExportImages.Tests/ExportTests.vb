Imports ExportImages

Public Class ExportTests
    <Fact>
    Public Sub ExportsEachPartsImagesAndPreview()
        SetNXEnvironment()
        Dim folder As String = NewFolder()
        Dim images As New Dictionary(Of String, Byte()) From {{"front.png", New Byte() {1, 2, 3}}, {"side.jpg", New Byte() {4, 5}}}
        ' Two pixels of different colours let the check below catch swapped pixels or a wrong ARGB
        ' conversion in the exported preview.
        Dim preview As New Bitmap(2, 1)
        preview.SetPixel(0, 0, Color.FromArgb(255, 200, 100, 50))
        preview.SetPixel(1, 0, Color.FromArgb(255, 10, 20, 30))
        WritePart(Path.Combine(folder, "bracket.prt"), preview, images)
        WritePart(Path.Combine(folder, "plate.prt"), Nothing, New Dictionary(Of String, Byte()) From {{"top.bmp", New Byte() {6}}})

        Using frm As New frm_test()
            CallPrivate(frm, "ProcessPart", Path.Combine(folder, "bracket.prt"))
            ' This is checked before plate is processed, because plate's own "no preview" line
            ' would make a check of the whole log meaningless.
            Assert.DoesNotContain("Part contains no valid preview", LogOf(frm))
            CallPrivate(frm, "ProcessPart", Path.Combine(folder, "plate.prt"))

            Dim log As String() = LogOf(frm)
            ' Adding plate's one image lets the loop check all three exported files and their log
            ' lines.
            images.Add("top.bmp", New Byte() {6})
            For Each image As KeyValuePair(Of String, Byte()) In images
                Dim exported As String = Path.Combine(folder, image.Key)
                Assert.Equal(image.Value, File.ReadAllBytes(exported))
                Assert.Contains("Exported " & exported, log)
            Next
            ' The preview is written next to the part as its name plus "-previev.bmp", spelled as
            ' the code spells it.
            Assert.Contains("Exported " & Path.Combine(folder, "bracket-previev.bmp"), log)
            ' plate has no preview.png entry, so GetPreviewImage gives 0 by 0 and that message is
            ' the last line logged, with no preview file written.
            Assert.Equal("Part contains no valid preview", log.Last())
            Assert.False(File.Exists(Path.Combine(folder, "plate-previev.bmp")))
        End Using
        ' The saved file is read only after the form is disposed, and its pixels must match the 2
        ' by 1 source one for one.
        Using saved As New Bitmap(Path.Combine(folder, "bracket-previev.bmp"))
            Assert.Equal(preview.GetPixel(0, 0), saved.GetPixel(0, 0))
            Assert.Equal(preview.GetPixel(1, 0), saved.GetPixel(1, 0))
        End Using
    End Sub

    <Fact>
    Public Sub TestAndExitWaitForThePartsBeingExported()
        SetNXEnvironment()
        Dim folder As String = NewFolder()
        Dim picks As New Queue(Of String)()
        For Each name As String In {"bracket", "plate"}
            picks.Enqueue(Path.Combine(folder, name & ".prt"))
            ' picks.Last() is the path just enqueued, so each part file is written where its
            ' dialog pick will point.
            WritePart(picks.Last(), Nothing, New Dictionary(Of String, Byte()) From {{name & ".png", New Byte() {1}}, {name & ".jpg", New Byte() {2}}})
        Next
        Using frm As New frm_test(), picker As New Timer With {.Interval = 1}
            frm.Show()
            Dim dialog As Form = Nothing
            Dim clicked As Boolean = False
            ' Each file dialog picks the next part; once a part is open, Test and Exit are clicked again.
            AddHandler picker.Tick, Sub()
                                        Dim opened As Form = Application.OpenForms.OfType(Of Form)().FirstOrDefault(Function(f) f.Text = "Select Parts")
                                        ' A dialog stays open across several 1 ms ticks, and
                                        ' comparing it with the one already handled keeps each
                                        ' dialog from taking two picks.
                                        If opened IsNot Nothing AndAlso opened IsNot dialog Then
                                            dialog = opened
                                            opened.Controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = picks.Dequeue()
                                            opened.Controls.OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick()
                                        ElseIf Not clicked AndAlso frm.GetType().GetField("wp", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(frm) IsNot Nothing Then
                                            clicked = True
                                            ' BeginInvoke queues both clicks on the form's message
                                            ' loop instead of running them inside the timer's
                                            ' tick.
                                            frm.BeginInvoke(Sub()
                                                                CType(frm.Controls("btn_test"), Button).PerformClick()
                                                                CType(frm.Controls("btn_exit"), Button).PerformClick()
                                                            End Sub)
                                        End If
                                    End Sub
            picker.Start()
            CType(frm.Controls("btn_test"), Button).PerformClick()
            Assert.True(clicked)
            ' Exit was clicked while a part was still being exported, and the form must not be
            ' disposed by that.
            Assert.False(frm.IsDisposed)
            Assert.Contains("Exported " & Path.Combine(folder, "bracket.jpg"), LogOf(frm))
            ' Last throws on an empty queue, so this line also requires that no second dialog
            ' dequeued plate's path.
            Assert.DoesNotContain("Processing Part " & picks.Last(), LogOf(frm))
        End Using
    End Sub
End Class
