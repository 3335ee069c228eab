' Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices namespace: the open documents and
' the system variables. AutoCAD is not rebuilt: this holds only the members that the add-in and
' the host call.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace Autodesk.AutoCAD.ApplicationServices
    Public Class Document
        ''' <summary>The full path of the drawing file.</summary>
        Public ReadOnly Property Name As String
        Public ReadOnly Property Database As DatabaseServices.Database
        Public ReadOnly Property Editor As EditorInput.Editor

        Friend Sub New(fileName As String)
            Name = fileName
            Database = New DatabaseServices.Database(False, True)
            Database.ReadDwgFile(fileName, FileOpenMode.OpenForReadAndAllShare, False, "")
            Database.CloseInput(True)
            Editor = New EditorInput.Editor(Database)
        End Sub
    End Class

    Public Class DocumentCollection
        Implements IEnumerable

        Private ReadOnly mDocuments As New List(Of Document)

        Public Property MdiActiveDocument As Document

        ''' <summary>Opens a drawing file as the active document, as a user opening it in AutoCAD.</summary>
        Public Function Open(fileName As String) As Document
            Dim doc As New Document(IO.Path.GetFullPath(fileName))
            mDocuments.Add(doc)
            MdiActiveDocument = doc
            Return doc
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mDocuments.GetEnumerator()
        End Function
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core
    Public NotInheritable Class Application
        Private Shared ReadOnly mVariables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"USERS1", ""}, {"USERS2", ""}, {"USERS3", ""}, {"USERS4", ""}, {"USERS5", ""}}

        Public Shared ReadOnly Property DocumentManager As New DocumentCollection

        ''' <summary>Nothing for a variable that was never set.</summary>
        Public Shared Function GetSystemVariable(name As String) As Object
            Dim value As Object = Nothing
            mVariables.TryGetValue(name, value)
            Return value
        End Function

        Public Shared Sub SetSystemVariable(name As String, value As Object)
            mVariables(name) = value
        End Sub
    End Class
End Namespace
