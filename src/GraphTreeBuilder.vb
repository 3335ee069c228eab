''' <summary>
''' Draws a node table as a tree picture. The table holds the columns nodeID, parentNodeID,
''' nodeDescription, nodeNote and thumbnail (the bytes of an encoded picture, or DBNull), as
''' XrefNode.TreeToTable and BlockTabRecData.TreeToTable write them. Each node is a box holding
''' its thumbnail, description and note; its children stand in a row below it, in table order,
''' each joined to it by a line.
''' </summary>
Public Class GraphTreeBuilder
    Private Const Margin As Integer = 20
    Private Const Padding As Integer = 6
    Private Const MinBoxWidth As Integer = 120

    Private ReadOnly mTable As System.Data.DataTable
    Private ReadOnly mFont As New System.Drawing.Font("verdana", 8)
    Private ReadOnly mLevelHeights As New List(Of Integer)

    Private Class TreeNode
        Public Text As String
        Public Thumbnail As System.Drawing.Image
        Public Children As New List(Of TreeNode)
        Public Box As System.Drawing.Rectangle
        Public SubtreeWidth As Integer
        Public ChildrenWidth As Integer
    End Class

    Public Sub New(table As System.Data.DataTable)
        mTable = table
    End Sub

    ''' <summary>
    ''' Draws the tree under the row whose nodeID is rootNodeId. A width or height of -1 makes the
    ''' picture as large as the tree needs. Returns a stream at position 0 holding the picture.
    ''' </summary>
    Public Function GenerateTree(width As Integer, height As Integer, rootNodeId As String, format As System.Drawing.Imaging.ImageFormat) As System.IO.Stream
        Dim root As TreeNode
        mLevelHeights.Clear()
        Using measureBmp As New System.Drawing.Bitmap(1, 1), measure As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(measureBmp)
            root = BuildNode(mTable.Select("nodeID = '" & rootNodeId & "'")(0), 0, measure)
        End Using
        Place(root, Margin, 0)

        If width <= 0 Then width = root.SubtreeWidth + 2 * Margin
        If height <= 0 Then height = LevelTop(mLevelHeights.Count) - Margin

        Dim stream As New System.IO.MemoryStream
        Using bmp As New System.Drawing.Bitmap(width, height), grp As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmp)
            grp.Clear(System.Drawing.Color.White)
            DrawNode(grp, root)
            bmp.Save(stream, format)
        End Using
        stream.Position = 0
        Return stream
    End Function

    Private Function BuildNode(row As System.Data.DataRow, depth As Integer, measure As System.Drawing.Graphics) As TreeNode
        Dim node As New TreeNode
        node.Text = row.Item("nodeDescription").ToString & vbLf & row.Item("nodeNote").ToString
        Dim thumbWidth As Integer = 0
        Dim thumbHeight As Integer = 0
        If Not IsDBNull(row.Item("thumbnail")) Then
            node.Thumbnail = System.Drawing.Image.FromStream(New System.IO.MemoryStream(CType(row.Item("thumbnail"), Byte())))
            thumbWidth = node.Thumbnail.Width
            thumbHeight = node.Thumbnail.Height + Padding
        End If

        Dim textSize As System.Drawing.Size = System.Drawing.Size.Ceiling(measure.MeasureString(node.Text, mFont))
        node.Box.Width = Math.Max(MinBoxWidth, Math.Max(thumbWidth, textSize.Width) + 2 * Padding)
        node.Box.Height = thumbHeight + textSize.Height + 2 * Padding
        If mLevelHeights.Count = depth Then mLevelHeights.Add(0)
        mLevelHeights(depth) = Math.Max(mLevelHeights(depth), node.Box.Height)

        node.ChildrenWidth = -Margin
        For Each childRow As System.Data.DataRow In mTable.Rows
            If childRow.Item("parentNodeID").ToString = row.Item("nodeID").ToString Then
                Dim child As TreeNode = BuildNode(childRow, depth + 1, measure)
                node.Children.Add(child)
                node.ChildrenWidth += child.SubtreeWidth + Margin
            End If
        Next
        node.SubtreeWidth = Math.Max(node.Box.Width, node.ChildrenWidth)
        Return node
    End Function

    Private Function LevelTop(depth As Integer) As Integer
        Return Margin + mLevelHeights.Take(depth).Sum() + depth * 2 * Margin
    End Function

    ''' <summary>Centers the node above the span of its subtree, whose left edge is left.</summary>
    Private Sub Place(node As TreeNode, left As Integer, depth As Integer)
        node.Box.X = left + (node.SubtreeWidth - node.Box.Width) \ 2
        node.Box.Y = LevelTop(depth)

        Dim childLeft As Integer = left + (node.SubtreeWidth - node.ChildrenWidth) \ 2
        For Each child As TreeNode In node.Children
            Place(child, childLeft, depth + 1)
            childLeft += child.SubtreeWidth + Margin
        Next
    End Sub

    Private Sub DrawNode(grp As System.Drawing.Graphics, node As TreeNode)
        Dim textBox As System.Drawing.Rectangle = node.Box
        If node.Thumbnail IsNot Nothing Then
            grp.DrawImage(node.Thumbnail, node.Box.X + (node.Box.Width - node.Thumbnail.Width) \ 2, node.Box.Y + Padding, node.Thumbnail.Width, node.Thumbnail.Height)
            textBox.Y += node.Thumbnail.Height + Padding
            textBox.Height -= node.Thumbnail.Height + Padding
        End If

        Dim textformat As New System.Drawing.StringFormat()
        textformat.Alignment = System.Drawing.StringAlignment.Center
        textformat.LineAlignment = System.Drawing.StringAlignment.Center
        grp.DrawString(node.Text, mFont, System.Drawing.Brushes.Black, textBox, textformat)
        grp.DrawRectangle(System.Drawing.Pens.Black, node.Box)

        For Each child As TreeNode In node.Children
            grp.DrawLine(System.Drawing.Pens.Black, node.Box.X + node.Box.Width \ 2, node.Box.Bottom, child.Box.X + child.Box.Width \ 2, child.Box.Y)
            DrawNode(grp, child)
        Next
    End Sub
End Class
