' What the tests share: NX's environment, stand-in part files, and the forms' own handlers and log.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Forms
    ''' <summary>
    ''' Sets the environment that frm_test's start needs here (see README.md), so that no test waits on
    ''' its error message.
    ''' </summary>
    Sub SetNXEnvironment()
        Environment.SetEnvironmentVariable("UGII_BASE_DIR", NewFolder())
        Environment.SetEnvironmentVariable("HOMEPATH", NewFolder())
    End Sub

    Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "ExportImages.Tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Writes a stand-in part file: its drafting images under images/, and its preview, if any.
    ''' </summary>
    Sub WritePart(ByVal filename As String, ByVal preview As Bitmap, ByVal images As Dictionary(Of String, Byte()))
        Using archive As ZipArchive = ZipFile.Open(filename, ZipArchiveMode.Create)
            For Each image As KeyValuePair(Of String, Byte()) In images
                Using entry As Stream = archive.CreateEntry("images/" & image.Key).Open()
                    entry.Write(image.Value, 0, image.Value.Length)
                End Using
            Next
            If preview IsNot Nothing Then
                Using entry As Stream = archive.CreateEntry("preview.png").Open()
                    preview.Save(entry, Imaging.ImageFormat.Png)
                End Using
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Calls one of a form's private handlers or steps, as its buttons and lists do.
    ''' </summary>
    Function CallPrivate(ByVal target As Object, ByVal name As String, ParamArray args() As Object) As Object
        Return target.GetType().GetMethod(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(target, args)
    End Function

    Function LogOf(ByVal frm As Form) As String()
        Return CType(frm.Controls("lst_log"), ListBox).Items.Cast(Of String)().ToArray()
    End Function
End Module
