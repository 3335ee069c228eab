Imports System.Drawing
Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>One test a command, each run through the host on a drawing made for it.</summary>
Public Class CommandTests
    ''' <summary>
    ''' Shared fields are initialized in textual order, so each folder must come before the drawing
    ''' written into it; swapping the lines would pass Nothing as the folder.
    ''' </summary>
    Private Shared ReadOnly XrefFolder As String = NewFolder()
    Private Shared ReadOnly XrefHost As String = WriteXrefDrawings()
    Private Shared ReadOnly ImageFolder As String = NewFolder()
    Private Shared ReadOnly ImageHost As String = WriteImageDrawing()

    ''' <summary>host: A (holding N, which holds P, and the missing M), overlays B, C and E, D, missing Gone and Lost.</summary>
    Private Shared Function WriteXrefDrawings() As String
        ' a.dwg holds N and M, but m.dwg is never written, so M stays missing.
        WriteDrawing(XrefFolder, "a.dwg", "AC1024", "XREF N n.dwg", "XREF M ./m.dwg", "INSERT N", "INSERT M")
        WriteDrawing(XrefFolder, "n.dwg", "AC1024", "XREF P ./p.dwg", "INSERT P")
        ' Empty drawings with only a version line, for the xrefs that hold nothing.
        For Each name As String In {"p.dwg", "b.dwg", "c.dwg", "d.dwg", "e.dwg"}
            WriteDrawing(XrefFolder, name, "AC1024")
        Next
        ' The red host.bmp becomes the host's thumbnail, which the XrefGraph picture is checked
        ' for.
        WritePicture(XrefFolder, "host.bmp", Color.Red)
        ' C and D are attached but never inserted, A is inserted twice, and gone.dwg and lost.dwg
        ' are never written.
        Return WriteDrawing(XrefFolder, "host.dwg", "AC1027", "THUMBNAIL host.bmp",
            "XREF A a.dwg", "XREF B ./b.dwg OVERLAY", "XREF C ./c.dwg OVERLAY", "XREF D d.dwg", "XREF E ./e.dwg OVERLAY",
            "XREF Gone ./gone.dwg", "XREF Lost lost.dwg", "INSERT A", "INSERT A", "INSERT B", "INSERT E", "INSERT Gone")
    End Function

    ''' <summary>
    ''' Logo has two IMAGE references and Plan, Scan and Photo one each, while Spare and Spare2 have
    ''' none. scan1.bmp, photo.bmp and spare.bmp are never written, and Spare points at the same
    ''' file as Logo.
    ''' </summary>
    Private Shared Function WriteImageDrawing() As String
        WritePicture(ImageFolder, "logo.bmp", Color.Red)
        WritePicture(ImageFolder, "plan.bmp", Color.Blue)
        Return WriteDrawing(ImageFolder, "images.dwg", "AC1027",
            "IMAGEDEF Logo logo.bmp", "IMAGEDEF Plan ./plan.bmp", "IMAGEDEF Scan ./scans/scan1.bmp", "IMAGEDEF Photo photo.bmp",
            "IMAGEDEF Spare ./logo.bmp", "IMAGEDEF Spare2 spare.bmp",
            "IMAGE Logo", "IMAGE Logo", "IMAGE Plan", "IMAGE Scan", "IMAGE Photo")
    End Function

    ''' <summary>
    ''' Path of a file in the xref folder, as expected in the full-path columns.
    ''' </summary>
    Private Shared Function Full(name As String) As String
        Return Path.Combine(XrefFolder, name)
    End Function

    <Fact>
    Public Sub DwgVersion()
        RunOn(WriteDrawing(NewFolder(), "v.dwg", "AC1024", "BLOCK Door"), "DWGVERSION")
        ' The version line maps to a release name, and USERS4 is left empty.
        Assert.Equal("AutoCAD 2010", Users3())
        Assert.Equal("", Users4())
    End Sub

    <Fact>
    Public Sub GetDwgSize()
        Dim drawing As String = WriteDrawing(NewFolder(), "size.dwg", "AC1027", "BLOCK Door", "INSERT Door")
        RunOn(drawing, "GETDWGSIZE")
        ' The reported size is the file's byte length on disk.
        Assert.Equal(New FileInfo(drawing).Length.ToString(), Users3())
    End Sub

    <Fact>
    Public Sub GetLastSavedBy()
        RunOn(WriteDrawing(NewFolder(), "saved.dwg", "AC1027", "LASTSAVEDBY jdoe"), "GETLASTSAVEDBY")
        Assert.Equal("jdoe", Users3())
    End Sub

    <Fact>
    Public Sub GetDwgProperty()
        ' USERS4 names the property key before the command runs. A value with spaces comes back
        ' whole, and USERS4 is emptied afterwards.
        RunOn(WriteDrawing(NewFolder(), "props.dwg", "AC1027", "PROPERTY Client Acme Builders", "PROPERTY Phase 2"), "USERS4=Client", "GETDWGPROPERTY")
        Assert.Equal("Acme Builders", Users3())
        Assert.Equal("", Users4())
    End Sub

    <Fact>
    Public Sub GetDwgLastWriteTime()
        Dim drawing As String = WriteDrawing(NewFolder(), "time.dwg", "AC1027")
        ' A fixed write time makes the expected text exact: year-month-day and a 24-hour clock.
        File.SetLastWriteTime(drawing, New DateTime(2020, 1, 2, 13, 4, 5))
        RunOn(drawing, "GETDWGLASTWRITETIME")
        Assert.Equal("2020-01-02 13:04:05", Users3())
    End Sub

    <Fact>
    Public Sub LayoutList()
        Dim folder As String = NewFolder()
        WritePicture(folder, "model.bmp", Color.Red)
        WritePicture(folder, "sheet.bmp", Color.Blue)
        RunOn(WriteDrawing(folder, "layouts.dwg", "AC1027", "LAYOUT Model model.bmp", "LAYOUT Sheet2", "LAYOUT Sheet1 sheet.bmp"), "LAYOUTLIST")
        ' All three layouts count, including Sheet2, which has no thumbnail.
        Assert.Equal("3", Users3())
        Using bmp As Bitmap = ReportedPicture()
            Assert.Equal(New Size(500, 600), bmp.Size)
            ' Model first, then the rest by name: Sheet1's thumbnail in the third row.
            Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(125, 225).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(125, 375).ToArgb())
            ' Sheet2, last by name, has no thumbnail, so its row stays white.
            Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(125, 525).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub HelloText()
        RunOn(WriteDrawing(NewFolder(), "hello.dwg", "AC1027", "BLOCK Door", "INSERT Door"), "sdfgfdgdfEXT")
        ' The command adds one MText to model space; Assert.Single below also fails if it adds
        ' two.
        Dim texts As List(Of MText) = ModelSpace().OfType(Of MText).ToList()
        Assert.Equal("Hello World!!", Assert.Single(texts).Contents)
    End Sub

    <Fact>
    Public Sub XrefGraph()
        RunOn(XrefHost, "XrefGraph")
        ' Ten xrefs: the nested N, P and M count along with the seven attached to the host.
        Assert.Equal("10 xref(s)", Users3())
        ' Rows follow the tree in pre-order with each xref's depth. An xref that cannot be found
        ' keeps its source path as its full path.
        Dim table As String = String.Join(";", "File name,Nesting depth,Source path,Full path",
            "a.dwg,1,a.dwg," & Full("a.dwg"), "n.dwg,2,n.dwg," & Full("n.dwg"), "p.dwg,3,./p.dwg," & Full("p.dwg"),
            "m.dwg,2,./m.dwg,./m.dwg", "b.dwg,1,./b.dwg," & Full("b.dwg"), "c.dwg,1,./c.dwg," & Full("c.dwg"),
            "d.dwg,1,d.dwg," & Full("d.dwg"), "e.dwg,1,./e.dwg," & Full("e.dwg"), "gone.dwg,1,./gone.dwg,./gone.dwg", "lost.dwg,1,lost.dwg,lost.dwg")
        ' The handles are those of every model-space entity, the host's inserts.
        Assert.Contains("<datatable>" & table & "</datatable><handle>" & HandleList(ModelSpace()) & "</handle>", Users4())
        Using bmp As Bitmap = ReportedPicture()
            Assert.True(Shows(bmp, Color.Red))
        End Using
    End Sub

    <Fact>
    Public Sub XrefNestingDepth()
        RunOn(XrefHost, "XrefNestingDepth")
        ' P sits inside N inside A, three levels deep.
        Assert.Equal("3", Users3())
    End Sub

    <Fact>
    Public Sub XrefAbsolutePaths()
        RunOn(XrefHost, "XrefAbsolutePaths")
        ' Source paths written without a leading ./ are reported, at any depth; p.dwg, reached as
        ' ./p.dwg, is not.
        Assert.Equal("4", Users3())
        Assert.Equal("<moreinformation>a.dwg,n.dwg,d.dwg,lost.dwg</moreinformation>", Users4())
    End Sub

    <Fact>
    Public Sub XrefUnresolvedXref()
        RunOn(XrefHost, "XrefUnresolvedXref")
        Assert.Equal("3", Users3())
        ' The three xrefs whose files were never written, listed by source path.
        Assert.Equal("<moreinformation>./m.dwg,./gone.dwg,lost.dwg</moreinformation>", Users4())
    End Sub

    <Fact>
    Public Sub XrefUnreferencedXref()
        RunOn(XrefHost, "XrefUnreferencedXref")
        Assert.Equal("2", Users3())
        ' C and D are attached but never inserted; C also shows that an overlay can be
        ' unreferenced.
        Assert.Equal("<moreinformation>./c.dwg,d.dwg</moreinformation>", Users4())
    End Sub

    <Fact>
    Public Sub XrefOverlayCount()
        RunOn(XrefHost, "XrefOverlayCount")
        Assert.Equal("2", Users3())
        ' Only the inserted overlays count, and this list gives full paths rather than source
        ' paths.
        Assert.Equal("<moreinformation>" & Full("b.dwg") & "," & Full("e.dwg") & "</moreinformation>", Users4())
    End Sub

    <Fact>
    Public Sub XrefNodeCount()
        RunOn(XrefHost, "XrefNodeCount")
        Assert.Equal("10", Users3())
    End Sub

    <Fact>
    Public Sub DynBlockCount()
        RunOn(WriteDrawing(NewFolder(), "dyn.dwg", "AC1027", "BLOCK Door DYNAMIC", "BLOCK Window UNITS 4 DYNAMIC", "BLOCK Wall", "BLOCK *U1 DYNAMIC"), "DynBlockCount")
        ' Three blocks are marked DYNAMIC, yet the count is 2.
        Assert.Equal("2", Users3())
    End Sub

    <Fact>
    Public Sub ImageNotFoundRefCount()
        RunOn(ImageHost, "ImageNotFoundRefCount")
        ' Scan, Photo and Spare2 point at files never written. The table lists all six
        ' definitions, and the handles are the model-space images from the fourth on, the
        ' references to Scan and Photo.
        Assert.Equal("3", Users3())
        Dim images As List(Of DBObject) = ModelSpace()
        Assert.Equal("<datatable>Image file name, Status, Full file name;logo.bmp,ok,logo.bmp;plan.bmp,ok,./plan.bmp;scan1.bmp,missing,./scans/scan1.bmp;" &
                     "photo.bmp,missing,photo.bmp;logo.bmp,ok,./logo.bmp;spare.bmp,missing,spare.bmp</datatable><handle>" & HandleList(images.Skip(3)) & "</handle>", Users4())
    End Sub

    <Fact>
    Public Sub ImageRefCount()
        RunOn(ImageHost, "ImageRefCount")
        ' Six image definitions, with the handles of all five image references.
        Assert.Equal("6", Users3())
        Assert.EndsWith("<handle>" & HandleList(ModelSpace()) & "</handle>", Users4())
        Using bmp As Bitmap = ReportedPicture()
            ' The sheet shows both the red logo and the blue plan.
            Assert.Equal(New Size(750, 1050), bmp.Size)
            Assert.True(Shows(bmp, Color.Red))
            Assert.True(Shows(bmp, Color.Blue))
        End Using
        ' The drawing stays usable after the command.
        AutoCADHost.Run("LAYOUTLIST")
        Assert.Equal("1", Users3())
    End Sub

    <Fact>
    Public Sub ImageAbsPathRefCount()
        RunOn(ImageHost, "ImageAbsPathRefCount")
        ' Logo, Photo and Spare2 name their files without ./, and only logo.bmp exists, so only it
        ' gets a full path. The handles are Logo's two references and Photo's one, since Spare2
        ' has none.
        Assert.Equal("3", Users3())
        Dim images As List(Of DBObject) = ModelSpace()
        Assert.Equal("<datatable>Image file name, Full file name;logo.bmp," & Path.Combine(ImageFolder, "logo.bmp") & ";photo.bmp,;spare.bmp,</datatable><handle>" &
                     HandleList({images(0), images(1), images(4)}) & "</handle>", Users4())
    End Sub

    <Fact>
    Public Sub ImageNotReferencedCount()
        RunOn(ImageHost, "ImageNotReferencedCount")
        Assert.Equal("2", Users3())
        ' Spare and Spare2 have no IMAGE. Spare, pointing at the existing logo.bmp, gets a full
        ' path.
        Assert.Equal("<datatable>Image file name, Full file name;logo.bmp," & Path.Combine(ImageFolder, "logo.bmp") & ";spare.bmp,</datatable>", Users4())
    End Sub

    <Fact>
    Public Sub ImageLookup()
        ' USERS4 is set in capitals and still finds Logo; the handles are its two references, the
        ' first two model-space entities.
        RunOn(ImageHost, "USERS4=LOGO", "ImageLookup")
        Assert.Equal("Ok", Users3())
        Assert.Equal("<handle>" & HandleList(ModelSpace().Take(2)) & "</handle>", Users4())
    End Sub
End Class
