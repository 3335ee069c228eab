Imports System.Drawing
Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>The rules of the xref tree, the version check, the "not found" branches and GraphTreeBuilder.</summary>
Public Class XrefTreeTests
    ''' <summary>
    ''' Builds a detached node whose full name is /full/ plus the path. A positive count stores one
    ''' null ObjectId as its single reference, and zero leaves mrefIds as Nothing.
    ''' </summary>
    Private Shared Function Node(path As String, status As XrefStatus, references As Integer, Optional overlay As Boolean = False) As XrefNode
        Dim xref As New XrefNode
        xref.mstrFullFileName = "/full/" & path
        xref.mbtrData = New XrefBTRData
        xref.mbtrData.mstrPath = path
        xref.mbtrData.mxrefStatus = status
        xref.mbtrData.mbOverlay = overlay
        If references > 0 Then xref.mbtrData.mrefIds = New ObjectIdCollection From {ObjectId.Null}
        Return xref
    End Function

    <Fact>
    Public Sub EnumerateNumbersInPreOrderAndCountsLevels()
        Using tree As New XrefTree("host")
            Dim a As XrefNode = Node("a.dwg", XrefStatus.Resolved, 1)
            tree.rootNode.AddNewNode(a)
            a.AddNewNode(Node("a1.dwg", XrefStatus.Resolved, 1))
            tree.rootNode.AddNewNode(Node("b.dwg", XrefStatus.Resolved, 1))
            ' Enumerate numbers the nodes in pre-order, so a's child a1 comes before the sibling
            ' b.
            tree.Enumerate()

            Dim table As Data.DataTable = NodeTable()
            ' The root row carries the name given to the constructor, host.
            tree.rootNode.TreeToTable(table)
            Assert.Equal({"1:0:host", "2:1:a.dwg", "3:2:a1.dwg", "4:1:b.dwg"},
                         table.Rows.Cast(Of Data.DataRow).Select(Function(row) row("nodeID") & ":" & row("parentNodeID") & ":" & row("nodeDescription")))
            ' Depth counts from the root at 0, so a1 under a is 2.
            Assert.Equal(2, tree.rootNode.GetXrefNodeByName("/full/a1.dwg").mnNestingDepth)
            Assert.Equal(1, tree.rootNode.GetXrefNodeByName("/full/b.dwg").mnNestingDepth)
            Assert.Equal(3, tree.GetXrefNodeCount())
            ' The deepest node has depth 2, yet the level count is 3, with the root's level
            ' included.
            Assert.Equal(3, tree.GetNestingLevel())
            ' Keys are full names, in the same pre-order.
            Assert.Equal({"/full/a.dwg", "/full/a1.dwg", "/full/b.dwg"}, tree.GetXrefList().Select(Function(pair) pair.Key))
        End Using
    End Sub

    <Fact>
    Public Sub ListsSortXrefsByPathStatusReferencesAndOverlay()
        Using tree As New XrefTree("host")
            Dim a As XrefNode = Node("a.dwg", XrefStatus.Resolved, 1)
            tree.rootNode.AddNewNode(a)
            a.AddNewNode(Node("n.dwg", XrefStatus.Resolved, 1, True))
            tree.rootNode.AddNewNode(Node("./r.dwg", XrefStatus.Resolved, 0))
            tree.rootNode.AddNewNode(Node("./u.dwg", XrefStatus.Unresolved, 1))
            tree.rootNode.AddNewNode(Node("/abs/f.dwg", XrefStatus.FileNotFound, 0, True))
            tree.rootNode.AddNewNode(Node("./o.dwg", XrefStatus.Resolved, 1, True))
            tree.rootNode.AddNewNode(Node("./o2.dwg", XrefStatus.Unreferenced, 0, True))
            Dim empty As XrefNode = Node("./e.dwg", XrefStatus.Resolved, 0)
            ' An empty collection, unlike Nothing, is checked separately and still counts as
            ' unreferenced.
            empty.mbtrData.mrefIds = New ObjectIdCollection
            tree.rootNode.AddNewNode(empty)

            ' Paths without a leading ./ are listed, the nested n included.
            Assert.Equal({"a.dwg", "n.dwg", "/abs/f.dwg"}, tree.GetAbsolutePaths())
            ' FileNotFound is reported alongside Unresolved.
            Assert.Equal({"./u.dwg", "/abs/f.dwg"}, tree.GetUnresolvedXref())
            ' Resolved xrefs without references and those marked Unreferenced are listed, but f,
            ' with no references yet not found, is not.
            Assert.Equal({"./r.dwg", "./o2.dwg", "./e.dwg"}, tree.GetUnreferencedXref())
            ' Only o is listed, by full name: n is nested, f is missing and o2 is unreferenced,
            ' though all three are overlays.
            Assert.Equal({"/full/./o.dwg"}, tree.GetOverlayXref())
        End Using
    End Sub

    <Fact>
    Public Sub FindIgnoresCaseWhereGetXrefNodeByNameDoesNot()
        Using tree As New XrefTree("host")
            Dim a As XrefNode = Node("a.dwg", XrefStatus.Resolved, 1)
            tree.rootNode.AddNewNode(a)
            Dim found As XrefNode = Nothing
            Assert.True(tree.Find("/FULL/A.DWG", found))
            Assert.Same(a, found)
            ' GetXrefNodeByName compares with case, so the capitalised name misses.
            Assert.Null(tree.rootNode.GetXrefNodeByName("/FULL/A.DWG"))
            Assert.False(tree.Find("/full/b.dwg", found))
        End Using
    End Sub

    <Fact>
    Public Sub DwgVersionNamesUnknownTagsAndFailsOnShortFiles()
        Dim folder As String = NewFolder()
        ' An early tag gets the Prior label rather than an error.
        RunOn(WriteDrawing(folder, "old.dwg", "AC1009"), "DWGVERSION")
        Assert.Equal("Prior AutoCAD R14", Users3())
        RunOn(WriteDrawing(folder, "recent.dwg", "AC1032"), "DWGVERSION")
        Assert.Equal("AutoCAD 2018", Users3())
        ' A file too short to hold a whole tag fails: USERS3 gets Error processing and USERS4 the
        ' exception text.
        RunOn(WriteDrawing(folder, "short.dwg", "AC10"), "DWGVERSION")
        Assert.Equal("Error processing", Users3())
        Assert.Contains("ArgumentOutOfRangeException", Users4())
    End Sub

    <Fact>
    Public Sub XrefScanReadsFilesOthersHoldAndRetriesAFailedScan()
        Dim folder As String = NewFolder()
        Dim xref As String = WriteDrawing(folder, "a.dwg", "AC1027")
        ' Another program reading the xref does not stop the scan.
        Using reader As New FileStream(xref, FileMode.Open, FileAccess.Read, FileShare.Read)
            RunOn(WriteDrawing(folder, "host.dwg", "AC1027", "XREF A a.dwg", "INSERT A"), "XrefNodeCount")
            Assert.Equal("1", Users3())
        End Using
        ' A scan that failed while another program held the xref is done again once it is free.
        Dim other As String = WriteDrawing(folder, "other.dwg", "AC1027", "XREF A a.dwg", "INSERT A")
        ' FileShare.None blocks every other open, so this scan fails.
        Using writer As New FileStream(xref, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            RunOn(other, "XrefNodeCount")
        End Using
        ' The same drawing scanned again once the file is free gives the count, so a failed scan
        ' is not kept.
        RunOn(other, "XrefNodeCount")
        Assert.Equal("1", Users3())
    End Sub

    <Fact>
    Public Sub CommandsReportWhatIsNotFound()
        Dim folder As String = NewFolder()
        Dim drawing As String = WriteDrawing(folder, "plain.dwg", "AC1027", "PROPERTY Client Acme", "IMAGEDEF Logo logo.bmp", "IMAGE Logo")
        ' Each command reports a not-found case in USERS3 rather than failing.
        RunOn(drawing, "USERS4=Owner", "GETDWGPROPERTY")
        Assert.Equal("Missing Owner key", Users3())
        RunOn(drawing, "USERS4=scan", "ImageLookup")
        Assert.Equal("Not found", Users3())
        Assert.Equal("<handle></handle>", Users4())
        ' The drawing has no xrefs, so both xref commands take their empty branches.
        RunOn(drawing, "XrefGraph")
        Assert.Equal("no xrefs", Users3())
        RunOn(drawing, "XrefNestingDepth")
        Assert.Equal("No nested xref", Users3())
        ' With the open drawing's file gone, the command is run without reopening and reports
        ' Error processing.
        File.Delete(drawing)
        AutoCADHost.Run("GETDWGSIZE")
        Assert.Equal("Error processing", Users3())
    End Sub

    <Fact>
    Public Sub GraphTreeBuilderDrawsEveryNodeWithItsThumbnail()
        Dim table As Data.DataTable = NodeTable()
        Dim colors As Color() = {Color.Red, Color.Lime, Color.Blue, Color.Yellow}
        ' Node 1 is the root, with 2 and 4 beneath it and 3 beneath 2. Each row takes the color at
        ' the current row count, so row n gets colors(n-1).
        For Each row As String() In {({"1", "0"}), ({"2", "1"}), ({"3", "2"}), ({"4", "1"})}
            Using bmp As Bitmap = Picture(30, 20, colors(table.Rows.Count)), ms As New MemoryStream
                ' GIF encoding may shift colors slightly, which Shows allows for.
                bmp.Save(ms, Imaging.ImageFormat.Gif)
                table.Rows.Add(row(0), row(1), "node " & row(0), "note", ms.ToArray())
            End Using
        Next
        ' Node 5 under 4 has no thumbnail and is drawn as text only.
        table.Rows.Add("5", "4", "text only", "note", DBNull.Value)

        ' The third argument names the node the picture starts from, here the root.
        Using bmp As New Bitmap(New GraphTreeBuilder(table).GenerateTree(-1, -1, "1", Imaging.ImageFormat.Png))
            For Each color As Color In colors
                Assert.True(Shows(bmp, color), color.Name)
            Next
            ' A subtree is drawn alone; the text-only child of node 4 adds a row below it.
            Using leaf As New Bitmap(New GraphTreeBuilder(table).GenerateTree(-1, -1, "3", Imaging.ImageFormat.Png)),
                  withChild As New Bitmap(New GraphTreeBuilder(table).GenerateTree(-1, -1, "4", Imaging.ImageFormat.Png))
                Assert.False(Shows(leaf, Color.Red))
                Assert.True(withChild.Height > leaf.Height)
            End Using
        End Using
    End Sub
End Class
