' Stand-in for AutoCAD's Autodesk.AutoCAD.Runtime namespace. AutoCAD is not rebuilt: this holds
' only the members that the add-in calls.
Namespace Autodesk.AutoCAD.Runtime
    Public Enum CommandFlags
        Modal = 0
    End Enum

    ''' <summary>Marks a method as a command; the host runs it by its global name.</summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute

        Public ReadOnly Property GlobalName As String

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub

        Public Sub New(groupName As String, globalName As String, flags As CommandFlags)
            Me.GlobalName = globalName
        End Sub
    End Class

    ''' <summary>Created and initialized by the host when it loads the add-in.</summary>
    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    ''' <summary>AutoCAD's own error.</summary>
    Public Class Exception
        Inherits System.Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace
