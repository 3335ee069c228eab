' Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices namespace. AutoCAD is not rebuilt: this
' holds only the members that the add-in calls, and reads a plain text drawing file (see README.md)
' in place of DWG.
Imports System.Drawing
Imports System.IO

Namespace Autodesk.AutoCAD.DatabaseServices
    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Enum FileOpenMode
        OpenForReadAndWriteNoShare = 2
        OpenForReadAndAllShare = 3
    End Enum

    Public Enum XrefStatus
        Resolved = 1
        Unreferenced = 3
        FileNotFound = 4
        Unresolved = 5
    End Enum

    ''' <summary>The numbers of AutoCAD's INSUNITS.</summary>
    Public Enum UnitsValue
        Undefined = 0
        Inches = 1
        Feet = 2
        Miles = 3
        Millimeters = 4
        Centimeters = 5
        Meters = 6
        Kilometers = 7
    End Enum

    Public Structure Handle
        Private ReadOnly mValue As Long

        Friend Sub New(value As Long)
            mValue = value
        End Sub

        Public Overrides Function ToString() As String
            Return mValue.ToString("X")
        End Function
    End Structure

    ''' <summary>Points at its object, so ids are unique across every database of the run.</summary>
    Public Structure ObjectId
        Public Shared ReadOnly Null As ObjectId
        Friend ReadOnly Target As DBObject

        Friend Sub New(obj As DBObject)
            Target = obj
        End Sub

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Target Is Nothing
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return Target.Handle
            End Get
        End Property
    End Structure

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
    End Class

    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Integer
        Public ReadOnly Property Value As Object

        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = typeCode
            Me.Value = value
        End Sub
    End Structure

    Public Class DBObject
        Friend Database As Database
        Friend mHandle As Handle

        Public ReadOnly Property Id As ObjectId
            Get
                Return New ObjectId(Me)
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return mHandle
            End Get
        End Property
    End Class

    Public MustInherit Class Entity
        Inherits DBObject

        Friend MustOverride ReadOnly Property DxfName As String
    End Class

    Public Class BlockReference
        Inherits Entity

        Public Property BlockTableRecord As ObjectId

        Friend Overrides ReadOnly Property DxfName As String = "INSERT"
    End Class

    Public Class MText
        Inherits Entity

        Public Property Contents As String

        Friend Overrides ReadOnly Property DxfName As String = "MTEXT"
    End Class

    Public Class RasterImage
        Inherits Entity

        Public Property ImageDefId As ObjectId

        Friend Overrides ReadOnly Property DxfName As String = "IMAGE"
    End Class

    Public Class RasterImageDef
        Inherits DBObject

        ''' <summary>The path as the drawing writes it.</summary>
        Public Property SourceFileName As String

        ''' <summary>The full path of the image file when it is there, else "".</summary>
        Public ReadOnly Property ActiveFileName As String
            Get
                ' Only the drawing's own folder, or the path itself when it is rooted, is tried.
                ' AutoCAD also searches its support and project paths for the image.
                Return Database.FindFile(SourceFileName)
            End Get
        End Property

        Public Shared Function GetImageDictionary(db As Database) As ObjectId
            If db.ImageDictionary Is Nothing Then Return ObjectId.Null
            Return db.ImageDictionary.Id
        End Function
    End Class

    Public Structure DBDictionaryEntry
        Public ReadOnly Property Key As String
        Public ReadOnly Property Value As ObjectId

        Friend Sub New(key As String, value As ObjectId)
            Me.Key = key
            Me.Value = value
        End Sub
    End Structure

    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable

        Friend ReadOnly Entries As New List(Of DBDictionaryEntry)

        Friend Function Item(key As String) As DBObject
            Return Entries.First(Function(entry) String.Equals(entry.Key, key, StringComparison.OrdinalIgnoreCase)).Value.Target
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Entries.GetEnumerator()
        End Function
    End Class

    Public Class BlockTable
        Inherits DBObject
        Implements IEnumerable

        Friend ReadOnly Records As New List(Of BlockTableRecord)

        ''' <summary>Names ignore case; a name the table lacks throws.</summary>
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim record As BlockTableRecord = Records.Find(Function(btr) String.Equals(btr.Name, name, StringComparison.OrdinalIgnoreCase))
                If record Is Nothing Then Throw New Runtime.Exception("eKeyNotFound: " & name)
                Return record.Id
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Records.Select(Function(btr) btr.Id).GetEnumerator()
        End Function
    End Class

    Public Class BlockTableRecord
        Inherits DBObject
        Implements IEnumerable

        Public Shared ReadOnly ModelSpace As String = "*Model_Space"

        Friend ReadOnly Entities As New List(Of Entity)
        Friend XrefDatabase As Database
        Friend XrefStatus As XrefStatus = XrefStatus.Unresolved

        Public Property Name As String
        Public Property IsDynamicBlock As Boolean
        Public Property IsFromExternalReference As Boolean
        Public Property IsFromOverlayReference As Boolean
        Public Property PathName As String = ""
        Public Property Units As UnitsValue
        Public Property LayoutId As ObjectId

        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Not LayoutId.IsNull
            End Get
        End Property

        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return Name.StartsWith("*") AndAlso Not IsLayout
            End Get
        End Property

        Public Function AppendEntity(ent As Entity) As ObjectId
            Database.Add(ent)
            Entities.Add(ent)
            Return ent.Id
        End Function

        ''' <summary>
        ''' The references to this block wherever they stand; unless directOnly, also, level by
        ''' level, the references of the blocks whose definitions hold them.
        ''' </summary>
        Public Function GetBlockReferenceIds(directOnly As Boolean, forceValidity As Boolean) As ObjectIdCollection
            Dim ids As New ObjectIdCollection
            Dim level As New List(Of BlockTableRecord) From {Me}
            Do While level.Count > 0
                Dim owners As New List(Of BlockTableRecord)
                For Each owner As BlockTableRecord In Database.BlockTable.Records
                    For Each ent As Entity In owner.Entities
                        Dim ref As BlockReference = TryCast(ent, BlockReference)
                        If ref IsNot Nothing AndAlso level.Contains(ref.BlockTableRecord.Target) Then
                            ids.Add(ref.Id)
                            If Not owner.IsLayout Then owners.Add(owner)
                        End If
                    Next
                Next
                If directOnly Then Exit Do
                level = owners
            Loop
            Return ids
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Entities.Select(Function(ent) ent.Id).GetEnumerator()
        End Function
    End Class

    Public Class Layout
        Inherits DBObject

        Friend ThumbnailFile As String

        Public Property LayoutName As String

        Public ReadOnly Property Thumbnail As Bitmap
            Get
                Return Database.ReadPicture(ThumbnailFile)
            End Get
        End Property
    End Class

    Public Class DatabaseSummaryInfo
        Friend ReadOnly CustomProperties As New List(Of KeyValuePair(Of String, String))

        Public Property LastSavedBy As String = ""
    End Class

    Public Class DatabaseSummaryInfoBuilder
        Public ReadOnly Property CustomProperties As New Specialized.StringDictionary

        Public Sub New(summaryInfo As DatabaseSummaryInfo)
            For Each pair As KeyValuePair(Of String, String) In summaryInfo.CustomProperties
                CustomProperties(pair.Key) = pair.Value
            Next
        End Sub
    End Class

    Public Class XrefGraphNode
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Name As String
        Public ReadOnly Property BlockTableRecordId As ObjectId
        Public ReadOnly Property IsNested As Boolean
        Public ReadOnly Property XrefStatus As XrefStatus

        Friend Sub New(db As Database, name As String, btrId As ObjectId, nested As Boolean, status As XrefStatus)
            Database = db
            Me.Name = name
            BlockTableRecordId = btrId
            IsNested = nested
            XrefStatus = status
        End Sub
    End Class

    Public Class XrefGraph
        Friend ReadOnly Nodes As New List(Of XrefGraphNode)

        Public ReadOnly Property NumNodes As Integer
            Get
                Return Nodes.Count
            End Get
        End Property

        Public Function GetXrefNode(index As Integer) As XrefGraphNode
            Return Nodes(index)
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable

        ''' <summary>Opens an object of any database; a null id throws.</summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            ' The mode is ignored. The same object comes back ready for both reading and writing,
            ' with none of AutoCAD's eNotOpenForWrite checks when a read-opened object is changed.
            If id.IsNull Then Throw New Runtime.Exception("eNullObjectId")
            Return id.Target
        End Function

        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            ' openErased is ignored and the call behaves exactly like the two-argument overload.
            Return GetObject(id, mode)
        End Function

        ''' <summary>
        ''' This stub does nothing here. In AutoCAD this call is needed to make a newly appended
        ''' object part of the transaction.
        ''' </summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub

        ''' <summary>
        ''' Commit and Dispose both do nothing, so every change stays whether or not the transaction
        ''' commits. AutoCAD rolls back a transaction that is disposed without Commit.
        ''' </summary>
        Public Sub Commit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    Public NotInheritable Class SymbolUtilityServices
        Public Shared Function GetBlockModelSpaceId(db As Database) As ObjectId
            Return db.BlockTable(BlockTableRecord.ModelSpace)
        End Function
    End Class

    Public NotInheritable Class HostApplicationServices
        Public Shared ReadOnly Property WorkingDatabase As Database
            Get
                ' This is always the active document's database. In AutoCAD WorkingDatabase can
                ' also be set to another database, which this stub does not allow.
                Return ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database
            End Get
        End Property
    End Class

    Public Class Database
        Implements IDisposable

        Friend ReadOnly BlockTable As New BlockTable
        Friend ReadOnly Layouts As New DBDictionary
        Friend ImageDictionary As DBDictionary
        Private mThumbnailFile As String
        Private mNextHandle As Long = 1
        Private mInput As FileStream

        Public ReadOnly Property TransactionManager As New TransactionManager
        Public ReadOnly Property SummaryInfo As New DatabaseSummaryInfo
        Public ReadOnly Property Filename As String = ""

        ''' <summary>Holds the block record *Model_Space and its layout Model.</summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            ' Both arguments are ignored, so every database starts with *Model_Space and the
            ' layout Model. AutoCAD's Database(False, True) starts empty and ready for
            ' ReadDwgFile.
            Add(BlockTable)
            Add(Layouts)
            Dim modelSpace As New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace, .LayoutId = AddLayout("Model")}
            BlockTable.Records.Add(Add(modelSpace))
        End Sub

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return BlockTable.Id
            End Get
        End Property

        Public ReadOnly Property LayoutDictionaryId As ObjectId
            Get
                Return Layouts.Id
            End Get
        End Property

        Public ReadOnly Property ThumbnailBitmap As Bitmap
            Get
                Return ReadPicture(mThumbnailFile)
            End Get
        End Property

        ''' <summary>Gives the object its handle and its place in this database.</summary>
        Friend Function Add(Of T As DBObject)(obj As T) As T
            obj.Database = Me
            obj.mHandle = New Handle(mNextHandle)
            mNextHandle += 1
            Return obj
        End Function

        Private Function AddLayout(name As String) As ObjectId
            Dim newLayout As Layout = Add(New Layout With {.LayoutName = name})
            Layouts.Entries.Add(New DBDictionaryEntry(name, newLayout.Id))
            Return newLayout.Id
        End Function

        ''' <summary>A path taken as written when rooted, else from this drawing's folder: its full path when the file is there, else "".</summary>
        Friend Function FindFile(path As String) As String
            Dim fullPath As String = IO.Path.GetFullPath(IO.Path.Combine(IO.Path.GetDirectoryName(Filename), path))
            If File.Exists(fullPath) Then Return fullPath
            Return ""
        End Function

        ''' <summary>A new bitmap read from a picture file of the drawing, or Nothing.</summary>
        Friend Function ReadPicture(path As String) As Bitmap
            Dim fullPath As String = If(path Is Nothing, "", FindFile(path))
            If fullPath = "" Then Return Nothing
            Using picture As Image = Image.FromFile(fullPath)
                Return New Bitmap(picture)
            End Using
        End Function

        Private Function Record(name As String) As BlockTableRecord
            Return BlockTable(name).Target
        End Function

        ''' <summary>
        ''' Reads the plain text drawing file that stands in for DWG (see README.md). The file stays
        ''' open, read-write and unshared or read-only and shared as the mode asks, until CloseInput.
        ''' </summary>
        Public Sub ReadDwgFile(fileName As String, mode As FileOpenMode, allowCPConversion As Boolean, password As String)
            ' allowCPConversion and password are ignored.
            _Filename = IO.Path.GetFullPath(fileName)
            Dim noShare As Boolean = mode = FileOpenMode.OpenForReadAndWriteNoShare
            mInput = New FileStream(_Filename, FileMode.Open, If(noShare, FileAccess.ReadWrite, FileAccess.Read), If(noShare, FileShare.None, FileShare.ReadWrite))
            For Each line As String In New StreamReader(mInput).ReadToEnd().Split({vbCrLf, vbLf}, StringSplitOptions.None).Skip(1)
                Dim words As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                If words.Length = 0 Then Continue For
                Dim owner As String = If(words.Length > 2, words(2), BlockTableRecord.ModelSpace)
                Select Case words(0)
                    Case "LASTSAVEDBY"
                        SummaryInfo.LastSavedBy = words(1)
                    Case "PROPERTY"
                        SummaryInfo.CustomProperties.Add(New KeyValuePair(Of String, String)(words(1), String.Join(" ", words.Skip(2))))
                    Case "THUMBNAIL"
                        mThumbnailFile = words(1)
                    Case "LAYOUT"
                        If Not words(1).Equals("Model", StringComparison.OrdinalIgnoreCase) Then AddLayout(words(1))
                        If words.Length > 2 Then CType(Layouts.Item(words(1)), Layout).ThumbnailFile = words(2)
                    Case "BLOCK"
                        Dim unitsAt As Integer = Array.IndexOf(words, "UNITS")
                        BlockTable.Records.Add(Add(New BlockTableRecord With {
                            .Name = words(1),
                            .Units = If(unitsAt > 0, CInt(words(unitsAt + 1)), UnitsValue.Undefined),
                            .IsDynamicBlock = words.Contains("DYNAMIC")}))
                    Case "XREF"
                        BlockTable.Records.Add(Add(New BlockTableRecord With {
                            .Name = words(1), .PathName = words(2),
                            .IsFromExternalReference = True, .IsFromOverlayReference = words.Contains("OVERLAY")}))
                    Case "IMAGEDEF"
                        If ImageDictionary Is Nothing Then ImageDictionary = Add(New DBDictionary)
                        ImageDictionary.Entries.Add(New DBDictionaryEntry(words(1), Add(New RasterImageDef With {.SourceFileName = words(2)}).Id))
                    Case "INSERT"
                        Record(owner).AppendEntity(New BlockReference With {.BlockTableRecord = BlockTable(words(1))})
                    Case "IMAGE"
                        Record(owner).AppendEntity(New RasterImage With {.ImageDefId = ImageDictionary.Item(words(1)).Id})
                End Select
            Next
        End Sub

        ''' <summary>Reads each xref's file, with its own xrefs, into a database of its own.</summary>
        Public Sub ResolveXrefs(useThreadEngine As Boolean, doNewOnly As Boolean)
            ' useThreadEngine and doNewOnly are ignored, so every xref is looked up and read again
            ' on each call. AutoCAD's doNewOnly limits the work to xrefs not yet resolved.
            For Each xref As BlockTableRecord In BlockTable.Records.Where(Function(btr) btr.IsFromExternalReference)
                Dim fullPath As String = FindFile(xref.PathName)
                xref.XrefDatabase = Nothing
                xref.XrefStatus = XrefStatus.FileNotFound
                If fullPath <> "" Then
                    xref.XrefDatabase = New Database(False, True)
                    xref.XrefDatabase.ReadDwgFile(fullPath, FileOpenMode.OpenForReadAndAllShare, False, "")
                    xref.XrefDatabase.CloseInput(True)
                    xref.XrefDatabase.ResolveXrefs(useThreadEngine, doNewOnly)
                    xref.XrefStatus = If(xref.GetBlockReferenceIds(True, False).Count = 0, XrefStatus.Unreferenced, XrefStatus.Resolved)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Node 0 is this drawing, then one node per xref of it, then below each resolved xref the
        ''' xrefs of its drawing at every depth, marked nested.
        ''' </summary>
        Public Function GetHostDwgXrefGraph(includeGhosts As Boolean) As XrefGraph
            ' includeGhosts is ignored.
            Dim graph As New XrefGraph
            graph.Nodes.Add(New XrefGraphNode(Me, IO.Path.GetFileNameWithoutExtension(Filename), ObjectId.Null, False, XrefStatus.Resolved))
            AddXrefNodes(graph, False)
            Return graph
        End Function

        Private Sub AddXrefNodes(graph As XrefGraph, nested As Boolean)
            Dim xrefs As List(Of BlockTableRecord) = BlockTable.Records.Where(Function(btr) btr.IsFromExternalReference).ToList()
            For Each xref As BlockTableRecord In xrefs
                graph.Nodes.Add(New XrefGraphNode(xref.XrefDatabase, xref.Name, xref.Id, nested, xref.XrefStatus))
            Next
            For Each xref As BlockTableRecord In xrefs.Where(Function(btr) btr.XrefDatabase IsNot Nothing)
                xref.XrefDatabase.AddXrefNodes(graph, True)
            Next
        End Sub

        ''' <summary>Closes the drawing file; what was read stays.</summary>
        Public Sub CloseInput(closeFile As Boolean)
            ' closeFile is ignored and the file is always closed. In AutoCAD, false leaves the
            ' file open.
            mInput?.Dispose()
        End Sub

        ''' <summary>Closes the drawing file and ends the database: a later transaction on it fails.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            CloseInput(True)
            _TransactionManager = Nothing
        End Sub
    End Class
End Namespace
