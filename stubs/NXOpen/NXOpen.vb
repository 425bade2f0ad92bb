' The stand-in for NX's API (NXOpen): NX is a host program that can't be had here. It holds only the
' types and members that ExportImages calls, and does their work on stand-in part files.
' A stand-in part file (.prt) is a zip archive: each entry under images/ is one drafting image of the
' part, under the file name it is exported with; an entry preview.png, where there is one, is the
' part's preview. Session, UFSession and UI, and what they give out, derive from MarshalByRefObject,
' so that a running stand-in session (stubs/ugraf) can publish them over .NET Remoting.

Namespace NXOpen
    Public Enum Tag As UInteger
        Null = 0
    End Enum

    ''' <summary>
    ''' An object of a session, known to its object manager under its tag.
    ''' </summary>
    Public Class TaggedObject
        Inherits MarshalByRefObject

        Public ReadOnly Property Tag As NXOpen.Tag

        Friend Sub New()
            Tag = Session.GetSession().GetObjectManager().Register(Me)
        End Sub
    End Class

    Public Class BaseSession
        Inherits MarshalByRefObject

        Private ReadOnly objectManager As New Utilities.NXObjectManager()

        Public Function GetObjectManager() As Utilities.NXObjectManager
            Return objectManager
        End Function
    End Class

    ''' <summary>
    ''' The session of this process. It writes what it does to its syslog file.
    ''' </summary>
    Public Class Session
        Inherits BaseSession

        Private Shared ReadOnly theSession As New Session()
        Friend ReadOnly SyslogFilename As String = Path.Combine(Path.GetTempPath(), "ugraf_" & Process.GetCurrentProcess().Id & ".syslog")

        Public ReadOnly Property Parts As New PartCollection()
        Public ReadOnly Property LogFile As New LogFile()

        Private Sub New()
            WriteSyslog("NX session started in process " & Process.GetCurrentProcess().Id)
        End Sub

        Public Shared Function GetSession() As Session
            Return theSession
        End Function

        Friend Sub WriteSyslog(ByVal line As String)
            File.AppendAllText(SyslogFilename, line & Environment.NewLine)
        End Sub
    End Class

    Public Class LogFile
        Inherits MarshalByRefObject
    End Class

    Public Class PartLoadStatus
    End Class

    Public Class PartCollection
        Inherits MarshalByRefObject

        ''' <summary>
        ''' Reads a part file; a file that is not a zip archive throws.
        ''' </summary>
        Public Function Open(ByVal filename As String, ByRef loadStatus As PartLoadStatus) As Part
            Using archive As ZipArchive = ZipFile.OpenRead(filename)
                loadStatus = New PartLoadStatus()
                Session.GetSession().WriteSyslog("Opened part " & filename)
                Return New Part(filename, archive)
            End Using
        End Function
    End Class

    Public Class BasePart
        Inherits TaggedObject

        Public Enum CloseWholeTree
            [False]
            [True]
        End Enum

        Public Enum CloseModified
            CloseModified
        End Enum
    End Class

    Public Class Part
        Inherits BasePart

        Friend ReadOnly DraftingImages As New List(Of Annotations.DraftingImage)()
        Private ReadOnly preview As Byte()

        Public ReadOnly Property FullPath As String
        Public ReadOnly Property Leaf As String
        Public ReadOnly Property Images As Display.ImageCollection

        Friend Sub New(ByVal filename As String, ByVal archive As ZipArchive)
            FullPath = Path.GetFullPath(filename)
            Leaf = Path.GetFileNameWithoutExtension(filename)
            Images = New Display.ImageCollection(Me)
            For Each entry As ZipArchiveEntry In archive.Entries
                If entry.FullName = "preview.png" Then
                    preview = ReadEntry(entry)
                ElseIf entry.FullName.StartsWith("images/") AndAlso entry.Name <> "" Then
                    DraftingImages.Add(New Annotations.DraftingImage(entry.Name, ReadEntry(entry)))
                End If
            Next
        End Sub

        Private Shared Function ReadEntry(ByVal entry As ZipArchiveEntry) As Byte()
            Using data As New MemoryStream()
                entry.Open().CopyTo(data)
                Return data.ToArray()
            End Using
        End Function

        ''' <summary>
        ''' Gives the preview's width, height and pixels (ARGB, row by row), or 0 and 0 where the
        ''' part has none.
        ''' </summary>
        Public Sub GetPreviewImage(ByRef width As Integer, ByRef height As Integer, ByRef pixels As Integer())
            width = 0
            height = 0
            pixels = New Integer() {}
            If preview Is Nothing Then
                Return
            End If
            Using bmp As New Bitmap(New MemoryStream(preview))
                width = bmp.Width
                height = bmp.Height
                ReDim pixels(width * height - 1)
                For y As Integer = 0 To height - 1
                    For x As Integer = 0 To width - 1
                        pixels(y * width + x) = bmp.GetPixel(x, y).ToArgb()
                    Next
                Next
            End Using
        End Sub

        ''' <summary>
        ''' The session forgets the part and its objects.
        ''' </summary>
        Public Sub Close(ByVal wholeTree As CloseWholeTree, ByVal modified As CloseModified, ByVal responses As Object)
            Dim objectManager As Utilities.NXObjectManager = Session.GetSession().GetObjectManager()
            For Each image As Annotations.DraftingImage In DraftingImages
                objectManager.Forget(image)
            Next
            objectManager.Forget(Me)
        End Sub
    End Class

    Public Class UI
        Inherits MarshalByRefObject

        Private Shared ReadOnly theUI As New UI()

        Public ReadOnly Property SelectionManager As New Selection()

        Public Shared Function GetUI() As UI
            Return theUI
        End Function
    End Class

    Public Class Selection
        Inherits MarshalByRefObject
    End Class
End Namespace

Namespace NXOpen.Utilities
    Public Class NXObjectManager
        Inherits MarshalByRefObject

        Private ReadOnly objects As New Dictionary(Of Tag, TaggedObject)()
        Private lastTag As Tag

        ''' <summary>
        ''' Throws for a tag that names no object of the session.
        ''' </summary>
        Public Function GetTaggedObject(ByVal objectTag As Tag) As TaggedObject
            Return objects(objectTag)
        End Function

        Friend Function Register(ByVal obj As TaggedObject) As Tag
            lastTag += 1
            objects.Add(lastTag, obj)
            Return lastTag
        End Function

        Friend Sub Forget(ByVal obj As TaggedObject)
            objects.Remove(obj.Tag)
        End Sub
    End Class
End Namespace

Namespace NXOpen.UF
    Public Class UFSession
        Inherits MarshalByRefObject

        Private Shared ReadOnly theUFSession As New UFSession()

        Public ReadOnly Property Obj As New UFObj()
        Public ReadOnly Property UF As New UFUf()

        Public Shared Function GetUFSession() As UFSession
            Return theUFSession
        End Function
    End Class

    Public Class UFObj
        Inherits MarshalByRefObject

        Private Const DraftingImageType As Integer = 177

        ''' <summary>
        ''' Steps through the part's objects of a type: from 0 it gives the first one's tag, from one
        ''' object's tag the next, and 0 after the last. A stand-in part holds drafting images alone.
        ''' </summary>
        Public Sub CycleObjsInPart(ByVal partTag As Tag, ByVal type As Integer, ByRef objectTag As Tag)
            Dim prt As Part = CType(Session.GetSession().GetObjectManager().GetTaggedObject(partTag), Part)
            Dim objects As List(Of Annotations.DraftingImage) = If(type = DraftingImageType, prt.DraftingImages, New List(Of Annotations.DraftingImage)())
            Dim previous As Tag = objectTag
            Dim index As Integer = objects.FindIndex(Function(image) image.Tag = previous)
            objectTag = If(index + 1 < objects.Count, objects(index + 1).Tag, Tag.Null)
        End Sub
    End Class

    Public Class UFUf
        Inherits MarshalByRefObject

        Public Sub AskSyslogFilename(ByRef filename As String)
            filename = Session.GetSession().SyslogFilename
        End Sub
    End Class
End Namespace

Namespace NXOpen.Annotations
    Public Class DraftingImage
        Inherits TaggedObject

        Friend ReadOnly Name As String
        Private ReadOnly data As Byte()

        Friend Sub New(ByVal name As String, ByVal data As Byte())
            Me.Name = name
            Me.data = data
        End Sub

        ''' <summary>
        ''' Writes the image to a file of its name in the current directory and gives back its path.
        ''' </summary>
        Public Function ExportFile(ByRef wasExported As Boolean) As String
            Dim filename As String = Path.Combine(Environment.CurrentDirectory, Name)
            File.WriteAllBytes(filename, data)
            wasExported = True
            Return filename
        End Function
    End Class
End Namespace

Namespace NXOpen.Display
    Public Class ImageCollection
        Inherits MarshalByRefObject

        Private ReadOnly prt As Part

        Friend Sub New(ByVal prt As Part)
            Me.prt = prt
        End Sub

        Public Function ToArray() As ImageBase()
            Return prt.DraftingImages.Select(Function(image) New RasterImage()).ToArray()
        End Function

        Public Function CreateRasterImageBuilder(ByVal image As RasterImage) As RasterImageBuilder
            Return New RasterImageBuilder(prt)
        End Function
    End Class

    Public Class ImageBase
        Inherits MarshalByRefObject
    End Class

    Public Class RasterImage
        Inherits ImageBase
    End Class

    Public Class RasterImageBuilder
        Inherits MarshalByRefObject

        Private ReadOnly prt As Part

        Friend Sub New(ByVal prt As Part)
            Me.prt = prt
        End Sub

        Public Function GetImagesInPart() As String()
            Return prt.DraftingImages.Select(Function(image) image.Name).ToArray()
        End Function

        Public Sub Destroy()
        End Sub
    End Class
End Namespace
