Imports System.Drawing

''' <summary>
''' What the block commands rest on that runs without WPF: the block trees of a drawing with nested
''' blocks, filled as BlockTableRecTree.Add fills them, previews aside.
''' </summary>
Public Class BlockTests
    ''' <summary>
    ''' Each INSERT line naming two blocks places the first inside the second, as the expected shape
    ''' Frame(Plate(Bolt(Nut),Nut)) bears out. Plate gets two Bolt inserts so a child can be shown
    ''' listed once per parent, and Lone is neither parent nor child.
    ''' </summary>
    Private Shared ReadOnly Drawing As String = WriteDrawing(NewFolder(), "blocks.dwg", "AC1027",
        "BLOCK Nut", "BLOCK Bolt", "BLOCK Plate", "BLOCK Frame", "BLOCK Cart", "BLOCK Lone",
        "INSERT Nut Bolt", "INSERT Bolt Plate", "INSERT Bolt Plate", "INSERT Nut Plate", "INSERT Plate Frame", "INSERT Nut Cart",
        "INSERT Frame", "INSERT Frame", "INSERT Cart", "INSERT Lone")
    ''' <summary>
    ''' Each block gets its own color, so a pixel check tells which block's picture landed where.
    ''' </summary>
    Private Shared ReadOnly Colors As New Dictionary(Of String, Color) From {
        {"Nut", Color.Red}, {"Bolt", Color.Blue}, {"Plate", Color.Lime}, {"Frame", Color.Yellow}, {"Cart", Color.Magenta}, {"Lone", Color.Cyan}}

    Private Shared Function BuildTree() As BlockTableRecTree
        ' RunOn opens the drawing first, since GetNestedBtr reads the child lists from the active
        ' document.
        RunOn(Drawing)
        Dim tree As New BlockTableRecTree
        tree.mlistBlockRec = New List(Of BlockTabRecData)
        For Each block As KeyValuePair(Of String, Color) In Colors
            Dim data As New BlockTabRecData
            data.mstrBlockName = block.Key
            ' Nut's picture, at 100x80, is the largest; the others are 60x40, which the preview
            ' test relies on.
            data.mimgPreview = Picture(If(block.Key = "Nut", 100, 60), If(block.Key = "Nut", 80, 40), block.Value)
            data.mlstChild = tree.GetNestedBtr(block.Key).mlstChild
            tree.mlistBlockRec.Add(data)
        Next
        tree.Enumerate()
        tree.EvaluateNestingDepth()
        Return tree
    End Function

    ''' <summary>
    ''' Prints a node and its children recursively as Name(child,...). A leaf, whose list is
    ''' Nothing, prints as its name alone, so Bolt holding Nut gives Bolt(Nut).
    ''' </summary>
    Private Shared Function Shape(name As String, children As List(Of BlockTabRecCompact)) As String
        If children Is Nothing Then Return name
        Return name & "(" & String.Join(",", children.Select(Function(child) Shape(child.mstrBlockName, child.mlstChild))) & ")"
    End Function

    <Fact>
    Public Sub GetNestedBtrListsEachChildOncePerParent()
        RunOn(Drawing)
        ' A fresh tree is enough here: GetNestedBtr needs only the drawing opened by RunOn.
        Dim frame As BlockTabRecCompact = New BlockTableRecTree().GetNestedBtr("Frame")
        Assert.Equal("Frame(Plate(Bolt(Nut),Nut))", Shape(frame.mstrBlockName, frame.mlstChild))
    End Sub

    <Fact>
    Public Sub BlockDataNumbersNodesMeasuresDepthAndFillsTable()
        Dim tree As BlockTableRecTree = BuildTree()
        Dim frame As BlockTabRecData = tree.GetBtrNodeByName("Frame")
        ' Rows come out in pre-order as id:parent:note, with Frame as node 1 under parent 0. Nut
        ' appears twice, as 4 under Bolt and as 5 under Plate.
        Assert.Equal({"1:0:Frame", "2:1:Plate", "3:2:Bolt", "4:3:Nut", "5:2:Nut"},
                     frame.TreeToTable().Rows.Cast(Of Data.DataRow).Select(Function(row) row("nodeID") & ":" & row("parentNodeID") & ":" & row("nodeNote")))
        ' Depth counts levels below the block: Frame holds Plate, Bolt and Nut one under another,
        ' so 3.
        Assert.Equal(3, frame.mnNestingDepth)
        Assert.Equal(1, tree.GetBtrNodeByName("Bolt").mnNestingDepth)
        Assert.Equal(0, tree.GetBtrNodeByName("Lone").mnNestingDepth)
        ' A block without children yields no table at all rather than an empty one.
        Assert.Null(tree.GetBtrNodeByName("Lone").TreeToTable())
    End Sub

    <Fact>
    Public Sub IsChildOfSearchesEveryDepthBelowTheParent()
        Dim tree As BlockTableRecTree = BuildTree()
        Assert.True(tree.IsChildOf("Frame", "Nut"))
        ' The search runs downward only: Plate holds Bolt, not the other way round.
        Assert.False(tree.IsChildOf("Bolt", "Plate"))
        Assert.False(tree.IsChildOf("Nut", "Nut"))
        Assert.False(tree.IsChildOf("Unknown", "Nut"))
        ' Names are matched with case, so frame misses Frame.
        Assert.Null(tree.GetBtrNodeByName("frame"))
    End Sub

    <Fact>
    Public Sub NestedBlocksChartDrawsABlockOnlyInsideItsListedParent()
        Dim tree As BlockTableRecTree = BuildTree()
        Dim frameChart As Image = tree.GetNestedBlocksChart(New List(Of String) From {"Frame"})
        Dim cartChart As Image = tree.GetNestedBlocksChart(New List(Of String) From {"Cart"})
        Assert.True(Shows(frameChart, Color.Red))
        ' Cart holds Nut too, but Cart is not listed, so its magenta never appears.
        Assert.False(Shows(frameChart, Color.Magenta))
        ' Plate lies inside Frame already, so listing it adds nothing to the chart.
        Assert.Equal(frameChart.Size, tree.GetNestedBlocksChart(New List(Of String) From {"Plate", "Frame"}).Size)
        ' Separate roots sit side by side, so their widths add.
        Assert.Equal(frameChart.Width + cartChart.Width, tree.GetNestedBlocksChart(New List(Of String) From {"Frame", "Cart"}).Width)
        ' A list whose blocks have no children, or an empty list, gives Nothing instead of a
        ' picture.
        Assert.Null(tree.GetNestedBlocksChart(New List(Of String) From {"Lone"}))
        Assert.Null(tree.GetNestedBlocksChart(New List(Of String)))
    End Sub

    <Fact>
    Public Sub BlockPreviewStretchesEachPreviewToTheLargest()
        Dim tree As BlockTableRecTree = BuildTree()
        Dim preview As Bitmap = tree.GetBlockPreview(New List(Of String) From {"Nut", "Bolt"})
        Assert.Equal(New Size(440, 300), preview.Size)
        Assert.Equal(Color.Red.ToArgb(), preview.GetPixel(70, 120).ToArgb())
        Assert.Equal(Color.Blue.ToArgb(), preview.GetPixel(115, 275).ToArgb())
        ' An empty list still yields a 340x20 picture, unlike the chart.
        Assert.Equal(New Size(340, 20), tree.GetBlockPreview(New List(Of String)).Size)
    End Sub
End Class
