Imports System.Drawing
Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Writes drawing files into temporary folders and runs commands on them through the host.</summary>
Public Module Drawings
    ''' <summary>
    ''' Keeps the add-in to a single Load per test run, so its IExtensionApplication classes are
    ''' initialized once and later drawings reuse the collected commands.
    ''' </summary>
    Private mLoaded As Boolean

    Public Function NewFolder() As String
        ' A fresh folder per call keeps tests from reading each other's files.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "dotNetToolboxTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Public Function WriteDrawing(folder As String, name As String, ParamArray lines As String()) As String
        ' One text line per entry, such as BLOCK Door or INSERT Door; the full path returned is
        ' what RunOn opens.
        File.WriteAllLines(Path.Combine(folder, name), lines)
        Return Path.Combine(folder, name)
    End Function

    Public Function Picture(width As Integer, height As Integer, color As Color) As Bitmap
        ' A solid fill, so any pixel of it has exactly the given color.
        Dim bmp As New Bitmap(width, height)
        Using grp As Graphics = Graphics.FromImage(bmp)
            grp.Clear(color)
        End Using
        Return bmp
    End Function

    Public Sub WritePicture(folder As String, name As String, color As Color)
        Using bmp As Bitmap = Picture(40, 30, color)
            bmp.Save(Path.Combine(folder, name), Imaging.ImageFormat.Bmp)
        End Using
    End Sub

    ''' <summary>Opens the drawing as the host does, then runs each argument as the host does.</summary>
    Public Sub RunOn(drawing As String, ParamArray args As String())
        ' Open comes before Load, the order Main uses.
        AutoCADHost.Open(drawing)
        If Not mLoaded Then AutoCADHost.Load(GetType(dotNetToolboxCommands).Assembly.Location)
        mLoaded = True
        For Each arg As String In args
            ' Run's report is dropped; tests read USERS3 and USERS4 instead.
            AutoCADHost.Run(arg)
        Next
    End Sub

    Public Function Users3() As String
        Return Application.GetSystemVariable("USERS3")
    End Function

    Public Function Users4() As String
        Return Application.GetSystemVariable("USERS4")
    End Function

    ''' <summary>The picture named by the <imagepath> tag of USERS4.</summary>
    Public Function ReportedPicture() As Bitmap
        Dim tagged As String = Users4()
        ' Start is the index just past the opening tag; the length runs from there to the closing
        ' tag.
        Dim start As Integer = tagged.IndexOf("<imagepath>") + "<imagepath>".Length
        Return New Bitmap(tagged.Substring(start, tagged.IndexOf("</imagepath>") - start))
    End Function

    ''' <summary>True when some pixel of the picture has the color, give or take what GIF encoding changes.</summary>
    Public Function Shows(bmp As Bitmap, color As Color) As Boolean
        For x As Integer = 0 To bmp.Width - 1
            For y As Integer = 0 To bmp.Height - 1
                Dim pixel As Color = bmp.GetPixel(x, y)
                ' Sums the differences of the three channels and ignores alpha. A pixel of 250,5,3
                ' against pure red gives 5+5+3 = 13, which is under 24, so it counts.
                If Math.Abs(CInt(pixel.R) - color.R) + Math.Abs(CInt(pixel.G) - color.G) + Math.Abs(CInt(pixel.B) - color.B) < 24 Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>The entities of the active drawing's model space.</summary>
    Public Function ModelSpace() As List(Of DBObject)
        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database
        Dim entities As New List(Of DBObject)
        ' Reads only, and the transaction is disposed without a commit.
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            For Each id As ObjectId In CType(tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForRead), BlockTableRecord)
                entities.Add(tr.GetObject(id, OpenMode.ForRead))
            Next
        End Using
        Return entities
    End Function

    Public Function HandleList(entities As IEnumerable(Of DBObject)) As String
        ' Comma-joined handles in the order given, matching the handle lists the commands put in
        ' USERS4.
        Return String.Join(",", entities.Select(Function(ent) ent.Handle.ToString()))
    End Function

    ''' <summary>An empty table with the columns that the tree builders write.</summary>
    Public Function NodeTable() As Data.DataTable
        Dim table As New Data.DataTable
        For Each column As String In {"nodeID", "parentNodeID", "nodeDescription", "nodeNote"}
            table.Columns.Add(column, GetType(String))
        Next
        ' Thumbnails are raw image bytes, or DBNull for a node drawn as text only.
        table.Columns.Add("thumbnail", GetType(Byte()))
        Return table
    End Function
End Module
