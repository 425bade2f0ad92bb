Imports System.IO
Imports System.Windows.Forms
Imports System.Reflection
Imports NXOpen
Imports NXOpen.Utilities
Imports NXOpen.UF
Imports NXOpen.Annotations
Imports NXOpen.Display

Public Class frm_test
    Dim sess As NXOpen.Session
    Dim ufs As NXOpen.UF.UFSession 'Unigraphics Functions Session
    Dim nxui As NXOpen.UI 'NX User Interface
    Dim oman As NXOpen.Utilities.NXObjectManager 'Object Manager Functions
    Dim wp As Part ' Referenz des Workparts
    Dim base_dir As String 'Pfad der NX Installation

    ''' <summary>
    ''' Windows Forms dialogs such as OpenFileDialog need a single-threaded apartment.
    ''' </summary>
    <STAThread()> _
    Shared Sub Main()
        Dim frm As New frm_test()
        frm.ShowDialog()
    End Sub

    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Set Resolver to handle Assembly not found
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf resolver

        ' make sure the NX variables to find the suitable asseblies are set properly
        set_environment()

        ' get all required NXOpen Objects
        GetNX()

    End Sub

    ''' <summary>
    ''' Fill the variables necessary to manipulate NX if they have not already been filled
    ''' Please note that:
    '''     The various variables which are unassigned do points to null in .NET 
    '''         (use Object.ReferenceEquals(myObject, null) to make sure a variable has not been assigned to
    '''          (Note using <code>myObject is null</code> does not work in VB.NET
    '''          ))
    '''     It is advised that once you will have assign a value to a variable of a NXOpen object in a function, 
    '''         you encapsule that assignation inside an If Object.ReferenceEquals(myObject, null) Then 
    '''         ' make assignment 
    '''         End If
    '''         This way, you will reduce the time used testing for the variable not null
    '''     
    '''     This function may throw an exception is NX has not been started yet because the variable Sess 
    '''         would not have been assigned.
    '''         You MUST start your program from NX by calling it
    '''    </summary>
    Private Sub GetNX()
        ' Each lookup is wrapped separately, so one failure does not stop the others from being
        ' attempted.
        Try
            sess = Session.GetSession
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            log(ex.Message)
        End Try
        Try
            ufs = UFSession.GetUFSession
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            log(ex.Message)
        End Try
        Try
            nxui = UI.GetUI
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            log(ex.Message)
        End Try
        oman = sess.GetObjectManager
    End Sub

    Private Sub frm_test_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The stored defaults are 300 x 300 for size and 100, 100 for position.
        Me.Size = My.Settings.size
        Me.Location = My.Settings.pos
    End Sub

    ''' <summary>
    ''' Fenstergröße und -position sichern
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub frm_test_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' The state is reset to Normal first so that the restored bounds are saved rather than
        ' maximized or minimized ones.
        Me.WindowState = FormWindowState.Normal
        My.Settings.size = Me.Size
        My.Settings.pos = Me.Location
        My.Settings.Save()
        Dim arch As ProcessorArchitecture = Reflection.Assembly.GetAssembly(GetType(frm_debug)).GetName.ProcessorArchitecture
        If arch = ProcessorArchitecture.X86 Then
            frm_debug.ResetState()
        End If

    End Sub

    Private Sub btn_clear_Click(sender As Object, e As EventArgs) Handles btn_clear.Click
        lst_log.Items.Clear()
    End Sub

    Private Sub btn_exit_Click(sender As Object, e As EventArgs) Handles btn_exit.Click
        Me.Close()
    End Sub

    Private Sub btn_test_Click(sender As Object, e As EventArgs) Handles btn_test.Click
        Dim dlg As New OpenFileDialog()
        dlg.AddExtension = True
        dlg.DefaultExt = ".prt"
        dlg.Filter = "Part Files|*.prt|AllFiles|*.*"
        dlg.FilterIndex = 0
        dlg.Multiselect = True
        dlg.Title = "Select Parts"
        If dlg.ShowDialog(Me) <> System.Windows.Forms.DialogResult.OK Then
            Return
        End If
        Dim parts() As String = dlg.FileNames
        ' Test and Exit are off while the parts are processed, since log lets clicks through.
        btn_test.Enabled = False
        btn_exit.Enabled = False
        Try
            For i As Integer = 0 To parts.Length - 1
                ProcessPart(parts(i))
            Next
        Finally
            btn_test.Enabled = True
            btn_exit.Enabled = True
        End Try
    End Sub

    Private Sub ProcessPart(ByVal pname As String)
        Dim opts As PartLoadStatus
        wp = sess.Parts.Open(pname, opts)
        If wp Is Nothing Then Return
        Try
            log("")
            log("Processing Part " & wp.FullPath)
            Dim destdir As String = Path.GetDirectoryName(pname)
            Dim dis() As DraftingImage = GetDraftingImages()

            For i As Integer = 0 To dis.Length - 1
                Dim wasExported As Boolean ' variable nicht benutzt... (muss aber übergeben werden)
                Dim fname As String = dis(i).ExportFile(wasExported)
                If File.Exists(fname) Then
                    Dim dstfile As String = Path.Combine(destdir, Path.GetFileName(fname))
                    If File.Exists(dstfile) Then ' check for existing file
                        ' Button2 makes "No" the default, so pressing Enter keeps the existing file.
                        If MessageBox.Show("File " & dstfile & " already exists" & ControlChars.NewLine & " Overwrite ?", "File exists", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = System.Windows.Forms.DialogResult.Yes Then
                            ' The old file is deleted first because File.Move throws when the
                            ' destination already exists.
                            My.Computer.FileSystem.DeleteFile(dstfile)
                            File.Move(fname, dstfile)
                            log("Exported " & dstfile)
                        Else
                            ' If the user declines, the freshly exported copy is removed so it is not
                            ' left in the export location.
                            My.Computer.FileSystem.DeleteFile(fname) ' Delete fresh exported file, because destination file exists
                        End If
                    Else
                        File.Move(fname, dstfile)
                        log("Exported " & dstfile)
                    End If
                End If
            Next
            Dim pvw As Bitmap = getPreview(wp)
            If pvw IsNot Nothing Then
                ' For a part with Leaf "bracket" this gives "bracket-previev.bmp" in the part's
                ' folder.
                Dim dstfile As String = Path.Combine(destdir, wp.Leaf & "-previev.bmp")
                If File.Exists(dstfile) Then
                    If MessageBox.Show("File " & dstfile & " already exists" & ControlChars.NewLine & " Overwrite ?", "File exists", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = System.Windows.Forms.DialogResult.Yes Then
                        My.Computer.FileSystem.DeleteFile(dstfile)
                        pvw.Save(dstfile, Imaging.ImageFormat.Bmp)
                        log("Exported " & dstfile)
                    End If
                Else
                    pvw.Save(dstfile, Imaging.ImageFormat.Bmp)
                    log("Exported " & dstfile)
                End If
                pvw.Dispose()
            End If
        Finally
            ' Closes the part and its whole tree even when modified, so the next selected part starts
            ' from a fresh open, and also when an export throws.
            wp.Close(BasePart.CloseWholeTree.True, BasePart.CloseModified.CloseModified, Nothing)
        End Try
    End Sub

    Private Sub RasterImages()
        Dim images As ImageBase() = wp.Images.ToArray()
        For Each imageObj As ImageBase In images
            Dim imageType As Type = imageObj.GetType()
            log("imagetype " & imageType.Name)
            If TypeOf imageObj Is RasterImage Then
                Dim rasterImageObj As RasterImage = DirectCast(imageObj, RasterImage)
                Dim builder As RasterImageBuilder = wp.Images.CreateRasterImageBuilder(rasterImageObj)
                Dim imagenames As String() = builder.GetImagesInPart()
                For di = 0 To imagenames.Length - 1
                    log("Image in Part " & imagenames(di))
                Next
                builder.Destroy()
            Else
                log("Processing Images of Type " & imageType.Name & " is not implemented.")
            End If
        Next
    End Sub

    Private Function GetDraftingImages() As DraftingImage()
        If wp Is Nothing Then
            log("Work Part required.")
            Return New DraftingImage() {}
        End If
        Dim lst As New List(Of DraftingImage)()
        Dim obj As Tag = 0
        Do
            ' The previous tag is passed back in to get the next object. Starting from 0 begins
            ' the cycle, and a returned 0 ends it.
            ufs.Obj.CycleObjsInPart(wp.Tag, 177, obj)
            If obj = 0 Then
                Exit Do
            End If
            ' CType throws if a returned object is not a DraftingImage.
            lst.Add(CType(oman.GetTaggedObject(obj), DraftingImage))
        Loop While obj
        Return lst.ToArray()
    End Function

    ''' <summary>
    ''' Enthält das Part kein Preview: wird nichts zurückgegeben
    ''' </summary>
    ''' <param name="prt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getPreview(prt As NXOpen.Part) As Bitmap
        Dim w As Integer = 0
        Dim h As Integer = 0
        Dim px() As Integer = Nothing
        prt.GetPreviewImage(w, h, px)
        ' A width or height of 0 means there is no preview. Nothing is returned and the preview
        ' step is skipped.
        If (w > 0 AndAlso h > 0) Then
            Return createBitmap(w, h, px)
        End If
        log("Part contains no valid preview")
        Return Nothing
    End Function

    ''' <summary>
    ''' Creates a bitmap of specified with, height and pixel data
    ''' </summary>
    ''' <param name="w"></param>
    ''' <param name="h"></param>
    ''' <param name="px"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function createBitmap(w As Integer, h As Integer, px() As Integer) As System.Drawing.Bitmap
        Dim bmp As New System.Drawing.Bitmap(w, h)
        For i As Integer = 0 To h - 1
            For j As Integer = 0 To w - 1
                ' Pixels are read row by row, so with w = 4 the pixel at column 1, row 2 is px(9).
                ' px must hold at least w * h values.
                Dim val As Integer = px(i * w + j)
                Dim c As Color = Color.FromArgb(val)
                ' The alpha is forced to 255, so every saved pixel is opaque whatever the high
                ' byte of the source value holds.
                Dim c2 As Color = Color.FromArgb(255, c)
                bmp.SetPixel(j, i, c2)
            Next
        Next
        Return bmp
    End Function


    ''' <summary>
    ''' Korrekter Pfad für die NX-Umgebung ist wichtig um NX geladen zu bekommen
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function set_environment() As Boolean
        base_dir = System.Environment.GetEnvironmentVariable("UGII_BASE_DIR", EnvironmentVariableTarget.Process)

        If base_dir Is Nothing OrElse Not Directory.Exists(base_dir) Then
            MessageBox.Show("Bitte setzen Sie die Umgebungs-Variable UGII_BASE_DIR", "Fehlerhafte Umgebungs-Variable", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        log("Verwende die NX-Installation in " & base_dir)

        ' setup some environment variables needed
        Dim ugii_root_dir As String
        ugii_root_dir = System.Environment.GetEnvironmentVariable("UGII_ROOT_DIR", EnvironmentVariableTarget.Process)
        If ugii_root_dir Is Nothing Then
            ' An existing UGII_ROOT_DIR is kept. Otherwise, with base_dir "C:\NX" this becomes
            ' "C:\NX\UGII".
            ugii_root_dir = base_dir + "\UGII"
            Environment.SetEnvironmentVariable("UGII_ROOT_DIR", ugii_root_dir, EnvironmentVariableTarget.Process)
        End If
        Dim ugopen_dir As String
        ugopen_dir = base_dir + "\UGOPEN"
        Environment.SetEnvironmentVariable("UGII_USERFCN", ugopen_dir, EnvironmentVariableTarget.Process)

        Dim path_var As String
        ' Add UGOPEN_DIR to Path
        path_var = Environment.GetEnvironmentVariable("PATH", EnvironmentVariableTarget.Process)
        ' NX's folders are put in front of the existing PATH so they are searched first.
        Environment.SetEnvironmentVariable("PATH", ugopen_dir + ";" + ugii_root_dir + ";" + path_var, EnvironmentVariableTarget.Process)

        ' set DISPLAY environment variable if needed
        Dim display_env As String
        display_env = Environment.GetEnvironmentVariable("DISPLAY", EnvironmentVariableTarget.Process)
        If display_env Is Nothing Then
            Environment.SetEnvironmentVariable("DISPLAY", "LOCALPC:0.0", EnvironmentVariableTarget.Process)
        End If

        ' set working directory
        Dim work_drive As String
        Dim work_dir As String

        work_drive = Environment.GetEnvironmentVariable("HOMEDRIVE", EnvironmentVariableTarget.Process)
        work_dir = Environment.GetEnvironmentVariable("HOMEPATH", EnvironmentVariableTarget.Process)
        ' HOMEPATH starts with a backslash, so the two values are joined without a separator. If
        ' either is missing, the path check below fails and the fallback is used.
        work_dir = work_drive + work_dir

        If Directory.Exists(work_dir) Then
            Environment.CurrentDirectory = work_dir
        Else
            ' use default user dir
            Dim systemdrive As String
            systemdrive = Environment.GetEnvironmentVariable("SystemDrive", EnvironmentVariableTarget.Process)
            Environment.CurrentDirectory = systemdrive + "\users\default"
        End If
        Return True
    End Function

    ''' <summary>
    ''' Handle RESOLVE Event .. Load requested Assembly from UGII_Root_Dir
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function resolver(sender As Object, args As ResolveEventArgs) As Assembly
        ' resolve reference to a specific NX Assembly
        Dim NXOpen_root_dir As String
        ' This is read at resolve time, so it picks up the UGII_ROOT_DIR default that
        ' set_environment writes when the variable was missing.
        NXOpen_root_dir = System.Environment.GetEnvironmentVariable("UGII_ROOT_DIR")

        Select Case True
            ' The trailing comma makes this match only the NXOpen assembly itself, as in "NXOpen,
            ' Version=…", and not NXOpen.Utilities or NXOpen.UF.
            Case args.Name.StartsWith("NXOpen,") OrElse args.Name = "NXOpen"
                Return System.Reflection.Assembly.LoadFile(Path.Combine(NXOpen_root_dir, "managed\NXOpen.dll"))
            Case args.Name.StartsWith("NXOpen.Utilities")
                Return System.Reflection.Assembly.LoadFile(Path.Combine(NXOpen_root_dir, "managed\NXOpen.Utilities.dll"))
            Case args.Name.StartsWith("NXOpen.UF,")
                Return System.Reflection.Assembly.LoadFile(Path.Combine(NXOpen_root_dir, "managed\NXOpen.UF.dll"))
            Case args.Name.StartsWith("NXOpenUI,")
                Return System.Reflection.Assembly.LoadFile(Path.Combine(NXOpen_root_dir, "managed\NXOpenUI.dll"))
        End Select

        Console.WriteLine("Could not load " & args.Name)
        ' Returning Nothing leaves the load failure to the runtime, which then throws for the
        ' requested assembly.
        Return Nothing

    End Function


    <DebuggerStepThrough()> _
    Private Sub log(ByVal msg As String)
        lst_log.Items.Add(msg)
        lst_log.TopIndex = lst_log.Items.Count - 1
        ' DoEvents repaints the list during long runs. It also lets button clicks be handled while
        ' a part is still being processed; btn_test_Click turns Test and Exit off meanwhile.
        System.Windows.Forms.Application.DoEvents()
    End Sub

End Class
