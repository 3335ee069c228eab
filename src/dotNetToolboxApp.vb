' Hooks into AutoCAD's extension-application load and unload points, and neither hook does any
' work.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime

Imports Ap = Autodesk.AutoCAD.ApplicationServices
Imports Db = Autodesk.AutoCAD.DatabaseServices
Imports Rtm = Autodesk.AutoCAD.Runtime
Imports Gem = Autodesk.AutoCAD.Geometry
Imports Edt = Autodesk.AutoCAD.Internal
Imports Wnd = Autodesk.AutoCAD.Windows

''' <summary>
''' AutoCAD calls Initialize once when the assembly loads, and Terminate when AutoCAD shuts down.
''' </summary>
Public Class dotNetToolboxApp
    Implements IExtensionApplication


    ''' <summary>
    ''' An exception thrown inside the Try is caught and discarded, so it does not interrupt
    ''' loading.
    ''' </summary>
    Public Sub Initialize() Implements IExtensionApplication.Initialize
        Try


        Catch
        End Try
    End Sub

    Public Sub Terminate() Implements IExtensionApplication.Terminate

    End Sub

End Class
