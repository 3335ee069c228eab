' Defines AutoCAD commands that inspect the active drawing and report results through the USERS3
' system variable (a count or short value) and USERS4 (extra text wrapped in tags such as
' moreinformation, datatable, imagepath and handle). The xref commands share one cached XrefTree
' that GlobalBuildTree builds by calling processXref recursively: each loaded drawing adds an
' XrefNode under the node of the drawing that attaches it, and query methods then walk that tree.
' The block commands share a cached BlockTableRecTree built by BuildBtrTree, whose BlockTabRecData
' entries hold reference counts, previews and BlockTabRecCompact trees of nested blocks. The
' raster image commands gather image definitions and IMAGE entities afresh on each call through
' GetRasterImageData. Charts are drawn with System.Drawing, and some are laid out by
' GraphTreeBuilder from a DataTable; each is saved as a BMP file under ROAMABLEROOTPREFIX with a
' tick-based name.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports acApp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.EditorInput

''' <summary>
''' Holds both instance commands and Shared commands; the Shared fields gxrTree and gbtrTree keep
''' built trees between command calls, and each is keyed by the name of the document it was built
''' from.
''' </summary>
Public Class dotNetToolboxCommands
    ''' <summary>
    ''' Facts about one xref, read from the host drawing's block table record: record id, stored
    ''' path, resolve status, attach and overlay flags, and the block references that insert it.
    ''' </summary>
    Public Class XrefBTRData
        Public mbtrId As ObjectId
        Public mstrPath As String
        ''' <summary>
        ''' Not set in the constructor, so it keeps the enum's zero value until processXref assigns
        ''' the status read from the xref graph.
        ''' </summary>
        Public mxrefStatus As XrefStatus
        Public mbAttachment As Boolean
        Public mbOverlay As Boolean
        ''' <summary>
        ''' Nothing when the block record could not be read; AddPathIfNotReferenced treats Nothing
        ''' the same as an empty collection, and cmdXRefGraphMethod skips it.
        ''' </summary>
        Public mrefIds As ObjectIdCollection


        ''' <summary>
        ''' Starts with an empty path and a null record id, so code reading mstrPath can compare it
        ''' with "" instead of checking for Nothing.
        ''' </summary>
        Sub New()
            mstrPath = ""
            mbtrId = ObjectId.Null
            mrefIds = Nothing
            mbAttachment = False
            mbOverlay = False
        End Sub
    End Class

    ''' <summary>
    ''' One drawing in the xref tree: the root is the host drawing and each child is a drawing
    ''' attached by its parent. The full file name is the key used by Find and GetXrefNodeByName,
    ''' and the parent link exists only so TreeToTable can write the parent id of each row.
    ''' </summary>
    Public Class XrefNode
        Implements IDisposable

        ''' <summary>
        ''' Stays -1 until Enumerate numbers the tree; TreeToTable writes it as nodeID, so Enumerate
        ''' has to run before any table is built.
        ''' </summary>
        Private miNodeId As Integer
        Public mstrFullFileName As String
        Public mstrBTRpath As String 'There can be Xrefs not attached to a BTR in the current drawing (old drawing, not purged)
        ''' <summary>
        ''' Only AddNewNode assigns it, so Nothing marks the root, which TreeToTable writes with
        ''' parent id 0.
        ''' </summary>
        Private mxfParentNode As XrefNode
        ''' <summary>
        ''' Nothing until the first child is added; every walker tests for Nothing rather than for
        ''' an empty list.
        ''' </summary>
        Public mxfChildNode As List(Of XrefNode)
        Public mbmpThumbnail As System.Drawing.Bitmap
        Public mbtrData As XrefBTRData
        ''' <summary>
        ''' Set by Enumerate: 0 for the root, 1 for the xrefs the host attaches directly, 2 for the
        ''' xrefs those attach, and so on.
        ''' </summary>
        Public mnNestingDepth As Integer

        Sub New()
            miNodeId = -1
            mstrFullFileName = ""
            mstrBTRpath = ""
            mxfParentNode = Nothing
            mxfChildNode = Nothing
            mbmpThumbnail = Nothing
            mnNestingDepth = 0
        End Sub

        ''' <summary>
        ''' Creates the child list on first use and links the child back to this node. Duplicates
        ''' are not checked, so a drawing attached twice ends up as two separate child nodes.
        ''' </summary>
        Public Sub AddNewNode(ByVal newNode As XrefNode)
            If mxfChildNode Is Nothing Then
                mxfChildNode = New List(Of XrefNode)
            End If

            newNode.mxfParentNode = Me
            mxfChildNode.Add(newNode)
        End Sub

        ''' <summary>
        ''' Depth-first search that tests this node before its children and stops at the first
        ''' match; the name compare ignores case. nodeFound is written only on a match, so on
        ''' failure it keeps whatever value the caller passed in.
        ''' </summary>
        Public Function Find(ByVal strFileName As String, ByRef nodeFound As XrefNode) As Boolean
            If String.Compare(strFileName, mstrFullFileName, True) = 0 Then
                nodeFound = Me
                Return True
            End If

            'we start with a base node
            If mxfChildNode Is Nothing Then Return False

            ' Children are searched in the order they were added, so when the same file sits in
            ' two branches the one added first is returned.
            For Each nodeItem As XrefNode In mxfChildNode
                If nodeItem.Find(strFileName, nodeFound) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Numbers the subtree in pre-order: this node takes iIndex, its children take the
        ''' following ids, and the next free id is returned. Example starting at 1 with a root whose
        ''' children are A (which has child A1) and B: root=1 depth 0, A=2 depth 1, A1=3 depth 2,
        ''' B=4 depth 1, and 5 is returned.
        ''' </summary>
        Public Function Enumerate(ByVal iIndex As Integer, ByVal nDepth As Integer) As Integer
            miNodeId = iIndex
            mnNestingDepth = nDepth
            iIndex += 1

            If Not mxfChildNode Is Nothing Then
                For Each itemNode As XrefNode In mxfChildNode
                    ' Each child's return value feeds the next sibling, which keeps ids unique and
                    ' consecutive across the whole subtree.
                    iIndex = itemNode.Enumerate(iIndex, nDepth + 1)
                Next
            End If

            Return iIndex
        End Function

        ''' <summary>
        ''' Adds one per node in the subtree, so the result is the starting value plus the node
        ''' count. XrefTree calls it with 0: a root with three descendants returns 4.
        ''' </summary>
        Public Function AddXrefCount(ByRef iIndex As Integer) As Integer
            iIndex += 1

            If Not mxfChildNode Is Nothing Then
                For Each itemNode As XrefNode In mxfChildNode
                    iIndex = itemNode.AddXrefCount(iIndex)
                Next
            End If

            Return iIndex
        End Function

        ''' <summary>
        ''' Records in maxLevel the deepest level seen, with this node at nPreviousLevel + 1. Called
        ''' on the root with 0: a lone root yields 1, a root with direct xrefs yields 2, and the
        ''' chain root, A, A1 yields 3.
        ''' </summary>
        Public Sub GetNestingDepth(ByVal nPreviousLevel As Integer, ByRef maxLevel As Integer)
            Dim nCurrentLevel = nPreviousLevel + 1
            If nCurrentLevel > maxLevel Then maxLevel = nCurrentLevel

            If Not mxfChildNode Is Nothing Then
                For Each itemNode As XrefNode In mxfChildNode
                    itemNode.GetNestingDepth(nCurrentLevel, maxLevel)
                Next
            End If

        End Sub

        ''' <summary>
        ''' Collects, in pre-order, the stored xref paths that do not start with "."; a path such as
        ''' ".\sub\a.dwg" counts as relative and is skipped. The root never has mbtrData, so it is
        ''' never listed.
        ''' </summary>
        Public Sub AddPathIfAbsolute(ByRef lstPath As List(Of String))
            If Not mbtrData Is Nothing Then
                ' The empty test comes first because Substring(0, 1) throws on an empty string.
                If Not mbtrData.mstrPath.Equals("") Then
                    If mbtrData.mstrPath.Substring(0, 1) <> "." Then
                        lstPath.Add(mbtrData.mstrPath)
                    End If
                End If
            End If

            If Not mxfChildNode Is Nothing Then
                For Each itemNode As XrefNode In mxfChildNode
                    itemNode.AddPathIfAbsolute(lstPath)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Lists in pre-order the stored paths whose status is Unresolved or FileNotFound. The leaf
        ''' nodes processXref creates for missing files carry FileNotFound, so they all land here as
        ''' long as their path is not empty.
        ''' </summary>
        Public Sub AddPathIfNotResolved(ByRef lstPath As List(Of String))
            If Not mbtrData Is Nothing Then
                If mbtrData.mxrefStatus = XrefStatus.Unresolved Or mbtrData.mxrefStatus = XrefStatus.FileNotFound Then
                    If Not mbtrData.mstrPath.Equals("") Then
                        lstPath.Add(mbtrData.mstrPath)
                    End If
                End If
            End If

            If Not mxfChildNode Is Nothing Then
                For Each itemNode As XrefNode In mxfChildNode
                    itemNode.AddPathIfNotResolved(lstPath)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Lists in pre-order the stored paths of xrefs that are neither Unresolved nor
        ''' FileNotFound and that no block reference inserts, meaning mrefIds is Nothing or empty.
        ''' </summary>
        Public Sub AddPathIfNotReferenced(ByRef lstPath As List(Of String))
            If Not mbtrData Is Nothing Then
                If mbtrData.mxrefStatus <> XrefStatus.Unresolved And mbtrData.mxrefStatus <> XrefStatus.FileNotFound Then
                    If Not mbtrData.mstrPath.Equals("") Then
                        If mbtrData.mrefIds Is Nothing Then
                            lstPath.Add(mbtrData.mstrPath)
                        Else
                            If mbtrData.mrefIds.Count = 0 Then
                                lstPath.Add(mbtrData.mstrPath)
                            End If
                        End If
                    End If
                End If
            End If

            If Not mxfChildNode Is Nothing Then
                For Each itemNode As XrefNode In mxfChildNode
                    itemNode.AddPathIfNotReferenced(lstPath)
                Next
            End If
        End Sub


        ''' <summary>
        ''' Writes one row per node in pre-order, so every parent row precedes its children's rows.
        ''' The column names must match those DrawXrefTree creates, and the ids come from Enumerate.
        ''' </summary>
        Public Sub TreeToTable(ByRef dt As System.Data.DataTable)
            Dim dataRowItem As System.Data.DataRow

            dataRowItem = dt.NewRow()
            dataRowItem.Item("nodeID") = miNodeId.ToString
            If mxfParentNode Is Nothing Then
                ' The integer 0 is stored through the string column as "0", the parent id the
                ' chart's root row expects.
                dataRowItem.Item("parentNodeID") = 0
            Else
                dataRowItem.Item("parentNodeID") = mxfParentNode.miNodeId.ToString
            End If
            ' The description shows only the file name, while the note keeps the full path.
            dataRowItem.Item("nodeDescription") = System.IO.Path.GetFileName(mstrFullFileName)
            dataRowItem.Item("nodeNote") = mstrFullFileName


            ' The thumbnail is stored as GIF bytes in the byte-array column; ToArray copies the
            ' bytes out before the Using block disposes the stream.
            If Not mbmpThumbnail Is Nothing Then
                Using ms As New System.IO.MemoryStream
                    mbmpThumbnail.Save(ms, System.Drawing.Imaging.ImageFormat.Gif)
                    dataRowItem.Item("thumbnail") = ms.ToArray()
                End Using
            End If

            dt.Rows.Add(dataRowItem)

            If Not mxfChildNode Is Nothing Then
                For Each itemNode As XrefNode In mxfChildNode
                    itemNode.TreeToTable(dt)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Appends a pair of full file name and stored path for this node and then for its subtree
        ''' in pre-order; the path is "" when the node has no xref data.
        ''' </summary>
        Public Sub TreeToList(ByRef lstXref As List(Of KeyValuePair(Of String, String)))
            Dim strXref As String = mstrFullFileName
            Dim strPath As String = ""
            If Not mbtrData Is Nothing Then strPath = mbtrData.mstrPath

            lstXref.Add(New KeyValuePair(Of String, String)(strXref, strPath))
            If Not mxfChildNode Is Nothing Then
                For Each itemNode As XrefNode In mxfChildNode
                    itemNode.TreeToList(lstXref)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Same walk as Find, but the compare is exact and case-sensitive, and the result is
        ''' returned directly, Nothing when no node matches. A name differing only in case is found
        ''' by Find but not here.
        ''' </summary>
        Public Function GetXrefNodeByName(ByVal strFileName As String) As XrefNode
            If strFileName = mstrFullFileName Then Return Me

            If Not mxfChildNode Is Nothing Then
                For Each nodeItem As XrefNode In mxfChildNode
                    Dim nodeRet As XrefNode = nodeItem.GetXrefNodeByName(strFileName)
                    If Not nodeRet Is Nothing Then Return nodeRet
                Next
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Disposes children before clearing the list, so the whole subtree's thumbnails are
        ''' released, then this node's own bitmap; the xref data objects are left as they are.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Not mxfChildNode Is Nothing Then
                For Each xrefNodeItem As XrefNode In mxfChildNode
                    xrefNodeItem.Dispose()
                Next

                mxfChildNode.Clear()
                mxfChildNode = Nothing
            End If

            If Not mbmpThumbnail Is Nothing Then
                mbmpThumbnail.Dispose()
                mbmpThumbnail = Nothing
            End If
        End Sub
    End Class ' XrefNode(serves also as cached information)

    ' XrefTree class
    Public Class XrefTree
        Implements IDisposable

        ''' <summary>
        ''' Created by the constructor and set to Nothing by Dispose; Find, GetXrefNodeCount and the
        ''' path and overlay lists read it without a check.
        ''' </summary>
        Public rootNode As XrefNode

        ''' <summary>
        ''' The root carries the host's file name, which GlobalBuildTree compares with the active
        ''' document's name to decide whether this cached tree still applies.
        ''' </summary>
        Public Sub New(strFileName As String)
            rootNode = New XrefNode
            rootNode.mstrFullFileName = strFileName
        End Sub

        Public Function Find(ByVal strFileName As String, ByRef nodeFound As XrefNode) As Boolean
            Return rootNode.Find(strFileName, nodeFound)
        End Function

        ''' <summary>
        ''' Starts numbering at 1 with depth 0, so the root's id is 1, the value DrawXrefTree passes
        ''' as "1" when rendering.
        ''' </summary>
        Public Sub Enumerate()
            If rootNode Is Nothing Then
                Return
            End If

            rootNode.Enumerate(1, 0)
        End Sub

        ''' <summary>
        ''' Subtracts one for the root, so the result counts every node below it, nested xrefs and
        ''' missing-file nodes included; a tree holding only the root gives 0.
        ''' </summary>
        Public Function GetXrefNodeCount() As Integer
            Return rootNode.AddXrefCount(0) - 1
        End Function

        ''' <summary>
        ''' Builds a table with the five columns that TreeToTable fills, adds one row per node,
        ''' hands the table to GraphTreeBuilder and saves the resulting image as a BMP at
        ''' strFileName. Node ids must already be set by Enumerate.
        ''' </summary>
        Public Sub DrawXrefTree(strFileName As String)
            ' Create a new DataTable.
            If rootNode Is Nothing Then
                Return
            End If

            Dim tableXref As New System.Data.DataTable("TableName")

            ' Declare Columns of its DataColumnCollection.
            Dim columnID As New System.Data.DataColumn("nodeID")
            ' Each column type is resolved from its type name: ids, descriptions and notes are
            ' strings, the thumbnail is a byte array.
            columnID.DataType = System.Type.GetType("System.String")
            Dim columnParentID As New System.Data.DataColumn("parentNodeID")
            columnParentID.DataType = System.Type.GetType("System.String")
            Dim columnDescription As New System.Data.DataColumn("nodeDescription")
            columnDescription.DataType = System.Type.GetType("System.String")
            Dim columnNote As New System.Data.DataColumn("nodeNote")
            columnNote.DataType = System.Type.GetType("System.String")
            Dim columnThumb As New System.Data.DataColumn("thumbnail")
            columnThumb.DataType = System.Type.GetType("System.Byte[]")

            tableXref.Columns.Add(columnID)
            tableXref.Columns.Add(columnParentID)
            tableXref.Columns.Add(columnDescription)
            tableXref.Columns.Add(columnNote)
            tableXref.Columns.Add(columnThumb)

            ' Rows come out in pre-order, so each parent row appears before any row that names it
            ' as parent.
            rootNode.TreeToTable(tableXref)

            Dim tree As New GraphTreeBuilder(tableXref)
            ' The stream from GenerateTree is decoded into an Image and then written to disk as a
            ' bitmap; "1" is the root's id as set by Enumerate.
            Dim img As System.Drawing.Image = System.Drawing.Image.FromStream(tree.GenerateTree(-1, -1, "1", System.Drawing.Imaging.ImageFormat.Bmp))
            img.Save(strFileName, System.Drawing.Imaging.ImageFormat.Bmp)
        End Sub

        ''' <summary>
        ''' Returns the deepest level with the root counted as 1, or 0 when there is no root;
        ''' cmdXRefNestingDepthMethod subtracts one to get the xref depth.
        ''' </summary>
        Public Function GetNestingLevel() As Integer
            Dim nLevel As Integer = 0
            Dim nMax As Integer = 0

            If Not rootNode Is Nothing Then
                rootNode.GetNestingDepth(nLevel, nMax)
            End If

            Return nMax
        End Function

        Public Function GetAbsolutePaths() As List(Of String)
            Dim retList As New List(Of String)
            ' The list is filled in pre-order, so paths appear in the same order as the tree.
            rootNode.AddPathIfAbsolute(retList)
            Return retList
        End Function

        Public Function GetUnresolvedXref() As List(Of String)
            Dim retList As New List(Of String)
            rootNode.AddPathIfNotResolved(retList)
            Return retList
        End Function

        Public Function GetUnreferencedXref() As List(Of String)
            Dim retList As New List(Of String)
            rootNode.AddPathIfNotReferenced(retList)
            Return retList
        End Function

        ''' <summary>
        ''' Unlike the other lists, looks only at the root's direct children. A child is listed by
        ''' its full file name when its overlay flag is set and its status is neither FileNotFound
        ''' nor Unreferenced.
        ''' </summary>
        Public Function GetOverlayXref() As List(Of String)
            Dim retList As New List(Of String)
            If Not rootNode.mxfChildNode Is Nothing Then
                For Each xrefItem As XrefNode In rootNode.mxfChildNode
                    ' processXref assigns mbtrData to every child node it adds, so each direct
                    ' child has data to read here.
                    If Not xrefItem.mbtrData.mxrefStatus = XrefStatus.FileNotFound And Not xrefItem.mbtrData.mxrefStatus = XrefStatus.Unreferenced Then
                        If xrefItem.mbtrData.mbOverlay Then retList.Add(xrefItem.mstrFullFileName)
                    End If
                Next
            End If
            Return retList
        End Function

        ''' <summary>
        ''' Starts from the root's children so the host drawing is not listed; each child
        ''' contributes itself and then its subtree in pre-order.
        ''' </summary>
        Public Function GetXrefList() As List(Of KeyValuePair(Of String, String))
            Dim lstXrefs As New List(Of KeyValuePair(Of String, String))

            If Not rootNode Is Nothing Then
                If Not rootNode.mxfChildNode Is Nothing Then
                    For Each xrefItem As XrefNode In rootNode.mxfChildNode
                        xrefItem.TreeToList(lstXrefs)
                    Next
                End If
            End If

            Return lstXrefs
        End Function

        ''' <summary>
        ''' Disposing the root disposes every node and thumbnail; rootNode is then Nothing, which
        ''' Enumerate, DrawXrefTree, GetNestingLevel and GetXrefList test for.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Not rootNode Is Nothing Then
                rootNode.Dispose()
                rootNode = Nothing
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Light node of a block nesting tree: block name, ids for a chart table, and the blocks
    ''' referenced directly inside it, as built by GetNestedBtr. The parent id is written by the
    ''' parent during Enumerate.
    ''' </summary>
    Public Class BlockTabRecCompact
        Public mstrBlockName As String
        Public mnNodeId As Integer
        Public mnParentNodeId As Integer
        ''' <summary>
        ''' Nothing for a block that holds no block reference, which marks a leaf for every walker
        ''' below.
        ''' </summary>
        Public mlstChild As List(Of BlockTabRecCompact)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Returns the deepest depth in this subtree, with this node at nCurrentDepth. Called with
        ''' 1 on a node whose child has a child: the child reports 2, the grandchild 3, so 3 is
        ''' returned.
        ''' </summary>
        Public Function GetNestingDepth(nCurrentDepth As Integer) As Integer
            If mlstChild Is Nothing Then Return nCurrentDepth

            Dim nMaxDepth As Integer = nCurrentDepth
            For Each childNode As BlockTabRecCompact In mlstChild
                Dim nChildDepth As Integer = childNode.GetNestingDepth(nCurrentDepth + 1)
                If nChildDepth > nMaxDepth Then nMaxDepth = nChildDepth
            Next

            Return nMaxDepth
        End Function

        ''' <summary>
        ''' Numbers the subtree in pre-order like XrefNode.Enumerate and returns the next free id;
        ''' each child receives this node's id as parent once its own subtree is numbered.
        ''' </summary>
        Public Function Enumerate(nIndex As Integer) As Integer
            mnNodeId = nIndex
            Dim nNextIndex As Integer = nIndex + 1

            If Not mlstChild Is Nothing Then
                For Each childNode As BlockTabRecCompact In mlstChild
                    nNextIndex = childNode.Enumerate(nNextIndex)
                    childNode.mnParentNodeId = mnNodeId
                Next
            End If

            Return nNextIndex
        End Function

        ''' <summary>
        ''' Writes this node's row and then its subtree's rows in pre-order. The description is a
        ''' placeholder that GetNestedBlocksChart overwrites with the real count, and the note holds
        ''' the block name it looks the count up by.
        ''' </summary>
        Public Sub TreeToTable(ByRef dt As System.Data.DataTable)
            Dim dataRowItem As System.Data.DataRow = dt.NewRow()
            dataRowItem.Item("nodeID") = mnNodeId.ToString
            dataRowItem.Item("parentNodeID") = mnParentNodeId.ToString
            dataRowItem.Item("nodeDescription") = "Reference count : "
            dataRowItem.Item("nodeNote") = mstrBlockName
            dt.Rows.Add(dataRowItem)

            If Not mlstChild Is Nothing Then
                For Each childNode As BlockTabRecCompact In mlstChild
                    childNode.TreeToTable(dt)
                Next
            End If
        End Sub

        ''' <summary>
        ''' True when this node or any node below it carries the name; the compare is exact and
        ''' case-sensitive, so the test covers the whole subtree and not only direct children.
        ''' </summary>
        Public Function HasChild(strFindChild As String) As Boolean
            If strFindChild = mstrBlockName Then Return True

            If Not mlstChild Is Nothing Then
                For Each childNode As BlockTabRecCompact In mlstChild
                    If childNode.HasChild(strFindChild) Then Return True
                Next
            End If

            Return False
        End Function
    End Class

    ''' <summary>
    ''' Data for one block record of the active drawing, other than layouts and xrefs, and the root
    ''' of that block's nesting tree, whose root row has id 1.
    ''' </summary>
    Public Class BlockTabRecData
        Public mstrBlockName As String
        Public mbtrId As ObjectId
        ''' <summary>
        ''' Count of GetBlockReferenceIds(True, False), read in BlockTableRecTree.Add; the indirect
        ''' count below uses (False, False) instead.
        ''' </summary>
        Public nReferenceCount As Integer
        Public mnIndirectReferenceCount As Integer
        Public mbDynBlock As Boolean
        Public mbAnonymousBlock As Boolean
        ''' <summary>
        ''' Set by EvaluateNestingDepth: 0 when the block holds no block reference, otherwise the
        ''' deepest nesting level below it.
        ''' </summary>
        Public mnNestingDepth As Integer
        Public mUnits As UnitsValue
        Public mimgPreview As System.Drawing.Image
        ''' <summary>
        ''' Nothing when the block holds no block reference; the nested block commands and charts
        ''' test this field.
        ''' </summary>
        Public mlstChild As List(Of BlockTabRecCompact)

        Public Sub New()
            mstrBlockName = ""
            mbtrId = ObjectId.Null
            nReferenceCount = 0
            mnIndirectReferenceCount = 0
            mbDynBlock = False
            mbAnonymousBlock = False
            mlstChild = Nothing
            mnNestingDepth = 0
            mimgPreview = Nothing
        End Sub

        ''' <summary>
        ''' A block with no nested references gets 0; otherwise its direct children count as depth 1
        ''' and the deepest subtree wins. Example: block A holds B, and B holds C:
        ''' B.GetNestingDepth(1) reaches C at 2, so A gets 2; a block holding only leaf blocks gets
        ''' 1.
        ''' </summary>
        Public Sub EvaluateNestingDepth()
            If mlstChild Is Nothing Then
                mnNestingDepth = 0
            Else
                Dim nMaxDepth As Integer = 1
                For Each childNode As BlockTabRecCompact In mlstChild
                    Dim nChildDepth As Integer = childNode.GetNestingDepth(1)
                    If nChildDepth > nMaxDepth Then nMaxDepth = nChildDepth
                Next
                mnNestingDepth = nMaxDepth
            End If
        End Sub

        ''' <summary>
        ''' Id 1 is the block itself, whose row TreeToTable writes by hand, so children are numbered
        ''' from 2 in pre-order. Example: children B (holding C) and D give B=2, C=3, D=4, with B
        ''' and D pointing to parent 1.
        ''' </summary>
        Public Sub EnumerateChildNodes()
            If mlstChild Is Nothing Then Return

            'root node is 1, children start at 2
            Dim nIndex As Integer = 2
            For Each childNode As BlockTabRecCompact In mlstChild
                nIndex = childNode.Enumerate(nIndex)
                childNode.mnParentNodeId = 1
            Next
        End Sub

        ''' <summary>
        ''' Returns Nothing for a block without nested blocks, so charts are only built for blocks
        ''' that hold other blocks. The root row's ids "1" and "0" match EnumerateChildNodes, which
        ''' must run before this.
        ''' </summary>
        Public Function TreeToTable() As System.Data.DataTable
            If mlstChild Is Nothing Then Return Nothing

            Dim tableBtr As New System.Data.DataTable("BlockRecTree")

            Dim columnID As New System.Data.DataColumn("nodeID")
            columnID.DataType = System.Type.GetType("System.String")
            Dim columnParentID As New System.Data.DataColumn("parentNodeID")
            columnParentID.DataType = System.Type.GetType("System.String")
            Dim columnDescription As New System.Data.DataColumn("nodeDescription")
            columnDescription.DataType = System.Type.GetType("System.String")
            Dim columnNote As New System.Data.DataColumn("nodeNote")
            columnNote.DataType = System.Type.GetType("System.String")
            Dim columnThumb As New System.Data.DataColumn("thumbnail")
            columnThumb.DataType = System.Type.GetType("System.Byte[]")

            tableBtr.Columns.Add(columnID)
            tableBtr.Columns.Add(columnParentID)
            tableBtr.Columns.Add(columnDescription)
            tableBtr.Columns.Add(columnNote)
            tableBtr.Columns.Add(columnThumb)

            ' The root row is written here instead of by a node, since BlockTabRecData is not a
            ' BlockTabRecCompact; its description is filled in later by GetNestedBlocksChart.
            Dim rootRow As System.Data.DataRow = tableBtr.NewRow()
            rootRow.Item("nodeID") = "1"
            rootRow.Item("parentNodeID") = "0"
            rootRow.Item("nodeDescription") = "Reference count : "
            rootRow.Item("nodeNote") = mstrBlockName
            tableBtr.Rows.Add(rootRow)

            For Each childNode As BlockTabRecCompact In mlstChild
                childNode.TreeToTable(tableBtr)
            Next

            Return tableBtr
        End Function
    End Class

    '----------------------------------
    Private Function GetDwgVersion(ByVal filename As String, ByRef strError As String) As String
        'opens the file and read version (bytes 0-5)
        'if filename is the current file, better work with a copy

        strError = ""

        ' Copies the file under a fixed name in the local application data folder, overwriting any
        ' earlier copy, reads the first line of the copy and maps its first six characters to a
        ' release label through the Select; unmatched codes fall to the last case. Any exception
        ' gives "" with its text in strError, which dwgVersion uses as the failure signal.
        Try
            Dim filenameCopy As String = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\c4atesttype.dwg"
            System.IO.File.Copy(filename, filenameCopy, True)

            Using myReader As System.IO.StreamReader = New System.IO.StreamReader(filenameCopy, True)
                ' A first line shorter than six characters, or an empty file, throws here and ends
                ' in the Catch below.
                Dim strHeader As String = myReader.ReadLine().Substring(0, 6)
                Select Case strHeader
                    Case "AC1032"
                        Return "AutoCAD 2018"
                    Case "AC1027"
                        Return "AutoCAD 2013"
                    Case "AC1024"
                        Return "AutoCAD 2010"
                    Case "AC1021"
                        Return "AutoCAD 2007"
                    Case "AC1018"
                        Return "AutoCAD 2004"
                    Case "AC1015"
                        Return "AutoCAD 2000"
                    Case "AC1014"
                        Return "AutoCAD R14"
                    Case Else
                        Return "Prior AutoCAD R14"
                End Select
            End Using
        Catch ex As System.Exception
            strError = ex.ToString
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Puts the version label in USERS3 and clears USERS4; on failure USERS3 reads "Error
    ''' processing" and USERS4 carries the exception text. The document's Name is used as the file
    ''' path.
    ''' </summary>
    <CommandMethod("DWGVERSION")>
    Public Sub dwgVersion()
        Dim strError As String = ""
        Dim strVersion As String = GetDwgVersion(acApp.DocumentManager.MdiActiveDocument.Name, strError)

        If String.IsNullOrEmpty(strVersion) Then
            acApp.SetSystemVariable("USERS3", "Error processing")
            acApp.SetSystemVariable("USERS4", strError)
        Else
            acApp.SetSystemVariable("USERS3", strVersion)
            acApp.SetSystemVariable("USERS4", "")
        End If
    End Sub

    ''' <summary>
    ''' Reports the size in bytes of the file on disk, so changes not yet saved do not count; any
    ''' exception is reported the same way as in DWGVERSION.
    ''' </summary>
    <CommandMethod("GETDWGSIZE")>
    Public Sub getFileSize()
        Try
            Dim fi As System.IO.FileInfo
            fi = New System.IO.FileInfo(acApp.DocumentManager.MdiActiveDocument.Name)
            Dim lngFileLength As Long = fi.Length
            acApp.SetSystemVariable("USERS3", lngFileLength.ToString)
            acApp.SetSystemVariable("USERS4", "")
        Catch ex As System.Exception
            acApp.SetSystemVariable("USERS3", "Error processing")
            acApp.SetSystemVariable("USERS4", ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the last-saved-by field from the drawing's summary info and clears USERS4.
    ''' </summary>
    <CommandMethod("GETLASTSAVEDBY")>
    Public Sub getLastSavedBy()
        Dim strLastSavedBy As String = acApp.DocumentManager.MdiActiveDocument.Database.SummaryInfo.LastSavedBy
        acApp.SetSystemVariable("USERS3", strLastSavedBy)
        acApp.SetSystemVariable("USERS4", "")
    End Sub

    ''' <summary>
    ''' The property name to look up arrives in USERS4; the value found goes to USERS3, otherwise a
    ''' "Missing ... key" message does, and USERS4 is cleared in both cases.
    ''' </summary>
    <CommandMethod("GETDWGPROPERTY")>
    Public Sub getDwgProperty()
        'Kind of Summary Info is missing, ie generic data can be custom property set in USERS4
        Dim strPropertySet As String = acApp.GetSystemVariable("USERS4")

        ' Summary infos can be set to custom properties
        Dim sm As DatabaseSummaryInfoBuilder
        ' A builder made from the current summary info exposes the custom properties as a
        ' StringDictionary.
        sm = New DatabaseSummaryInfoBuilder(acApp.DocumentManager.MdiActiveDocument.Database.SummaryInfo)

        ' Search all custom properties
        Dim dicProperty As System.Collections.Specialized.StringDictionary = sm.CustomProperties
        ' When nothing matches, strValue stays "" and the flag selects the "Missing" message
        ' instead.
        Dim foundCustomProperty As Boolean = False
        Dim strValue As String = ""
        For Each kvp1 As DictionaryEntry In dicProperty
            ' Keys are unique in the dictionary, so at most one entry matches. StringDictionary
            ' keeps its keys in lower case, so the match ignores case.
            If String.Compare(kvp1.Key, strPropertySet, True) = 0 Then
                foundCustomProperty = True
                strValue = kvp1.Value
            End If
        Next

        If foundCustomProperty Then
            acApp.SetSystemVariable("USERS3", strValue)
            acApp.SetSystemVariable("USERS4", "")
        Else
            acApp.SetSystemVariable("USERS3", "Missing " & strPropertySet & " key")
            acApp.SetSystemVariable("USERS4", "")
        End If
    End Sub

    ''' <summary>
    ''' Writes the file's last write time in local time as "yyyy-MM-dd HH:mm:ss" to USERS3; USERS4
    ''' is not touched and keeps its previous value.
    ''' </summary>
    <CommandMethod("GETDWGLASTWRITETIME")>
    Public Sub getLastWriteTime()
        Dim fi As System.IO.FileInfo
        fi = New System.IO.FileInfo(acApp.DocumentManager.MdiActiveDocument.Name)
        Dim dateLastWriteTime As DateTime = fi.LastWriteTime
        acApp.SetSystemVariable("USERS3", dateLastWriteTime.ToString("yyyy-MM-dd HH:mm:ss"))
    End Sub

    ''' <summary>
    ''' Reads every layout's name and thumbnail, then draws a two-column chart (preview, layout
    ''' name) with Model first and the other layouts sorted by name, saves it as a BMP and returns
    ''' the layout count in USERS3 and the image path in USERS4.
    ''' </summary>
    <CommandMethod("LAYOUTLIST")>
    Public Shared Sub cmdLayoutList()
        Dim doc As Document = acApp.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim thumbs As New Dictionary(Of String, System.Drawing.Bitmap)()
        Dim ht As Integer = 0
        Dim wd As Integer = 0
        Dim modelLayout As String = ""
        Dim allLayoutNames As New List(Of String)()
        Using t1 As Transaction = db.TransactionManager.StartTransaction()
            ' The layout dictionary maps names to layout object ids; each entry's Value is opened
            ' as a Layout.
            Dim dictLayouts As DBDictionary = t1.GetObject(db.LayoutDictionaryId, OpenMode.ForRead, False)
            For Each de As DBDictionaryEntry In dictLayouts
                ' Read and check Layout name
                Dim layoutId As ObjectId = de.Value
                ' open LayoutItem to record all data we want to display
                Dim layoutObj As Layout = CType(t1.GetObject(layoutId, OpenMode.ForRead), Layout)

                Dim layoutName As String = layoutObj.LayoutName
                ' we extract the Model layout and insert ourself in order to have it first in the list
                If (layoutName.ToUpper() <> "MODEL") Then
                    allLayoutNames.Add(layoutName)
                Else
                    modelLayout = layoutName
                End If
                ' Current may need a refresh (not done here)
                Dim objMgdBmp As System.Drawing.Bitmap = Nothing
                ' Reading the thumbnail may throw; the layout is then kept with Nothing, and the
                ' drawing loop writes "(not available)" for it.
                Try
                    objMgdBmp = layoutObj.Thumbnail
                Catch ex As System.Exception

                    objMgdBmp = Nothing
                End Try

                ' may still be empty ?
                If objMgdBmp IsNot Nothing Then
                    ' The largest thumbnail width and height decide the cell size below.
                    If objMgdBmp.Width > wd Then
                        wd = objMgdBmp.Width
                    End If
                    If objMgdBmp.Height > ht Then
                        ht = objMgdBmp.Height
                    End If
                End If

                ' Every layout gets an entry, Nothing included, so the drawing loop can look each
                ' listed name up.
                thumbs.Add(layoutName, objMgdBmp)
            Next
            t1.Commit()
        End Using
        allLayoutNames.Sort()
        ' Inserted after the sort so Model stays first whatever its name sorts to.
        allLayoutNames.Insert(0, modelLayout)

        ' Get text color (either black or white, depending of AutoCAD theme)
        Dim textColor As System.Drawing.Color = System.Drawing.Color.Black

        ' Text
        Dim fontHeight As Integer = 8
        Dim regularfont As New System.Drawing.Font("verdana", fontHeight)
        Dim boldfont As New System.Drawing.Font("verdana", fontHeight, System.Drawing.FontStyle.Bold)
        Dim TextBrush As New System.Drawing.SolidBrush(textColor)
        Dim TextEmptyImageBrush As New System.Drawing.SolidBrush(System.Drawing.Color.DarkGray)
        Dim outlinecolor As System.Drawing.Color = System.Drawing.Color.Black
        Dim outlinewith As Single = 2.0
        Dim backcolor As System.Drawing.Color = System.Drawing.Color.White
        Dim OutLine0mPen As New System.Drawing.Pen(outlinecolor, outlinewith)
        Dim OutLine3mPen As New System.Drawing.Pen(System.Drawing.Color.DarkGray, 3.0)

        Dim textformat As New System.Drawing.StringFormat()   'needed to center text
        textformat.Alignment = System.Drawing.StringAlignment.Center 'needed to center text
        textformat.LineAlignment = System.Drawing.StringAlignment.Center 'needed to center text

        ' Sizing
        Dim heightEntry = 150
        Dim heightImg = 150
        Dim widthImg = 250
        ' Cells keep their 250 by 150 defaults unless a thumbnail is larger, in which case they
        ' grow to its size plus 20. Example: thumbnails up to 300 by 180 give 320 by 200 cells,
        ' and three layouts give a 640 by 750 bitmap (3 * 200 + 150).
        If ht > heightImg Then
            heightImg = ht + 20
        End If
        If wd > widthImg Then
            widthImg = wd + 20
        End If
        Dim imgCount As Integer = thumbs.Count
        ' The height is one row per layout plus the header row.
        Dim imgHeight As Integer = imgCount * heightImg + heightEntry
        Dim imgWidth As Integer = 2 * widthImg


        Dim bmp = New System.Drawing.Bitmap(imgWidth, imgHeight)
        Dim grp = System.Drawing.Graphics.FromImage(bmp)

        grp.Clear(System.Drawing.Color.White)
        ' Write layout tab headers
        Dim yPos As Integer = 0
        Dim xPos As Integer = 0

        ' The header row is heightEntry tall: a gray cell titled Preview and one titled Layout
        ' name.
        Dim rect As System.Drawing.Rectangle = New System.Drawing.Rectangle(xPos, yPos, widthImg, heightEntry)
        grp.FillRectangle(TextEmptyImageBrush, rect)
        grp.DrawString("Preview", boldfont, TextBrush, rect, textformat)

        xPos += widthImg
        rect = New System.Drawing.Rectangle(xPos, yPos, widthImg, heightEntry)
        grp.FillRectangle(TextEmptyImageBrush, rect)
        grp.DrawString("Layout name", boldfont, TextBrush, rect, textformat)

        xPos += widthImg
        yPos = heightEntry

        Dim rc As New System.Drawing.Rectangle()

        For Each layoutItem As String In allLayoutNames
            xPos = 0
            Dim objMgdBmp As System.Drawing.Bitmap = thumbs(layoutItem)

            If objMgdBmp IsNot Nothing Then
                'center bitmap
                Dim xtranslate As Integer = (widthImg - objMgdBmp.Width) / 2
                Dim ytranslate As Integer = (heightImg - objMgdBmp.Height) / 2
                grp.DrawImage(objMgdBmp, xtranslate, yPos + ytranslate)
                ' A blue 3 pixel frame marks the thumbnail's exact extent inside its cell.
                grp.DrawRectangle(New System.Drawing.Pen(System.Drawing.Color.Blue, 3.0), xtranslate, yPos + ytranslate, objMgdBmp.Width, objMgdBmp.Height)
            Else
                ' Without a thumbnail the text is centred in the whole first cell of the row.
                rc.X = 0
                rc.Y = yPos
                rc.Width = widthImg
                rc.Height = heightImg
                grp.DrawString("(not available)", regularfont, TextBrush, rc, textformat)
            End If

            xPos += widthImg
            rc.X = xPos
            rc.Y = yPos
            rc.Width = widthImg
            rc.Height = heightImg
            ' The layout name is centred in the second cell, which spans the row's full height.
            grp.DrawString(layoutItem, boldfont, TextBrush, rc, textformat)

            yPos += heightImg
        Next

        yPos = heightEntry
        ' The separator under the header is drawn last so that it lies on top of everything drawn
        ' before it.
        grp.DrawLine(New System.Drawing.Pen(System.Drawing.Color.Black, 2.0), 0, yPos, imgWidth, yPos)

        Dim imgStr As String = ""
        If bmp IsNot Nothing Then
            ' Save image in RoamableRootFolder + current time (to avoid name collision)
            Dim imgFilename As String = CType(acApp.GetSystemVariable("ROAMABLEROOTPREFIX"), String)
            imgFilename += DateTime.Now.Ticks.ToString() & ".bmp"
            bmp.Save(imgFilename, System.Drawing.Imaging.ImageFormat.Bmp)
            ' The imagepath tag gives the caller the saved file's path; the count in USERS3
            ' includes Model.
            imgStr += "<imagepath>" & imgFilename & "</imagepath>"
        End If

        acApp.SetSystemVariable("USERS3", allLayoutNames.Count.ToString)
        acApp.SetSystemVariable("USERS4", imgStr)

        Return
    End Sub

    <CommandMethod("HELLOFORMNEW")>
    Public Sub HelloFormCommand()
    End Sub

    ''' <summary>
    ''' Registered in group "ASDK" under the global name "sdfgfdgdfEXT" as a modal command; it adds
    ''' an MText reading "Hello World!!" to model space.
    ''' </summary>
    <CommandMethod("ASDK", "sdfgfdgdfEXT", CommandFlags.Modal)>
    Public Sub HelloTextCommand()
        Dim db As Database = HostApplicationServices.WorkingDatabase
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Try
                Dim acMText As New MText
                acMText.Contents = "Hello World!!"

                ' Get the block table from the drawing
                Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)

                ' Add the new object to the block table record and the transaction
                Dim btr As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                btr.AppendEntity(acMText)
                ' Adding the new MText to the transaction makes the commit write it to the
                ' database; on an exception the message box appears and the Using block disposes
                ' the transaction without a commit, so nothing is added.
                tr.AddNewlyCreatedDBObject(acMText, True)

                ' Save the new object to the database
                tr.Commit()
            Catch
                MsgBox("Error in Hello World")
            End Try

        End Using
    End Sub

    ''' <summary>
    ''' Cached xref tree of the last document scanned; GlobalBuildTree rebuilds it when the root's
    ''' file name differs from the active document's name.
    ''' </summary>
    Public Shared gxrTree As XrefTree
    ''' <summary>
    ''' Cached block tree keyed by its mstrFileName; BuildBtrTree reuses it while the active
    ''' document keeps the same name.
    ''' </summary>
    Public Shared gbtrTree As BlockTableRecTree

    ''' <summary>
    ''' Encodes the WPF bitmap as BMP into a memory stream and decodes it with GDI+. The stream is
    ''' not closed, since an Image created from a stream needs that stream for its lifetime.
    ''' </summary>
    Public Shared Function ImageSrcToGdi(ByVal src As System.Windows.Media.Imaging.BitmapSource) As System.Drawing.Image
        ' Copy the image into a System.Drawing.Image object.
        Dim stream As System.IO.MemoryStream = New System.IO.MemoryStream()
        Dim encoder As System.Windows.Media.Imaging.BmpBitmapEncoder = New System.Windows.Media.Imaging.BmpBitmapEncoder()
        encoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(src))
        encoder.Save(stream)
        stream.Flush()
        Dim img As System.Drawing.Image = System.Drawing.Image.FromStream(stream)
        Return img
    End Function

    ''' <summary>
    ''' Tries the database's own thumbnail first, then the Model layout's thumbnail, and returns
    ''' Nothing when neither exists.
    ''' </summary>
    Public Shared Function GetModelThumb(db As Database) As System.Drawing.Bitmap
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            ' Returning here disposes the transaction without a commit; nothing has been opened
            ' yet at this point.
            If db.ThumbnailBitmap IsNot Nothing Then
                Return db.ThumbnailBitmap
            End If

            ' If not found, we try to get it from the Model layout
            Dim btr As BlockTableRecord = tr.GetObject(
                    SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForRead
                )
            ' The model space record leads to the Model layout through its LayoutId.
            If btr IsNot Nothing Then
                Dim layoutObj As Layout = tr.GetObject(
                    btr.LayoutId, OpenMode.ForRead
                )
                If layoutObj IsNot Nothing Then
                    Dim objMgdBmp As System.Drawing.Bitmap = Nothing
                    ' A thumbnail that cannot be read counts as missing, and the method falls
                    ' through to return Nothing.
                    Try
                        objMgdBmp = layoutObj.Thumbnail
                    Catch ex As System.Exception

                        objMgdBmp = Nothing
                    End Try

                    If objMgdBmp IsNot Nothing Then
                        tr.Commit()
                        Return objMgdBmp
                    End If
                End If
            End If

            ' If ThumbnailBitmap and Model layout thumbnails
            ' are empty, just commit the transaction.
            tr.Commit()
        End Using ' Transaction is disposed, then call to Dispose()

        Return Nothing
    End Function

    Public Shared Sub GlobalBuildTree()
        'do not execute twice
        '   use dictionary for global data
        If Not gxrTree Is Nothing Then
            'wrong xrefTree stored ?
            If Not gxrTree.rootNode.mstrFullFileName.Equals(acApp.DocumentManager.MdiActiveDocument.Name) Then
                gxrTree.Dispose()
                gxrTree = Nothing
            End If
        End If


        If gxrTree Is Nothing Then
            gxrTree = New XrefTree(acApp.DocumentManager.MdiActiveDocument.Name)
            Dim relations As New Dictionary(Of String, String)
            ' The host is passed as both file and base with bAddToTree False. The root is not
            ' added a second time and only receives its thumbnail. A scan that fails leaves no
            ' tree behind, so the next xref command scans again.
            Try
                ' drawingFilePath equals baseNodeName here, which is the test processXref uses to
                ' give the root its thumbnail.
                processXref(acApp.DocumentManager.MdiActiveDocument.Name, acApp.DocumentManager.MdiActiveDocument.Name, relations, False, New XrefBTRData)
            Catch
                gxrTree.Dispose()
                gxrTree = Nothing
                Throw
            End Try
            ' Numbering runs after the full scan so ids and nesting depths cover every node;
            ' DrawXrefTree and the depth column in XrefGraph rely on them.
            gxrTree.Enumerate()
        End If
    End Sub

    ''' <summary>
    ''' Reports "N xref(s)" in USERS3 and, in USERS4, the path of the tree chart, a table of every
    ''' xref below the host, and the handles of the host's direct xref inserts; a tree with no node
    ''' below the root reports "no xrefs".
    ''' </summary>
    <CommandMethod("XrefGraph")>
    Public Shared Sub cmdXRefGraphMethod()
        GlobalBuildTree()
        If gxrTree Is Nothing Then
            acApp.SetSystemVariable("USERS3", "")
            acApp.SetSystemVariable("USERS4", "")
        Else
            If gxrTree.GetXrefNodeCount() = 0 Then
                acApp.SetSystemVariable("USERS3", "no xrefs")
                acApp.SetSystemVariable("USERS4", "")
            Else
                'bmp have to be saved in RoamableRootFolder + current time (to avoid name collision)
                Dim imgFilename As String
                imgFilename = CType(acApp.GetSystemVariable("ROAMABLEROOTPREFIX"), String)
                imgFilename += DateTime.Now.Ticks.ToString() & ".bmp"
                ' The chart is saved before the text is built, so the imagepath below points at a
                ' file that already exists.
                gxrTree.DrawXrefTree(imgFilename)

                'tabulated data
                Dim strcontentFormat As String = ""
                Dim lstXref As List(Of KeyValuePair(Of String, String)) = gxrTree.GetXrefList()
                If Not lstXref Is Nothing Then
                    ' Rows are separated by ";" and fields by ","; the first row holds the column
                    ' titles.
                    strcontentFormat = "File name,Nesting depth,Source path,Full path"
                    For Each itemXref As KeyValuePair(Of String, String) In lstXref
                        Dim strFileName As String = System.IO.Path.GetFileName(itemXref.Key)
                        Dim strSourcePath As String = itemXref.Value
                        Dim strFullPath As String = itemXref.Key
                        Dim strBlockNestingDepth As String = "n/a"
                        ' Looked up by the list's key, which is the node's full file name;
                        ' missing-file nodes use their path as file name, so they are found too,
                        ' and "n/a" stays when no node matches.
                        Dim nodeFound As XrefNode = gxrTree.rootNode.GetXrefNodeByName(strFullPath)
                        If Not nodeFound Is Nothing Then
                            strBlockNestingDepth = nodeFound.mnNestingDepth.ToString
                        End If
                        ' Example row for a direct xref: ";a.dwg,1,.\a.dwg,C:\p\a.dwg", with the
                        ' depth taken from Enumerate.
                        strcontentFormat += ";" & strFileName & "," & strBlockNestingDepth & "," & strSourcePath & "," & strFullPath
                    Next
                End If

                'now builds handle of top level insert
                Dim strhandle As String = ""
                ' Only the host's direct xrefs contribute handles: the ids of the block references
                ' inserting each, joined with commas.
                With gxrTree.rootNode
                    If Not .mxfChildNode Is Nothing Then
                        For Each nodeItem As XrefNode In .mxfChildNode
                            If Not nodeItem.mbtrData Is Nothing Then
                                If Not nodeItem.mbtrData.mrefIds Is Nothing Then
                                    For Each objId As ObjectId In nodeItem.mbtrData.mrefIds
                                        If Len(strhandle) = 0 Then
                                            strhandle = objId.Handle.ToString
                                        Else
                                            strhandle = strhandle & "," & objId.Handle.ToString
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If
                End With

                'will record imageFilename for a future delete in WorkSetPluginEnds
                Dim strResults As String = "<imagepath>" & imgFilename & "</imagepath><datatable>" & strcontentFormat & "</datatable><handle>" & strhandle & "</handle>"

                ' The count excludes the root, matching the "no xrefs" test above.
                acApp.SetSystemVariable("USERS3", gxrTree.GetXrefNodeCount.ToString & " xref(s)")
                acApp.SetSystemVariable("USERS4", strResults)
            End If
        End If
    End Sub

    <CommandMethod("XrefNestingDepth")>
    Public Shared Sub cmdXRefNestingDepthMethod()
        ' Returns with USERS3 and USERS4 unchanged when no tree exists.
        GlobalBuildTree()
        If gxrTree Is Nothing Then
            Return
        End If

        Dim nLevel As Integer = gxrTree.GetNestingLevel()
        Dim strNesting As String
        ' GetNestingLevel counts the host as level 1. Example: host, A, A1 gives 3 and reports
        ' "2"; only direct xrefs gives 2 and reports "1"; no xref at all gives 1 and the text "No
        ' nested xref".
        If nLevel > 1 Then
            strNesting = (nLevel - 1).ToString
        Else
            strNesting = "No nested xref"
        End If
        acApp.SetSystemVariable("USERS3", strNesting)
        acApp.SetSystemVariable("USERS4", "")
    End Sub

    <CommandMethod("XrefAbsolutePaths")>
    Public Shared Sub cmdXRefAbsolutePaths()
        GlobalBuildTree()
        If gxrTree Is Nothing Then
            Return
        End If

        ' Paths are in tree pre-order; USERS3 gets their count and USERS4 the comma-joined list
        ' inside moreinformation tags.
        Dim lstAbsolute As List(Of String) = gxrTree.GetAbsolutePaths()
        Dim strCount As String = lstAbsolute.Count.ToString
        Dim strList As String = ""
        For Each strPath As String In lstAbsolute
            If Not strList.Equals("") Then
                strList += ","
            End If

            strList += strPath
        Next
        strList = "<moreinformation>" & strList & "</moreinformation>"
        acApp.SetSystemVariable("USERS3", strCount)
        acApp.SetSystemVariable("USERS4", strList)
    End Sub

    <CommandMethod("XrefUnresolvedXref")>
    Public Shared Sub cmdXrefUnresolvedXref()
        GlobalBuildTree()
        If gxrTree Is Nothing Then
            Return
        End If

        ' Includes the missing-file nodes, whose status processXref sets to FileNotFound.
        Dim lstUnresolved As List(Of String) = gxrTree.GetUnresolvedXref()
        Dim strCount As String = lstUnresolved.Count.ToString
        Dim strList As String = ""
        For Each strPath As String In lstUnresolved
            If Not strList.Equals("") Then
                strList += ","
            End If

            strList += strPath
        Next
        strList = "<moreinformation>" & strList & "</moreinformation>"
        acApp.SetSystemVariable("USERS3", strCount)
        acApp.SetSystemVariable("USERS4", strList)
    End Sub

    <CommandMethod("XrefUnreferencedXref")>
    Public Shared Sub cmdXrefUnreferencedXref()
        GlobalBuildTree()
        If gxrTree Is Nothing Then
            Return
        End If

        ' Lists the xrefs that resolve but have no insert referring to them.
        Dim lstUnreferenced As List(Of String) = gxrTree.GetUnreferencedXref()
        Dim strCount As String = lstUnreferenced.Count.ToString
        Dim strList As String = ""
        For Each strPath As String In lstUnreferenced
            If Not strList.Equals("") Then
                strList += ","
            End If

            strList += strPath
        Next
        strList = "<moreinformation>" & strList & "</moreinformation>"
        acApp.SetSystemVariable("USERS3", strCount)
        acApp.SetSystemVariable("USERS4", strList)
    End Sub

    <CommandMethod("XrefOverlayCount")>
    Public Shared Sub cmdXrefOverlayCount()
        GlobalBuildTree()
        If gxrTree Is Nothing Then
            Return
        End If

        ' Looks only at xrefs attached directly by the host, as GetOverlayXref does.
        Dim lstOverlaid As List(Of String) = gxrTree.GetOverlayXref()
        Dim strCount As String = lstOverlaid.Count.ToString
        Dim strList As String = ""
        For Each strPath As String In lstOverlaid
            If Not strList.Equals("") Then
                strList += ","
            End If

            strList += strPath
        Next
        strList = "<moreinformation>" & strList & "</moreinformation>"
        acApp.SetSystemVariable("USERS3", strCount)
        acApp.SetSystemVariable("USERS4", strList)
    End Sub

    <CommandMethod("XrefNodeCount")>
    Public Shared Sub cmdXrefNodeCount()
        GlobalBuildTree()
        If gxrTree Is Nothing Then
            Return
        End If

        ' Counts every node below the host, nested and missing files included.
        Dim nNodeCount As Integer = gxrTree.GetXrefNodeCount()
        acApp.SetSystemVariable("USERS3", nNodeCount.ToString)
        acApp.SetSystemVariable("USERS4", "")
    End Sub

    ''' <summary>
    ''' Finds the drawing among the open documents or reads it into a side database; when bAddToTree
    ''' is set, adds a node for it under the node named baseNodeName. It then walks the drawing's
    ''' xref graph: each missing xref attached directly becomes a FileNotFound leaf, and each loaded
    ''' one is recorded in relations and scanned by a recursive call with this drawing as its base.
    ''' Each level reads its drawing from disk again, so a file attached in two places is scanned,
    ''' and shown, twice.
    ''' </summary>
    Public Shared Sub processXref(drawingFilePath As String, baseNodeName As String, ByRef relations As Dictionary(Of String, String), bAddToTree As Boolean, btrData As XrefBTRData)
        Dim db As Database
        Dim docs As DocumentCollection

        docs = acApp.DocumentManager
        ' The loop does not stop at a match, so with two documents of the same name the last one
        ' is used; the compare is exact and case-sensitive.
        For Each d As Document In docs
            If d.Name = drawingFilePath Then
                db = d.Database
            End If
        Next

        Dim bIsClosed As Boolean = False
        If IsNothing(db) Then
            'open drawing in background
            db = New Database(False, True)
            ' The side database reads the file and lets others read and write it until
            ' CloseInput at the end releases it. The last argument is an empty password.
            db.ReadDwgFile(drawingFilePath, FileOpenMode.OpenForReadAndAllShare, False, "")
            bIsClosed = True  ' we will free document copy
        End If

        Try
            'init Node Root
            If bAddToTree Then
                Dim nodeBase As XrefNode = Nothing
                ' Find ignores case; when no node bears baseNodeName the drawing gets no node of
                ' its own, yet its xrefs are still scanned below.
                If gxrTree.Find(baseNodeName, nodeBase) Then
                    If Not nodeBase Is Nothing Then
                        Dim newNode As New XrefNode
                        newNode.mstrFullFileName = drawingFilePath
                        ' The thumbnail is read from the database before the side database is
                        ' closed in the Finally block.
                        newNode.mbmpThumbnail = GetModelThumb(db)
                        newNode.mbtrData = btrData

                        nodeBase.AddNewNode(newNode)
                    End If
                End If
            End If

            ' True only for the first call from GlobalBuildTree, which passes the host as both
            ' file and base, so only the root gets its thumbnail here.
            If drawingFilePath.Equals(baseNodeName) Then
                gxrTree.rootNode.mbmpThumbnail = GetModelThumb(db)
            End If

            'iterate xref
            db.ResolveXrefs(True, False)

            Using t1 As Transaction = db.TransactionManager.StartTransaction()
                ' The graph is built with the transaction open, since its block table records are
                ' opened through t1 below.
                Dim hostGraph As XrefGraph = db.GetHostDwgXrefGraph(True)

                ' We've retrieved the graph, now let's extract the
                ' XrefGraphNodes from it, along with the associated
                ' BlockTableRecord objects.
                ' Each graph node is either missing (no Database) or loaded. One of the loaded
                ' nodes is the scanned drawing itself, which the file name check below leaves out.
                For nodeCount As Integer = 0 To hostGraph.NumNodes - 1
                    Dim xrNode As XrefGraphNode = hostGraph.GetXrefNode(nodeCount)

                    ' A missing xref is recorded as FileNotFound under the drawing that holds it,
                    ' and is not recursed into; a nested one is left to its own host file. Its path
                    ' falls back to the xref name when the block record has no path.
                    If IsNothing(xrNode.Database) And Not xrNode.IsNested Then
                        Dim strPath As String = ""
                        ' Opened through the host's transaction, since the record lives in the
                        ' drawing being scanned, not in the missing file.
                        Dim acBlkTblRec As BlockTableRecord = t1.GetObject(xrNode.BlockTableRecordId, OpenMode.ForRead)
                        If Not acBlkTblRec Is Nothing Then
                            strPath = acBlkTblRec.PathName
                        End If
                        ' Len is 0 both for "" and for Nothing, so either falls back to the xref's
                        ' name.
                        If Len(strPath) = 0 Then
                            strPath = xrNode.Name
                        End If

                        'add new node to list
                        Dim nodeBase As XrefNode = Nothing
                        ' The missing xref is hung under this drawing's node; Find ignores case
                        ' when locating it.
                        If gxrTree.Find(drawingFilePath, nodeBase) Then
                            If Not nodeBase Is Nothing Then
                                Dim newNode As New XrefNode
                                newNode.mstrFullFileName = strPath
                                newNode.mbmpThumbnail = Nothing

                                Dim missingData As New XrefBTRData
                                missingData.mstrPath = strPath
                                missingData.mxrefStatus = XrefStatus.FileNotFound
                                If Not acBlkTblRec Is Nothing Then
                                    ' Collected so that the unresolved and XrefGraph outputs can
                                    ' refer to the inserts of a missing xref as well.
                                    missingData.mrefIds = acBlkTblRec.GetBlockReferenceIds(True, False)
                                End If
                                newNode.mbtrData = missingData

                                nodeBase.AddNewNode(newNode)
                            End If
                        End If
                    ElseIf Not IsNothing(xrNode.Database) Then
                        'store relations for a future use
                        If Not xrNode.IsNested Then
                            ' For a file attached by several drawings, only the first host found
                            ' is kept.
                            If Not relations.ContainsKey(xrNode.Database.Filename) Then
                                relations.Add(xrNode.Database.Filename, drawingFilePath)
                            End If
                        End If

                        'self is not included
                        'NestingDepth==0 may be missing, discarded by evaluation in XrefTree.GetNestingLevel().
                        If Not xrNode.Database.Filename.Equals(drawingFilePath) And Not xrNode.IsNested Then
                            ' The data is filled from the host's block record and becomes the
                            ' child node's mbtrData in the recursive call.
                            Dim childData As New XrefBTRData

                            'these data should be extracted in the blockTableRecord, not in Database
                            childData.mbtrId = xrNode.BlockTableRecordId
                            childData.mxrefStatus = xrNode.XrefStatus

                            Dim btr As BlockTableRecord = t1.GetObject(xrNode.BlockTableRecordId, OpenMode.ForRead)
                            If Not btr Is Nothing Then
                                childData.mstrPath = btr.PathName ' Full path if xref is attached in detached our outside drawing path
                                childData.mrefIds = btr.GetBlockReferenceIds(True, False) ' the entities, xref inserts, that reference the Xref
                                childData.mbAttachment = btr.IsFromExternalReference
                                childData.mbOverlay = btr.IsFromOverlayReference
                            End If

                            ' IsNested is known to be False in this branch, so bAddToTree is True
                            ' and the child drawing gets its own node under drawingFilePath.
                            processXref(xrNode.Database.Filename, drawingFilePath, relations, Not xrNode.IsNested, childData)
                        End If
                    End If
                Next nodeCount

                t1.Commit()
            End Using

        Finally
            'Database is not in the model, close it for memory consumption reason
            If bIsClosed Then
                ' Only a side database opened above is closed and disposed, also when the scan
                ' fails. An open document's database is left alone.
                db.CloseInput(True)
                ' Disposing after CloseInput frees the side database's memory before the caller
                ' carries on.
                db.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds the shared block tree once per document name. A later call for the same document
    ''' returns the cached tree unchanged, so blocks added since then are not seen.
    ''' </summary>
    Public Shared Sub BuildBtrTree()
        'If it exists a former BTR tree, we check if it is not 
        '   for the current document
        If Not gbtrTree Is Nothing Then
            ' The exact name compare makes the cached tree stay in use for the same document, as
            ' the summary above says.
            If gbtrTree.mstrFileName.Equals(acApp.DocumentManager.MdiActiveDocument.Name) Then
                Return
            Else
                ' Dropping the reference lets a new tree be built; the old one is not disposed.
                gbtrTree = Nothing
            End If
        End If

        If gbtrTree Is Nothing Then
            gbtrTree = New BlockTableRecTree

            ' The name is stored before any record is added, so a tree is tied to the document
            ' that was active when it was started.
            gbtrTree.mstrFileName = acApp.DocumentManager.MdiActiveDocument.Name
        End If

        Dim db As Database = acApp.DocumentManager.MdiActiveDocument.Database

        Using t1 As Transaction = db.TransactionManager.StartTransaction()
            Dim acBlkTbl As BlockTable = t1.GetObject(db.BlockTableId, OpenMode.ForRead)

            'detect all BTR
            'filter those with attribute.IsExernalReference or attribute.IsFromOverlayReference
            For Each btrID As ObjectId In acBlkTbl
                Dim acBlkTblRec As BlockTableRecord = t1.GetObject(btrID, OpenMode.ForRead)

                If Not acBlkTblRec Is Nothing Then
                    If Not acBlkTblRec.IsLayout Then
                        gbtrTree.Add(acBlkTblRec)
                    End If
                End If
            Next

            t1.Commit()
        End Using

        ' Numbering sets the ids the chart tables use; the nesting depths the block commands read
        ' come from the second call.
        gbtrTree.Enumerate()
        gbtrTree.EvaluateNestingDepth()
    End Sub

    <CommandMethod("BlockTest2")>
    Public Shared Sub cmdBlockTest2()
        BuildBtrTree()
        If gbtrTree.mlistBlockRec Is Nothing Then
            Return
        End If

        For Each BtrChild As BlockTabRecData In gbtrTree.mlistBlockRec
            If Not BtrChild.mlstChild Is Nothing Then

            End If
        Next

        Return
    End Sub

    ''' <summary>
    ''' Draws a three-column chart (preview, name, direct reference count) of every cached block and
    ''' saves it under ROAMABLEROOTPREFIX; no system variable is set.
    ''' </summary>
    <CommandMethod("BlockTest")>
    Public Shared Sub cmdBlockTest()
        BuildBtrTree()

        'calculate image size
        Dim nMaxWd As Integer = 0
        Dim nMaxHt As Integer = 0
        If gbtrTree.mlistBlockRec Is Nothing Then
            Return
        End If

        For Each BtrChild As BlockTabRecData In gbtrTree.mlistBlockRec
            If Not BtrChild.mimgPreview Is Nothing Then
                If BtrChild.mimgPreview.Width > nMaxWd Then
                    nMaxWd = BtrChild.mimgPreview.Width
                End If

                If BtrChild.mimgPreview.Height > nMaxHt Then
                    nMaxHt = BtrChild.mimgPreview.Height
                End If
            End If
        Next

        Dim margeExt As Integer = 20 ' external marge around entries
        Dim margeInt As Integer = 20 ' something like cell padding
        Dim wdName As Integer = 200 ' width of block name
        Dim wdCount As Integer = 100 ' width of reference count    

        'params for bitmap
        Dim nFinalWd As Integer = 2 * margeExt + nMaxWd
        Dim nFinalWdTotal As Integer = nFinalWd + wdName + wdCount
        ' Each row is the largest preview height plus 40, and the header is half a row. Example:
        ' three blocks with previews up to 100 by 80 give 140 + 200 + 100 = 440 by 120 * 3 + 60 =
        ' 420.
        Dim nFinalHtTotal As Integer = (2 * margeExt + nMaxHt) * (gbtrTree.mlistBlockRec.Count) + (2 * margeInt + nMaxHt) / 2

        Dim nRectHt As Integer = 2 * margeInt + nMaxHt

        'start drawing
        'total picture size : [nFinalWd , 2 * margeInt + nMaxHt ]
        'preview size : [nMaxWd , nMaxHt]

        ' Get text color (either black or white, depending of AutoCAD theme)
        Dim textColor As System.Drawing.Color = System.Drawing.Color.Black

        ' Text
        Dim fontHeight As Integer = 8
        Dim regularfont As New System.Drawing.Font("verdana", fontHeight)
        Dim boldfont As New System.Drawing.Font("verdana", fontHeight, System.Drawing.FontStyle.Bold)
        Dim TextBrush As New System.Drawing.SolidBrush(textColor)
        Dim TextEmptyImageBrush As New System.Drawing.SolidBrush(System.Drawing.Color.DarkGray)
        Dim outlinecolor As System.Drawing.Color = System.Drawing.Color.Black
        Dim outlinewith As Single = 2.0
        Dim backcolor As System.Drawing.Color = System.Drawing.Color.White
        Dim OutLine0mPen As New System.Drawing.Pen(outlinecolor, outlinewith)
        Dim OutLine3mPen As New System.Drawing.Pen(System.Drawing.Color.DarkGray, 3.0)

        Dim textformat As New System.Drawing.StringFormat()   'needed to center text
        textformat.Alignment = System.Drawing.StringAlignment.Center 'needed to center text
        textformat.LineAlignment = System.Drawing.StringAlignment.Center 'needed to center text

        Dim bmp = New System.Drawing.Bitmap(nFinalWdTotal, nFinalHtTotal)
        Dim grp = System.Drawing.Graphics.FromImage(bmp)

        grp.Clear(System.Drawing.Color.White)

        ' Write layout tab headers
        Dim headHt As Integer = nRectHt / 2
        Dim yPos As Integer = 0
        Dim xPos As Integer = 0

        Dim rect As System.Drawing.Rectangle = New System.Drawing.Rectangle(xPos, yPos, nFinalWd, headHt)
        grp.FillRectangle(TextEmptyImageBrush, rect)
        grp.DrawString("Preview", boldfont, TextBrush, rect, textformat)

        xPos += nFinalWd
        rect = New System.Drawing.Rectangle(xPos, yPos, wdName, headHt)
        grp.FillRectangle(TextEmptyImageBrush, rect)
        grp.DrawString("Name", boldfont, TextBrush, rect, textformat)

        xPos += wdName
        rect = New System.Drawing.Rectangle(xPos, yPos, wdCount, headHt)
        grp.FillRectangle(TextEmptyImageBrush, rect)
        grp.DrawString("Count", boldfont, TextBrush, rect, textformat)

        xPos += wdName
        yPos += headHt

        For Each BtrChild As BlockTabRecData In gbtrTree.mlistBlockRec
            xPos = 0
            If Not BtrChild.mimgPreview Is Nothing Then
                ' Each preview is scaled to the largest preview size, so smaller previews are
                ' stretched to fill the same box.
                grp.DrawImage(BtrChild.mimgPreview, xPos + margeInt, yPos + margeInt, nMaxWd, nMaxHt)
                rect = New System.Drawing.Rectangle(xPos, yPos, nFinalWd, nRectHt)
                grp.DrawRectangle(OutLine3mPen, rect)
            End If

            xPos += nFinalWd
            rect = New System.Drawing.Rectangle(xPos, yPos, wdName, nRectHt)
            grp.DrawString(BtrChild.mstrBlockName, regularfont, TextBrush, rect, textformat)
            grp.DrawRectangle(OutLine3mPen, rect)

            xPos += wdName
            rect = New System.Drawing.Rectangle(xPos, yPos, wdCount, nRectHt)
            grp.DrawString(BtrChild.nReferenceCount.ToString, regularfont, TextBrush, rect, textformat)
            grp.DrawRectangle(OutLine3mPen, rect)

            yPos += nRectHt
        Next

        bmp.Save(CType(acApp.GetSystemVariable("ROAMABLEROOTPREFIX"), String) & DateTime.Now.Ticks.ToString() & ".bmp")
    End Sub

    ''' <summary>
    ''' Counts the non-anonymous cached blocks whether or not they are inserted; layouts and xrefs
    ''' never enter the cache.
    ''' </summary>
    <CommandMethod("TotalBlockCount")>
    Public Shared Sub cmdTotalBlockCount()
        BuildBtrTree()

        Dim listBlockNames As New List(Of String)

        If Not gbtrTree.mlistBlockRec Is Nothing Then
            For Each BtrChild As BlockTabRecData In gbtrTree.mlistBlockRec
                If Not BtrChild.mbAnonymousBlock Then
                    listBlockNames.Add(BtrChild.mstrBlockName)
                End If
            Next
        End If

        acApp.SetSystemVariable("USERS3", listBlockNames.Count.ToString)
        acApp.SetSystemVariable("USERS4", "")
    End Sub

    ''' <summary>
    ''' Lists, sorted by name, the non-anonymous blocks that have at least one direct reference;
    ''' USERS3 gets the count and USERS4 the names and the path of a preview chart.
    ''' </summary>
    <CommandMethod("UsedBlockCount")>
    Public Shared Sub cmdUsedBlockCount()
        BuildBtrTree()

        Dim listBlockNames As New List(Of String)
        If Not gbtrTree.mlistBlockRec Is Nothing Then
            For Each BtrChild As BlockTabRecData In gbtrTree.mlistBlockRec
                If Not BtrChild.mbAnonymousBlock Then
                    If BtrChild.nReferenceCount > 0 Then
                        listBlockNames.Add(BtrChild.mstrBlockName)
                    End If
                End If
            Next
        End If

        Dim nCurrentResCount As Integer = 0
        Dim strNameList As String = ""

        listBlockNames.Sort()
        For Each btrBlock As String In listBlockNames
            ' Names are looked up again by exact name, and the first entry with that name is
            ' returned; the filter is then repeated on that entry.
            Dim btrData As BlockTabRecData = gbtrTree.GetBtrNodeByName(btrBlock)
            If Not btrData.mbAnonymousBlock Then
                If btrData.nReferenceCount > 0 Then
                    If nCurrentResCount = 0 Then
                        strNameList = btrData.mstrBlockName
                    Else
                        strNameList += "," & btrData.mstrBlockName
                    End If

                    nCurrentResCount += 1
                End If
            End If
        Next
        Dim strComment As String = "<moreinformation>" & strNameList & "</moreinformation>"
        ' Even an empty list yields a header-only bitmap: with no preview, nFinalWd is 40 and
        ' headHt 20, so a 340 by 20 image is still saved.
        Dim bmpPreview As System.Drawing.Bitmap = gbtrTree.GetBlockPreview(listBlockNames)
        If Not bmpPreview Is Nothing Then
            ' Save image in RoamableRootFolder + current time (to avoid name collision)
            Dim imgFilename As String = CType(acApp.GetSystemVariable("ROAMABLEROOTPREFIX"), String)
            imgFilename += DateTime.Now.Ticks.ToString() & ".bmp"
            bmpPreview.Save(imgFilename, System.Drawing.Imaging.ImageFormat.Bmp)
            strComment += "<imagepath>" & imgFilename & "</imagepath>"
        End If

        acApp.SetSystemVariable("USERS3", nCurrentResCount.ToString)
        acApp.SetSystemVariable("USERS4", strComment)
        Return
    End Sub

    ''' <summary>
    ''' Reports every anonymous block with its direct count in a table sorted by count, largest
    ''' first; USERS3 holds the number of anonymous blocks, used or not.
    ''' </summary>
    <CommandMethod("AnonymousBlockInfo")>
    Public Shared Sub cmdAnonymousBlockInfo()
        BuildBtrTree()

        Dim listBlockNames As New List(Of KeyValuePair(Of String, Integer))

        Dim nCurrentResCount As Integer = 0
        If Not gbtrTree.mlistBlockRec Is Nothing Then
            For Each BtrChild As BlockTabRecData In gbtrTree.mlistBlockRec
                If BtrChild.mbAnonymousBlock Then
                    If BtrChild.nReferenceCount > 0 Then
                        nCurrentResCount += 1
                    End If
                    listBlockNames.Add(New KeyValuePair(Of String, Integer)(BtrChild.mstrBlockName, BtrChild.nReferenceCount))
                End If
            Next
        End If

        Dim strNameList As String = "Block Name,Reference Count;"

        ' Order By is stable, so blocks with equal counts keep the order they had in the cache.
        Dim lstSortedBlock As List(Of KeyValuePair(Of String, Integer)) = (From kvpName In listBlockNames Order By kvpName.Value Descending).ToList

        Dim listBlockNamesUsed As New List(Of String)
        For Each btrBlock As KeyValuePair(Of String, Integer) In lstSortedBlock
            If btrBlock.Value > 0 Then
                listBlockNamesUsed.Add(btrBlock.Key)
            End If

            Dim btrStr As String = btrBlock.Key & "," & btrBlock.Value.ToString & ";"
            strNameList += btrStr
        Next

        Dim strComment As String = "<datatable>" & strNameList & "</datatable>"

        ' Only blocks with at least one reference appear in the chart; Add gives anonymous blocks
        ' no preview, so their rows show a name and count only.
        Dim bmpPreview As System.Drawing.Bitmap = gbtrTree.GetBlockPreview(listBlockNamesUsed)
        If Not bmpPreview Is Nothing Then
            ' Save image in RoamableRootFolder + current time (to avoid name collision)
            Dim imgFilename As String = CType(acApp.GetSystemVariable("ROAMABLEROOTPREFIX"), String)
            imgFilename += DateTime.Now.Ticks.ToString() & ".bmp"
            bmpPreview.Save(imgFilename, System.Drawing.Imaging.ImageFormat.Bmp)
            strComment += "<imagepath>" & imgFilename & "</imagepath>"
        End If

        acApp.SetSystemVariable("USERS3", listBlockNames.Count.ToString)
        acApp.SetSystemVariable("USERS4", strComment)
        Return
    End Sub

    ''' <summary>
    ''' Lists, sorted by name, the non-anonymous blocks with no direct reference, with a preview
    ''' chart of them.
    ''' </summary>
    <CommandMethod("NotUsedBlockCount")>
    Public Shared Sub cmdNotUsedBlockCount()
        BuildBtrTree()

        Dim listBlockNames As New List(Of String)
        If Not gbtrTree.mlistBlockRec Is Nothing Then
            For Each BtrChild As BlockTabRecData In gbtrTree.mlistBlockRec
                If Not BtrChild.mbAnonymousBlock Then
                    If BtrChild.nReferenceCount = 0 Then
                        listBlockNames.Add(BtrChild.mstrBlockName)
                    End If
                End If
            Next
        End If

        Dim nCurrentResCount As Integer = 0
        Dim strNameList As String = ""

        listBlockNames.Sort()
        For Each btrBlock As String In listBlockNames
            Dim btrData As BlockTabRecData = gbtrTree.GetBtrNodeByName(btrBlock)
            If Not btrData.mbAnonymousBlock Then
                If btrData.nReferenceCount = 0 Then
                    If nCurrentResCount = 0 Then
                        strNameList = btrData.mstrBlockName
                    Else
                        strNameList += "," & btrData.mstrBlockName
                    End If

                    nCurrentResCount += 1
                End If
            End If
        Next
        Dim strComment As String = "<moreinformation>" & strNameList & "</moreinformation>"
        Dim bmpPreview As System.Drawing.Bitmap = gbtrTree.GetBlockPreview(listBlockNames)
        If Not bmpPreview Is Nothing Then
            ' Save image in RoamableRootFolder + current time (to avoid name collision)
            Dim imgFilename As String = CType(acApp.GetSystemVariable("ROAMABLEROOTPREFIX"), String)
            imgFilename += DateTime.Now.Ticks.ToString() & ".bmp"
            bmpPreview.Save(imgFilename, System.Drawing.Imaging.ImageFormat.Bmp)
            strComment += "<imagepath>" & imgFilename & "</imagepath>"
        End If

        acApp.SetSystemVariable("USERS3", nCurrentResCount.ToString)
        acApp.SetSystemVariable("USERS4", strComment)
        Return
    End Sub

    ''' <summary>
    ''' Lists the non-anonymous blocks that hold at least one block reference, with a table of name,
    ''' nesting depth and direct count, and a chart of their nesting trees.
    ''' </summary>
    <CommandMethod("NestedBlockCount")>
    Public Shared Sub cmdNestedBlockCount()
        BuildBtrTree()

        Dim nCurrentResCount As Integer = 0
        Dim strNameList As String = ""

        Dim strContent As String = "Block name, Nesting depth, Reference count;"

        Dim listBlockNames As New List(Of String)
        If Not gbtrTree.mlistBlockRec Is Nothing Then
            For Each BtrChild As BlockTabRecData In gbtrTree.mlistBlockRec
                If Not BtrChild.mbAnonymousBlock Then
                    ' Holding a block reference says nothing of being inserted, so an unused block
                    ' that contains other blocks is still listed.
                    If Not BtrChild.mlstChild Is Nothing Then 'test is different from nReferenceCount>0
                        If nCurrentResCount = 0 Then
                            strNameList = BtrChild.mstrBlockName
                        Else
                            strNameList += "," & BtrChild.mstrBlockName
                        End If

                        strContent += BtrChild.mstrBlockName + "," + BtrChild.mnNestingDepth.ToString + "," + BtrChild.nReferenceCount.ToString + ";"

                        nCurrentResCount += 1

                        listBlockNames.Add(BtrChild.mstrBlockName)
                    End If
                End If
            Next
        End If

        Dim strComment As String = "<moreinformation>" & strNameList & "</moreinformation>" & "<datatable>" & strContent & "</datatable>"

        Dim imgFilename As String = CType(acApp.GetSystemVariable("ROAMABLEROOTPREFIX"), String)
        imgFilename += DateTime.Now.Ticks.ToString() & ".bmp"
        ' GetNestedBlocksChart leaves out blocks found inside another listed block, so each tree
        ' appears once, under its outermost listed block.
        Dim bmpPreview As System.Drawing.Bitmap = gbtrTree.GetNestedBlocksChart(listBlockNames)
        If Not bmpPreview Is Nothing Then
            ' Save image in RoamableRootFolder + current time (to avoid name collision)
            bmpPreview.Save(imgFilename, System.Drawing.Imaging.ImageFormat.Bmp)
            strComment += "<imagepath>" & imgFilename & "</imagepath>"
        End If

        acApp.SetSystemVariable("USERS3", nCurrentResCount.ToString)
        acApp.SetSystemVariable("USERS4", strComment)
        Return
    End Sub

    ''' <summary>
    ''' Finds the largest nesting depth among non-anonymous blocks and the blocks that reach it,
    ''' sorted; for example depths 1, 2 and 2 give 2 and two names. When every depth is 0, USERS3 is
    ''' "0" and USERS4 is empty.
    ''' </summary>
    <CommandMethod("MaxBlockNestedDepth")>
    Public Shared Sub cmdMaxNestedDepth()
        BuildBtrTree()

        Dim nMaxNesting As Integer = 0
        Dim listBlockNames As New List(Of String)

        If Not gbtrTree.mlistBlockRec Is Nothing Then
            For Each BtrChild As BlockTabRecData In gbtrTree.mlistBlockRec
                If Not BtrChild.mbAnonymousBlock Then
                    If BtrChild.mnNestingDepth > nMaxNesting Then
                        nMaxNesting = BtrChild.mnNestingDepth
                        ' A new maximum discards the names collected for the old one, so the list
                        ' ends with exactly the blocks tied at the final maximum.
                        listBlockNames.Clear()
                        listBlockNames.Add(BtrChild.mstrBlockName)
                    Else
                        If BtrChild.mnNestingDepth = nMaxNesting Then
                            listBlockNames.Add(BtrChild.mstrBlockName)
                        End If
                    End If
                End If
            Next
        End If

        listBlockNames.Sort()
        Dim strComment As String = ""

        If nMaxNesting > 0 And listBlockNames.Count > 0 Then
            ' Save image in RoamableRootFolder + current time (to avoid name collision)
            Dim imgFilename As String = CType(acApp.GetSystemVariable("ROAMABLEROOTPREFIX"), String)
            imgFilename += DateTime.Now.Ticks.ToString() & ".bmp"
            Dim bmpPreview As System.Drawing.Bitmap = gbtrTree.GetNestedBlocksChart(listBlockNames)

            If Not bmpPreview Is Nothing Then
                bmpPreview.Save(imgFilename, System.Drawing.Imaging.ImageFormat.Bmp)
                strComment += "<imagepath>" & imgFilename & "</imagepath>"
            End If

            'now add names of nested blocks
            Dim strBlockNameList As String = ""
            For Each strBlockname As String In listBlockNames
                If Len(strBlockNameList) = 0 Then
                    strBlockNameList = strBlockname
                Else
                    strBlockNameList += "," & strBlockname
                End If
            Next
            strComment += "<comment>" & strBlockNameList & "</comment>"

        End If

        acApp.SetSystemVariable("USERS3", nMaxNesting.ToString)
        acApp.SetSystemVariable("USERS4", strComment)
        Return
    End Sub

    ''' <summary>
    ''' Reads the block table directly instead of the cache, so it reflects the drawing as it is
    ''' now; it counts dynamic blocks that are neither anonymous nor layouts.
    ''' </summary>
    <CommandMethod("DynBlockCount")>
    Public Shared Sub cmdDynBlockCount()
        Dim nCurrentResCount As Integer = 0

        Dim db As Database = acApp.DocumentManager.MdiActiveDocument.Database

        Using t1 As Transaction = db.TransactionManager.StartTransaction()
            Dim acBlkTbl As BlockTable = t1.GetObject(db.BlockTableId, OpenMode.ForRead)

            For Each btrId As ObjectId In acBlkTbl
                Dim btr As BlockTableRecord = t1.GetObject(btrId, OpenMode.ForRead)

                ' Only for non-anonymous, non-layout
                If Not btr.IsAnonymous Then
                    If Not btr Is Nothing Then
                        If Not btr.IsLayout Then
                            If btr.IsDynamicBlock Then
                                nCurrentResCount += 1
                            End If
                        End If
                    End If
                End If
            Next

            t1.Commit()
        End Using

        acApp.SetSystemVariable("USERS3", nCurrentResCount.ToString)
        acApp.SetSystemVariable("USERS4", "")
        Return
    End Sub

#Region "DRAWING_UNIT"
    ''' <summary>
    ''' The wanted unit arrives in USERS4 and is converted implicitly to UnitsValue; non-anonymous
    ''' cached blocks with that unit are listed by name with a preview chart, and USERS3 holds their
    ''' count.
    ''' </summary>
    <CommandMethod("UnitBlockCount")>
    Public Shared Sub cmdUnitBlockCount()
        BuildBtrTree()

        Dim strDesiredUnit As String = acApp.GetSystemVariable("USERS4")
        Dim selectedUnit As Autodesk.AutoCAD.DatabaseServices.UnitsValue = strDesiredUnit
        Dim listBlockNames As New List(Of String)
        If Not gbtrTree.mlistBlockRec Is Nothing Then
            For Each BtrChild As BlockTabRecData In gbtrTree.mlistBlockRec
                If Not BtrChild.mbAnonymousBlock Then
                    If BtrChild.mUnits = selectedUnit Then
                        listBlockNames.Add(BtrChild.mstrBlockName)
                    End If
                End If
            Next
        End If

        Dim nCurrentResCount As Integer = 0
        Dim strComment As String = ""
        listBlockNames.Sort()
        For Each btrBlock As String In listBlockNames
            If nCurrentResCount = 0 Then
                strComment = btrBlock
            Else
                strComment += "," & btrBlock
            End If
            nCurrentResCount += 1
        Next
        Dim strFinal As String = "<moreinformation>" & strComment & "</moreinformation>"

        Dim bmpPreview As System.Drawing.Bitmap = gbtrTree.GetBlockPreview(listBlockNames)
        If Not bmpPreview Is Nothing Then
            ' Save image in RoamableRootFolder + current time (to avoid name collision)
            Dim imgFilename As String = CType(acApp.GetSystemVariable("ROAMABLEROOTPREFIX"), String)
            imgFilename += DateTime.Now.Ticks.ToString() & ".bmp"
            bmpPreview.Save(imgFilename, System.Drawing.Imaging.ImageFormat.Bmp)
            strFinal += "<imagepath>" & imgFilename & "</imagepath>"
        End If

        acApp.SetSystemVariable("USERS3", nCurrentResCount.ToString)
        acApp.SetSystemVariable("USERS4", strFinal)
        Return
    End Sub
#End Region

    ''' <summary>
    ''' One raster image definition: the source name stored in the drawing, the resolved file when
    ''' one is found, and the handles of the IMAGE entities that use it.
    ''' </summary>
    Public Class ImageRefData
        Public mstrFullFileName As String
        Public mstrSourceFile As String
        Public mbFound As Boolean
        ''' <summary>
        ''' Created empty by the constructor, so a definition that no entity uses has a count of 0
        ''' rather than Nothing.
        ''' </summary>
        Public mlstEntHandle As List(Of String)

        Sub New()
            mstrFullFileName = ""
            mstrSourceFile = ""
            mbFound = False
            mlstEntHandle = New List(Of String)
        End Sub
    End Class

    ''' <summary>
    ''' Builds one entry per image definition keyed by its source file name, then selects every
    ''' IMAGE entity and adds its handle to each entry whose key equals its definition's source name
    ''' exactly. Definitions whose file is missing stay in the list with mbFound False.
    ''' </summary>
    Public Shared Function GetRasterImageData() As List(Of KeyValuePair(Of String, ImageRefData))
        Dim RetList As New List(Of KeyValuePair(Of String, ImageRefData))

        Dim ed As Editor = acApp.DocumentManager.MdiActiveDocument.Editor
        Dim db As Database = acApp.DocumentManager.MdiActiveDocument.Database

        'get all references in RasterImageDef.GetImageDictionary, fill List
        ' The database is the active document's own, so it is not disposed here.
        Using t1 As Transaction = db.TransactionManager.StartTransaction()
            ' A drawing without any image definition has no dictionary, and the list of
            ' definitions stays empty.
            If RasterImageDef.GetImageDictionary(db).IsNull Then
                'no image definition dictionary
            Else
                Dim imgDefiDictionary As DBDictionary = t1.GetObject(RasterImageDef.GetImageDictionary(db), OpenMode.ForRead)

                For Each imgDefi As DBDictionaryEntry In imgDefiDictionary
                    Dim data As New ImageRefData()
                    Dim defId As ObjectId = imgDefi.Value
                    Dim imgDef As RasterImageDef = t1.GetObject(defId, OpenMode.ForRead)
                    Dim strKey As String = imgDef.SourceFileName

                    data.mstrSourceFile = imgDef.SourceFileName
                    data.mbFound = False
                    ' A non-empty ActiveFileName is taken to mean the file was found on disk and
                    ' gives the path the preview reads.
                    If imgDef.ActiveFileName <> "" Then
                        data.mstrFullFileName = imgDef.ActiveFileName
                        data.mbFound = True
                    End If
                    'list contains also File not found

                    RetList.Add(New KeyValuePair(Of String, ImageRefData)(strKey, data))
                Next
            End If

            ' Filter to link from RasterImages
            Dim sTypes As TypedValue() = {New TypedValue(0, "IMAGE")}
            Dim selFilter As SelectionFilter = New SelectionFilter(sTypes)
            ' SelectAll works on the active document's editor; when no IMAGE exists the status is
            ' not OK and no handles are added.
            Dim allResults As PromptSelectionResult = ed.SelectAll(selFilter)
            If (allResults.Status = PromptStatus.OK) Then
                Dim selSet As SelectionSet = allResults.Value
                For i As Integer = 0 To selSet.Count - 1
                    Dim imgObj As RasterImage = t1.GetObject(selSet(i).ObjectId, OpenMode.ForRead)
                    If Not imgObj Is Nothing Then
                        Dim imgDef As RasterImageDef = t1.GetObject(imgObj.ImageDefId, OpenMode.ForRead)
                        If Not imgDef Is Nothing Then
                            'search in RetList
                            For Each kvpItem As KeyValuePair(Of String, ImageRefData) In RetList
                                ' The match is on source name, so two definitions with the same
                                ' source name both receive the handle.
                                If kvpItem.Key = imgDef.SourceFileName Then
                                    kvpItem.Value.mlstEntHandle.Add(imgObj.Handle.ToString)
                                End If
                            Next
                        End If
                    End If
                Next
            End If

            t1.Commit()
            End Using

        Return RetList
    End Function

    ''' <summary>
    ''' Draws three 250 pixel columns (preview, file name, folder), 750 wide in all, with a 150
    ''' pixel header and a 150 pixel row per image; returns Nothing for an empty list.
    ''' </summary>
    Public Shared Function GfxGetImagesPreview(lstImageData As List(Of KeyValuePair(Of String, ImageRefData))) As System.Drawing.Bitmap


        If lstImageData.Count = 0 Then
            Return Nothing
        End If

        ' Get text color (either black or white, depending of AutoCAD theme)
        Dim textColor As System.Drawing.Color = System.Drawing.Color.Black

        ' Text
        Dim fontHeight As Integer = 8
        Dim regularfont As New System.Drawing.Font("verdana", fontHeight)
        Dim boldfont As New System.Drawing.Font("verdana", fontHeight, System.Drawing.FontStyle.Bold)
        Dim TextBrush As New System.Drawing.SolidBrush(textColor)
        Dim TextEmptyImageBrush As New System.Drawing.SolidBrush(System.Drawing.Color.DarkGray)
        Dim outlinecolor As System.Drawing.Color = System.Drawing.Color.Black
        Dim outlinewith As Single = 2.0
        Dim backcolor As System.Drawing.Color = System.Drawing.Color.White
        Dim OutLine0mPen As New System.Drawing.Pen(outlinecolor, outlinewith)
        Dim OutLine3mPen As New System.Drawing.Pen(System.Drawing.Color.DarkGray, 3.0)

        Dim textformat As New System.Drawing.StringFormat()   'needed to center text
        textformat.Alignment = System.Drawing.StringAlignment.Center 'needed to center text
        textformat.LineAlignment = System.Drawing.StringAlignment.Center 'needed to center text

        ' Sizing
        Dim heightEntry = 150
        Dim heightImg = 150
        Dim widthImg = 200
        Dim heightPreview = 120
        Dim widthPreview = widthImg ' 200

        Dim imgCount As Integer = lstImageData.Count
        Dim imgHeight As Integer = imgCount * heightImg + heightEntry
        Dim imgWidth As Integer = 750


        Dim bmp = New System.Drawing.Bitmap(imgWidth, imgHeight)
        Dim grp = System.Drawing.Graphics.FromImage(bmp)

        grp.Clear(backcolor)
        ' Write layout tab headers
        Dim yPos As Integer = 0
        Dim xPos As Integer = 0

        Dim rect As System.Drawing.Rectangle = New System.Drawing.Rectangle(xPos, yPos, 250, heightEntry)
        grp.FillRectangle(TextEmptyImageBrush, rect)
        grp.DrawString("Preview", boldfont, TextBrush, rect, textformat)

        xPos += 250
        rect = New System.Drawing.Rectangle(xPos, yPos, 250, heightEntry)
        grp.FillRectangle(TextEmptyImageBrush, rect)
        grp.DrawString("File name", boldfont, TextBrush, rect, textformat)

        xPos += 250
        rect = New System.Drawing.Rectangle(xPos, yPos, 250, heightEntry)
        grp.FillRectangle(TextEmptyImageBrush, rect)
        grp.DrawString("File path", boldfont, TextBrush, rect, textformat)

        xPos += 250
        yPos = heightEntry

        grp.DrawLine(New System.Drawing.Pen(System.Drawing.Color.Black, 2.0), 0, yPos, imgWidth, yPos)

        For Each kvpImage As KeyValuePair(Of String, ImageRefData) In lstImageData
            xPos = 0
            'first column
            Dim rcEntry As System.Drawing.Rectangle = New System.Drawing.Rectangle(xPos, yPos, 250, heightImg)
            grp.DrawRectangle(OutLine3mPen, rcEntry)
            If kvpImage.Value.mbFound Then
                rcEntry = New System.Drawing.Rectangle
                ' The preview box is 200 by 120, centred in the 250 by 150 cell: x = 25 and y =
                ' yPos + 15.
                rcEntry.X = (250 - widthPreview) / 2
                rcEntry.Y = yPos + (heightImg - heightPreview) / 2
                rcEntry.Width = widthPreview
                rcEntry.Height = heightPreview
                ' Reads the resolved file from disk; it is disposed just after drawing, which
                ' releases the file.
                Dim bmpPreview As System.Drawing.Bitmap = System.Drawing.Bitmap.FromFile(kvpImage.Value.mstrFullFileName)
                If bmpPreview Is Nothing Then Continue For

                Dim xRatio As Double = bmpPreview.Width / (widthPreview * 1.0)
                Dim yRatio As Double = bmpPreview.Height / (heightPreview * 1.0)
                ' The larger ratio decides the scale so the image fits the box with its shape
                ' kept. Example: 400 by 120 gives ratios 2 and 1, a height of 60, and 30 added to
                ' y; 100 by 240 gives 0.5 and 2, a width of 50, and x = 25 + 75 = 100.
                If xRatio > yRatio Then
                    'use height
                    Dim reducedHeight As Integer = bmpPreview.Height / xRatio
                    Dim yTranslate As Integer = (heightPreview - reducedHeight) / 2
                    rcEntry.Y += yTranslate
                    rcEntry.Height = reducedHeight
                Else
                    'use width
                    Dim reducedWidth As Integer = bmpPreview.Width / yRatio
                    Dim xTranslate As Integer = (widthPreview - reducedWidth) / 2
                    rcEntry.X += xTranslate
                    rcEntry.Width = reducedWidth
                End If
                grp.DrawImage(bmpPreview, rcEntry)
                bmpPreview.Dispose()
            Else
                ' rcEntry is still the full first cell here, so the text is centred in it.
                grp.DrawString("(not available)", regularfont, TextBrush, rcEntry, textformat)
            End If

            xPos += 250

            rcEntry = New System.Drawing.Rectangle(xPos, yPos, 250, heightImg)
            grp.DrawString(System.IO.Path.GetFileName(kvpImage.Value.mstrSourceFile), boldfont, TextBrush, rcEntry, textformat)
            grp.DrawRectangle(OutLine3mPen, rcEntry)

            xPos += 250
            rcEntry = New System.Drawing.Rectangle(xPos, yPos, 250, heightImg)
            If kvpImage.Value.mbFound Then
                ' The folder comes from the resolved file when found, otherwise from the source
                ' name stored in the drawing.
                grp.DrawString(System.IO.Path.GetDirectoryName(kvpImage.Value.mstrFullFileName), regularfont, TextBrush, rcEntry, textformat)
            Else
                grp.DrawString(System.IO.Path.GetDirectoryName(kvpImage.Value.mstrSourceFile), regularfont, TextBrush, rcEntry, textformat)
            End If
            grp.DrawRectangle(OutLine3mPen, rcEntry)

            yPos += heightImg
        Next

        yPos = heightEntry
        ' The header line is drawn last, over the row frames, and ends at imgWidth - 1 to stay
        ' inside the bitmap.
        grp.DrawLine(New System.Drawing.Pen(System.Drawing.Color.Black, 3.0), 0, yPos, imgWidth - 1, yPos)

        Return bmp
    End Function

    ''' <summary>
    ''' Counts the image definitions whose file was not found; the table lists every definition, but
    ''' only the missing ones contribute entity handles.
    ''' </summary>
    <CommandMethod("ImageNotFoundRefCount")>
    Public Shared Sub cmdNotFoundImageRefCount()
        Dim lstImageData As List(Of KeyValuePair(Of String, ImageRefData)) = GetRasterImageData()

        Dim EntityHandle As String = ""
        Dim nMissingImages As Integer = 0

        ' The title row makes str non-empty, so every row below is prefixed with ";", as in "Image
        ' file name, Status, Full file name;a.png,ok,.\a.png".
        Dim str As String = "Image file name, Status, Full file name"
        For Each imgext As KeyValuePair(Of String, ImageRefData) In lstImageData
            Dim strEntry As String = System.IO.Path.GetFileName(imgext.Value.mstrSourceFile) & ","
            If imgext.Value.mbFound Then
                strEntry += "ok"
            Else
                nMissingImages += 1
                strEntry += "missing"
                For Each strHndl As String In imgext.Value.mlstEntHandle
                    If Len(EntityHandle) = 0 Then
                        EntityHandle = strHndl
                    Else
                        EntityHandle += "," & strHndl
                    End If
                Next
            End If
            strEntry += "," & imgext.Value.mstrSourceFile
            If Len(str) > 0 Then
                str += ";" & strEntry
            Else
                str = strEntry
            End If
        Next

        acApp.SetSystemVariable("USERS3", nMissingImages.ToString)
        acApp.SetSystemVariable("USERS4", "<datatable>" & str & "</datatable><handle>" & EntityHandle & "</handle>")
    End Sub

    ''' <summary>
    ''' Lists every image definition with its status, gathers the handles of all IMAGE entities, and
    ''' adds a preview chart; USERS3 holds the number of definitions.
    ''' </summary>
    <CommandMethod("ImageRefCount")>
    Public Shared Sub cmdImageRefCount()
        Dim lstImageData As List(Of KeyValuePair(Of String, ImageRefData)) = GetRasterImageData()

        Dim EntityHandle As String = ""

        Dim str As String = "Image file name, Status, Full file name"
        For Each imgext As KeyValuePair(Of String, ImageRefData) In lstImageData
            Dim strEntry As String = System.IO.Path.GetFileName(imgext.Value.mstrSourceFile) & ","
            If imgext.Value.mbFound Then
                strEntry += "ok"
            Else
                strEntry += "missing"
            End If

            strEntry += "," & imgext.Value.mstrSourceFile

            If Len(str) > 0 Then
                str += ";" & strEntry
            Else
                str = strEntry
            End If

            For Each strHndl As String In imgext.Value.mlstEntHandle
                If Len(EntityHandle) = 0 Then
                    EntityHandle = strHndl
                Else
                    EntityHandle += "," & strHndl
                End If
            Next

        Next

        'retrieve preview (from source and from model file
        Dim strResults As String = ""
        Dim bmpPreview As System.Drawing.Bitmap = GfxGetImagesPreview(lstImageData)
        If Not bmpPreview Is Nothing Then
            ' Save image in RoamableRootFolder + current time (to avoid name collision)
            Dim imgFilename As String = CType(acApp.GetSystemVariable("ROAMABLEROOTPREFIX"), String)
            imgFilename += DateTime.Now.Ticks.ToString() & ".bmp"
            bmpPreview.Save(imgFilename, System.Drawing.Imaging.ImageFormat.Bmp)
            strResults += "<imagepath>" & imgFilename & "</imagepath>"
        End If
        strResults += "<datatable>" & str & "</datatable><handle>" & EntityHandle & "</handle>"

        acApp.SetSystemVariable("USERS3", lstImageData.Count.ToString)
        acApp.SetSystemVariable("USERS4", strResults)
    End Sub

    ''' <summary>
    ''' Source names starting with "." count as relative and are skipped; every other definition is
    ''' counted and listed with its entity handles.
    ''' </summary>
    <CommandMethod("ImageAbsPathRefCount")>
    Public Shared Sub cmdImageAbsPathRefCount()
        Dim lstImageData As List(Of KeyValuePair(Of String, ImageRefData)) = GetRasterImageData()
        Dim nCount As Integer = 0

        Dim EntityHandle As String = ""

        Dim str As String = "Image file name, Full file name"
        For Each imgext As KeyValuePair(Of String, ImageRefData) In lstImageData
            If imgext.Value.mstrSourceFile.StartsWith(".") Then Continue For

            nCount += 1

            Dim strEntry As String = System.IO.Path.GetFileName(imgext.Value.mstrSourceFile) & "," & imgext.Value.mstrFullFileName
            If Len(str) > 0 Then
                str += ";" & strEntry
            Else
                str = strEntry
            End If

            For Each strHndl As String In imgext.Value.mlstEntHandle
                If Len(EntityHandle) = 0 Then
                    EntityHandle = strHndl
                Else
                    EntityHandle += "," & strHndl
                End If
            Next
        Next

        acApp.SetSystemVariable("USERS3", nCount.ToString)
        acApp.SetSystemVariable("USERS4", "<datatable>" & str & "</datatable><handle>" & EntityHandle & "</handle>")
    End Sub

    ''' <summary>
    ''' Counts the definitions that no IMAGE entity uses; no handle tag is written, since such
    ''' definitions have none.
    ''' </summary>
    <CommandMethod("ImageNotReferencedCount")>
    Public Shared Sub cmdImageNotReferencedCount()
        Dim lstImageData As List(Of KeyValuePair(Of String, ImageRefData)) = GetRasterImageData()
        Dim nCount As Integer = 0

        Dim EntityHandle As String = ""

        Dim str As String = "Image file name, Full file name"
        For Each imgext As KeyValuePair(Of String, ImageRefData) In lstImageData
            If imgext.Value.mlstEntHandle.Count = 0 Then
                nCount += 1

                Dim strEntry As String = System.IO.Path.GetFileName(imgext.Value.mstrSourceFile) & "," & imgext.Value.mstrFullFileName
                If Len(str) > 0 Then
                    str += ";" & strEntry
                Else
                    str = strEntry
                End If
            End If
        Next

        acApp.SetSystemVariable("USERS3", nCount.ToString)
        acApp.SetSystemVariable("USERS4", "<datatable>" & str & "</datatable>")
    End Sub

    ''' <summary>
    ''' Matches the text in USERS4 anywhere in each source name, ignoring case; an empty search text
    ''' is found at index 0, so every definition matches. USERS3 reads "Ok" or "Not found", and
    ''' USERS4 carries the handles of the matching entities.
    ''' </summary>
    <CommandMethod("ImageLookup")>
    Public Shared Sub cmdImageLookup()
        Dim lstImageData As List(Of KeyValuePair(Of String, ImageRefData)) = GetRasterImageData()
        Dim strSearchPath As String = acApp.GetSystemVariable("USERS4")

        Dim nCount As Integer = 0
        Dim EntityHandle As String = ""

        Dim str As String = "Image file name, Full file name"
        For Each imgext As KeyValuePair(Of String, ImageRefData) In lstImageData
            If imgext.Key.IndexOf(strSearchPath, StringComparison.InvariantCultureIgnoreCase) < 0 Then Continue For

            nCount += 1

            Dim strEntry As String = System.IO.Path.GetFileName(imgext.Value.mstrSourceFile) & "," & imgext.Value.mstrFullFileName
            If Len(str) > 0 Then
                str += ";" & strEntry
            Else
                str = strEntry
            End If

            For Each strHndl As String In imgext.Value.mlstEntHandle
                If Len(EntityHandle) = 0 Then
                    EntityHandle = strHndl
                Else
                    EntityHandle += "," & strHndl
                End If
            Next
        Next

        If nCount > 0 Then
            acApp.SetSystemVariable("USERS3", "Ok")
        Else
            acApp.SetSystemVariable("USERS3", "Not found")
        End If
        acApp.SetSystemVariable("USERS4", "<handle>" & EntityHandle & "</handle>")
    End Sub

    ''' <summary>
    ''' Flat list of the drawing's block records, each the root of its own nesting tree, plus the
    ''' name of the document it was built from.
    ''' </summary>
    Public Class BlockTableRecTree

#Region "CLASS_BLOCKTREE"
#Region "TEST_BLOCKTABLEREC_STRUCT"
        Public mlistBlockRec As List(Of BlockTabRecData)
        Public mstrFileName As String

        Public Sub New()
        End Sub

        ''' <summary>
        ''' True when strBlockSearch occurs anywhere below the parent's direct children; the
        ''' parent's own name is not tested, so a block is a child of itself only if it appears in
        ''' its own nesting tree.
        ''' </summary>
        Public Function IsChildOf(strBlockParent As String, strBlockSearch As String) As Boolean
            'get the branch nodes, search the node with the name, does it match ?
            Dim parentNode As BlockTabRecData = GetBtrNodeByName(strBlockParent)
            If parentNode Is Nothing Then Return False

            If Not parentNode.mlstChild Is Nothing Then
                For Each nodeChild As BlockTabRecCompact In parentNode.mlstChild
                    If nodeChild.HasChild(strBlockSearch) Then Return True
                Next
            End If

            Return False
        End Function

        ''' <summary>
        ''' Recursively builds the nesting tree of the named block in the active document: the
        ''' distinct names of the blocks referenced directly inside it become children, each
        ''' expanded in turn, and a block with none is a leaf. An AutoCAD runtime error is shown in
        ''' a message box and the node is returned with the children filled so far.
        ''' </summary>
        Public Function GetNestedBtr(strBlockName As String) As BlockTabRecCompact
            Dim db As Database = acApp.DocumentManager.MdiActiveDocument.Database

            Dim blockObj As New BlockTabRecCompact
            blockObj.mstrBlockName = strBlockName

            Try
                'detect child BTR
                Dim dictChildBTR As New Dictionary(Of String, String)
                Using t1 As Transaction = db.TransactionManager.StartTransaction()
                    Dim acBlkTbl As BlockTable = t1.GetObject(db.BlockTableId, OpenMode.ForRead)
                    ' The block table indexer looks the record up by name, which is why nodes
                    ' carry names rather than ids.
                    Dim acBlkTblRec As BlockTableRecord = t1.GetObject(acBlkTbl(strBlockName), OpenMode.ForRead)
                    For Each entId As ObjectId In acBlkTblRec
                        Dim ent As Entity = t1.GetObject(entId, OpenMode.ForRead)
                        If TypeOf ent Is BlockReference Then
                            Dim bRef As BlockReference

                            bRef = TryCast(ent, BlockReference)
                            If Not bRef Is Nothing Then
                                Dim blkRef As BlockTableRecord
                                blkRef = t1.GetObject(bRef.BlockTableRecord, OpenMode.ForRead)
                                If Not blkRef Is Nothing Then
                                    If Not dictChildBTR.ContainsKey(blkRef.Name) Then
                                        'Need to ensure, no duplicated key (can occur in some drawings)
                                        dictChildBTR.Add(blkRef.Name, "")
                                    End If
                                End If
                            End If
                        End If
                    Next

                    t1.Commit()
                End Using

                'recursive processing
                If dictChildBTR.Count > 0 Then
                    blockObj.mlstChild = New List(Of BlockTabRecCompact)
                    For Each childItemName As KeyValuePair(Of String, String) In dictChildBTR
                        Dim childNode As BlockTabRecCompact = GetNestedBtr(childItemName.Key)
                        blockObj.mlstChild.Add(childNode)
                    Next
                End If

            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                MsgBox(ex.Message)
            End Try


            Return blockObj
        End Function

        ''' <summary>
        ''' The list is created before the xref and overlay records are turned away, so it exists
        ''' after the first call even if every record is skipped. Other records get their counts,
        ''' flags, units, a preview when not anonymous, and a full nesting tree of the blocks they
        ''' hold.
        ''' </summary>
        Public Sub Add(ByRef blockTabRec As BlockTableRecord)
            'ignore overlaid and attached
            If mlistBlockRec Is Nothing Then
                mlistBlockRec = New List(Of BlockTabRecData)
            End If

            If blockTabRec.IsFromExternalReference Then Return
            If blockTabRec.IsFromOverlayReference Then Return

            Dim db As Database = acApp.DocumentManager.MdiActiveDocument.Database

            'feed data
            Dim btrItem As New BlockTabRecData

            btrItem.mbtrId = blockTabRec.Id
            btrItem.mstrBlockName = blockTabRec.Name
            ' The direct count is the one the block commands filter and show; the indirect one
            ' comes from the same call with its first argument False.
            btrItem.nReferenceCount = blockTabRec.GetBlockReferenceIds(True, False).Count
            btrItem.mnIndirectReferenceCount = blockTabRec.GetBlockReferenceIds(False, False).Count
            btrItem.mbDynBlock = blockTabRec.IsDynamicBlock
            btrItem.mbAnonymousBlock = blockTabRec.IsAnonymous
            btrItem.mUnits = blockTabRec.Units

            If Not btrItem.mbAnonymousBlock Then
                Dim myBitmap As System.Windows.Media.Imaging.BitmapSource
                ' a thumbnail from layout is also possible
                myBitmap = Autodesk.AutoCAD.Windows.Data.CMLContentSearchPreviews.GetBlockTRThumbnail(blockTabRec)
                btrItem.mimgPreview = ImageSrcToGdi(myBitmap)
            Else
                btrItem.mimgPreview = Nothing
            End If

            'Get child item
            Try
                Dim dictChildBTR As New Dictionary(Of String, String)
                Using t1 As Transaction = db.TransactionManager.StartTransaction()
                    For Each entId As ObjectId In blockTabRec
                        Dim ent As Entity = t1.GetObject(entId, OpenMode.ForRead)
                        If TypeOf ent Is BlockReference Then
                            Dim bRef As BlockReference

                            bRef = TryCast(ent, BlockReference)
                            If Not bRef Is Nothing Then
                                Dim blkRef As BlockTableRecord
                                blkRef = t1.GetObject(bRef.BlockTableRecord, OpenMode.ForRead)
                                If Not blkRef Is Nothing Then
                                    ' The dictionary keeps each nested block name once, however
                                    ' many inserts of it the block holds.
                                    If Not dictChildBTR.ContainsKey(blkRef.Name) Then
                                        dictChildBTR.Add(blkRef.Name, "")
                                    End If
                                End If
                            End If
                        End If
                    Next

                    t1.Commit()
                End Using

                If dictChildBTR.Count > 0 Then
                    btrItem.mlstChild = New List(Of BlockTabRecCompact)
                    For Each childItemName As KeyValuePair(Of String, String) In dictChildBTR
                        ' Each child is expanded through GetNestedBtr, so a block nested in
                        ' several places is expanded again under each of them.
                        Dim childNode As BlockTabRecCompact = GetNestedBtr(childItemName.Key)
                        btrItem.mlstChild.Add(childNode)
                    Next
                End If

            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                MsgBox(ex.Message)
            End Try

            'fill array
            mlistBlockRec.Add(btrItem)

            Return
        End Sub

        Public Sub EvaluateNestingDepth()
            'loop through all tree
            If mlistBlockRec Is Nothing Then Return

            ' Each block computes its own depth from its child tree; none depends on another's
            ' result.
            For Each itemBlock As BlockTabRecData In mlistBlockRec
                itemBlock.EvaluateNestingDepth()
            Next
        End Sub

        Public Sub Enumerate()
            If mlistBlockRec Is Nothing Then Return

            ' Each block's tree is numbered on its own, from 2, since every block's chart has its
            ' own root with id 1.
            For Each itemBtrData As BlockTabRecData In mlistBlockRec
                itemBtrData.EnumerateChildNodes()
            Next

        End Sub

        ''' <summary>
        ''' Linear search for the first entry whose name matches exactly, case included; Nothing
        ''' when there is no list or no match.
        ''' </summary>
        Public Function GetBtrNodeByName(strBlockName As String) As BlockTabRecData
            If mlistBlockRec Is Nothing Then Return Nothing

            For Each BtrChild As BlockTabRecData In mlistBlockRec
                If BtrChild.mstrBlockName.Equals(strBlockName) Then
                    Return BtrChild
                End If
            Next

            Return Nothing
        End Function

        Public Function GetBtrNodeImageByName(strBlockName As String) As System.Drawing.Image
            If mlistBlockRec Is Nothing Then Return Nothing

            For Each BtrChild As BlockTabRecData In mlistBlockRec
                If BtrChild.mstrBlockName.Equals(strBlockName) Then
                    If BtrChild.mimgPreview Is Nothing Then Return Nothing

                    ' A clone is returned so that the caller can save or dispose it without
                    ' touching the cached preview.
                    Return DirectCast(BtrChild.mimgPreview.Clone(), System.Drawing.Image)
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' For each listed block that holds other blocks and lies inside no other listed block,
        ''' renders its nesting tree through GraphTreeBuilder with reference counts and thumbnails,
        ''' then places the renderings side by side, tallest first. Example: renderings of 300 by
        ''' 200 and 150 by 400 give a 450 by 400 bitmap with the 150 pixel wide one on the left.
        ''' </summary>
        Public Function GetNestedBlocksChart(lstBlockName As List(Of String)) As System.Drawing.Image
            'filter blocks those are child of other block
            '   be prepared to have the child in another order than the parent
            '       so IsChildOf absolutely need to scan for all
            If lstBlockName.Count = 0 Then Return Nothing

            Dim lstEquivalentImg As New List(Of System.Drawing.Bitmap)
            For Each lsbStr As String In lstBlockName
                Dim lsbElement As BlockTabRecData = GetBtrNodeByName(lsbStr)
                If lsbElement.mbAnonymousBlock Then Continue For

                If Not lsbElement.mlstChild Is Nothing Then
                    'parent element is always a reference block
                    'is current block searched as child of a referenced block
                    Dim bOrphanBlock As Boolean = True
                    For Each blockRefStr As String In lstBlockName
                        ' Every listed name is tested, the block's own included; IsChildOf starts
                        ' from the children, so the block does not hide itself.
                        If IsChildOf(blockRefStr, lsbStr) Then bOrphanBlock = False
                    Next
                    If Not bOrphanBlock Then Continue For 'block already in reference, skip

                    'we create and enumerate the tree
                    Dim dtBtrItems As System.Data.DataTable = lsbElement.TreeToTable()
                    For Each dtr As System.Data.DataRow In dtBtrItems.Rows
                        Dim strBlockItem As String = dtr.Item("nodeNote")
                        Dim btrRefNode As BlockTabRecData = GetBtrNodeByName(strBlockItem)
                        If btrRefNode IsNot Nothing Then
                            ' The note holds the block name; rows whose name is not in the cache,
                            ' such as xref blocks that Add leaves out, get an empty description.
                            dtr.Item("nodeDescription") = "Reference count : " & btrRefNode.nReferenceCount.ToString
                        Else
                            dtr.Item("nodeDescription") = ""
                        End If

                        Dim imgPreview As System.Drawing.Image = GetBtrNodeImageByName(strBlockItem)
                        If Not imgPreview Is Nothing Then
                            Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream

                            ' The thumbnail is stored as GIF bytes in the thumbnail column, as
                            ' XrefNode.TreeToTable does.
                            imgPreview.Save(ms, System.Drawing.Imaging.ImageFormat.Gif)
                            dtr.Item("thumbnail") = ms.ToArray()
                            ms.Close()
                        End If

                    Next

                    Dim tree As New GraphTreeBuilder(dtBtrItems)
                    Dim img As System.Drawing.Image = System.Drawing.Image.FromStream(tree.GenerateTree(-1, -1, "1", System.Drawing.Imaging.ImageFormat.Bmp))
                    lstEquivalentImg.Add(img)
                End If
            Next

            ' Sort the image, highest first
            If lstBlockName.Count > 0 Then
                ' The sort is by height, largest first, and keeps the original order among equal
                ' heights.
                lstEquivalentImg = (From imgItem In lstEquivalentImg Order By imgItem.Height Descending).ToList
            End If

            If lstEquivalentImg.Count = 0 Then Return Nothing

            Dim wd As Integer = 0
            Dim ht As Integer = 0
            Dim wdfinal As Integer = 0
            ' The final width is the sum of all rendering widths and the height the tallest one,
            ' so each rendering sits at y = 0 with its own width.
            For Each imgItem As System.Drawing.Bitmap In lstEquivalentImg
                If imgItem.Width > wd Then
                    wd = imgItem.Width
                End If

                If imgItem.Height > ht Then
                    ht = imgItem.Height
                End If

                wdfinal += imgItem.Width
            Next

            Dim htfinal = ht
            Dim bmp = New System.Drawing.Bitmap(wdfinal, htfinal)
            Dim grp = System.Drawing.Graphics.FromImage(bmp)
            grp.Clear(System.Drawing.Color.White)

            Dim x As Integer = 0
            For Each imgItem As System.Drawing.Bitmap In lstEquivalentImg
                grp.DrawImage(imgItem, x, 0)
                x += imgItem.Width
            Next

            GetNestedBlocksChart = bmp
        End Function

        ''' <summary>
        ''' Draws a three-column table (preview, name, direct reference count) with one row per
        ''' name, in the order given; a block without a preview gets a row with no preview and no
        ''' frame in its first cell.
        ''' </summary>
        Public Function GetBlockPreview(lstBlockName As List(Of String)) As System.Drawing.Image
            'get max width and height, total size
            'creates a bitmap
            Dim nMaxWd As Integer = 0
            Dim nMaxHt As Integer = 0
            For Each BtrChild As String In lstBlockName
                ' Each name is looked up in the cache by exact name; the names passed in come from
                ' the cache itself.
                Dim btrData As BlockTabRecData = GetBtrNodeByName(BtrChild)

                If Not btrData.mimgPreview Is Nothing Then
                    If btrData.mimgPreview.Width > nMaxWd Then
                        nMaxWd = btrData.mimgPreview.Width
                    End If

                    If btrData.mimgPreview.Height > nMaxHt Then
                        nMaxHt = btrData.mimgPreview.Height
                    End If
                End If
            Next

            'fixed values
            Dim margeExt As Integer = 20 ' external marge around entries
            Dim margeInt As Integer = 20 ' something like cell padding
            Dim wdName As Integer = 200 ' width of block name
            Dim wdCount As Integer = 100 ' width of reference count    

            'params for bitmap
            Dim nFinalWd As Integer = 2 * margeExt + nMaxWd
            Dim nRectHt As Integer = 2 * margeInt + nMaxHt
            Dim headHt As Integer = nRectHt / 2
            ' With previews up to 100 x 80, nFinalWd is 140, nRectHt 120 and headHt 60. The width
            ' is 140 + 200 + 100 = 440, and the height is 120 per row plus 60.
            Dim nFinalWdTotal As Integer = nFinalWd + wdName + wdCount
            Dim nFinalHtTotal As Integer = (2 * margeInt + nMaxHt) * (lstBlockName.Count) + headHt

            'start drawing
            'total picture size : [nFinalWd , 2 * margeInt + nMaxHt ]
            'preview size : [nMaxWd , nMaxHt]

            ' Get text color (either black or white, depending of AutoCAD theme)
            Dim textColor As System.Drawing.Color = System.Drawing.Color.Black

            ' Text
            Dim fontHeight As Integer = 8
            Dim regularfont As New System.Drawing.Font("verdana", fontHeight)
            Dim boldfont As New System.Drawing.Font("verdana", fontHeight, System.Drawing.FontStyle.Bold)
            Dim TextBrush As New System.Drawing.SolidBrush(textColor)
            Dim TextEmptyImageBrush As New System.Drawing.SolidBrush(System.Drawing.Color.DarkGray)
            Dim outlinecolor As System.Drawing.Color = System.Drawing.Color.Black
            Dim outlinewith As Single = 2.0
            Dim backcolor As System.Drawing.Color = System.Drawing.Color.White
            Dim OutLine0mPen As New System.Drawing.Pen(outlinecolor, outlinewith)
            Dim OutLine3mPen As New System.Drawing.Pen(System.Drawing.Color.DarkGray, 3.0)

            Dim textformat As New System.Drawing.StringFormat()   'needed to center text
            textformat.Alignment = System.Drawing.StringAlignment.Center 'needed to center text
            textformat.LineAlignment = System.Drawing.StringAlignment.Center 'needed to center text

            Dim bmp = New System.Drawing.Bitmap(nFinalWdTotal, nFinalHtTotal)
            Dim grp = System.Drawing.Graphics.FromImage(bmp)

            grp.Clear(System.Drawing.Color.White)

            ' Write layout tab headers
            Dim yPos As Integer = 0
            Dim xPos As Integer = 0

            Dim rect As System.Drawing.Rectangle = New System.Drawing.Rectangle(xPos, yPos, nFinalWd, headHt)
            grp.FillRectangle(TextEmptyImageBrush, rect)
            grp.DrawString("Preview", boldfont, TextBrush, rect, textformat)

            xPos += nFinalWd
            rect = New System.Drawing.Rectangle(xPos, yPos, wdName, headHt)
            grp.FillRectangle(TextEmptyImageBrush, rect)
            grp.DrawString("Name", boldfont, TextBrush, rect, textformat)

            xPos += wdName
            rect = New System.Drawing.Rectangle(xPos, yPos, wdCount, headHt)
            grp.FillRectangle(TextEmptyImageBrush, rect)
            grp.DrawString("Count", boldfont, TextBrush, rect, textformat)

            xPos += wdName
            yPos += headHt

            For Each BtrChild As String In lstBlockName
                Dim btrData As BlockTabRecData = GetBtrNodeByName(BtrChild)
                xPos = 0
                If Not btrData.mimgPreview Is Nothing Then
                    ' Every preview is scaled into the same box of the largest preview size,
                    ' starting 20 pixels in from the cell's left and top edges.
                    grp.DrawImage(btrData.mimgPreview, xPos + margeExt, yPos + margeInt, nMaxWd, nMaxHt)
                    rect = New System.Drawing.Rectangle(xPos, yPos, nFinalWd, nRectHt)
                    grp.DrawRectangle(OutLine3mPen, rect)
                End If

                xPos += nFinalWd
                rect = New System.Drawing.Rectangle(xPos, yPos, wdName, nRectHt)
                grp.DrawString(btrData.mstrBlockName, regularfont, TextBrush, rect, textformat)
                grp.DrawRectangle(OutLine3mPen, rect)

                xPos += wdName
                rect = New System.Drawing.Rectangle(xPos, yPos, wdCount, nRectHt)
                grp.DrawString(btrData.nReferenceCount.ToString, regularfont, TextBrush, rect, textformat)
                grp.DrawRectangle(OutLine3mPen, rect)

                yPos += nRectHt
            Next

            Return bmp
        End Function

#End Region

#End Region
    End Class

End Class
