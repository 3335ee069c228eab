' Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput namespace: selection of the entities of
' model space by type. AutoCAD is not rebuilt: this holds only the members that the add-in calls.
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.EditorInput
    Public Enum PromptStatus
        [Error] = -5001
        OK = 5100
    End Enum

    Public Class Editor
        Private ReadOnly mDatabase As Database

        Friend Sub New(db As Database)
            mDatabase = db
        End Sub

        ''' <summary>Selects the entities of model space that the filter accepts; Error when none is.</summary>
        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Dim modelSpace As BlockTableRecord = SymbolUtilityServices.GetBlockModelSpaceId(mDatabase).Target
            Dim selected As List(Of ObjectId) = modelSpace.Entities.Where(AddressOf filter.Accepts).Select(Function(ent) ent.Id).ToList()
            If selected.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(selected))
        End Function
    End Class

    ''' <summary>Filters by entity type: the DXF group code 0 and the entity's DXF name.</summary>
    Public Class SelectionFilter
        Private ReadOnly mValues As TypedValue()

        Public Sub New(values As TypedValue())
            mValues = values
        End Sub

        Friend Function Accepts(ent As Entity) As Boolean
            Return mValues.All(Function(tv) tv.TypeCode <> 0 OrElse String.Equals(CStr(tv.Value), ent.DxfName, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class PromptSelectionResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet

        Friend Sub New(status As PromptStatus, value As SelectionSet)
            Me.Status = status
            Me.Value = value
        End Sub
    End Class

    Public Class SelectionSet
        Private ReadOnly mIds As List(Of ObjectId)

        Friend Sub New(ids As List(Of ObjectId))
            mIds = ids
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mIds.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As SelectedObject
            Get
                Return New SelectedObject(mIds(index))
            End Get
        End Property
    End Class

    Public Class SelectedObject
        Public ReadOnly Property ObjectId As ObjectId

        Friend Sub New(id As ObjectId)
            ObjectId = id
        End Sub
    End Class
End Namespace
