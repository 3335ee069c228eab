' The start: a short console host in place of AutoCAD's own part. It opens a drawing as the active
' document, loads the add-in, initializes its IExtensionApplication classes and runs the commands
' named on its command line, printing USERS3 and USERS4 after each.
'   mono AutoCADHost.exe <add-in dll> <drawing> [NAME=value | COMMAND]...
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.Runtime

Public Module AutoCADHost
    Private ReadOnly mCommands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly mInstances As New Dictionary(Of Type, Object)
    Private ReadOnly mApplications As New List(Of IExtensionApplication)

    Public Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: mono AutoCADHost.exe <add-in dll> <drawing> [NAME=value | COMMAND]...")
            Return 2
        End If

        Open(args(1))
        Load(args(0))
        For Each arg As String In args.Skip(2)
            Dim report As String = Run(arg)
            If report IsNot Nothing Then Console.WriteLine(report)
        Next
        For Each app As IExtensionApplication In mApplications
            app.Terminate()
        Next
        Return 0
    End Function

    ''' <summary>Opens the drawing as the active document, with ROAMABLEROOTPREFIX set to the temporary folder.</summary>
    Public Sub Open(drawing As String)
        IO.Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData, Environment.SpecialFolderOption.DoNotVerify))
        Dim tempFolder As String = IO.Path.GetTempPath()
        If Not tempFolder.EndsWith(IO.Path.DirectorySeparatorChar) Then tempFolder &= IO.Path.DirectorySeparatorChar
        Application.SetSystemVariable("ROAMABLEROOTPREFIX", tempFolder)
        Application.DocumentManager.Open(drawing)
    End Sub

    ''' <summary>Loads the add-in, initializes its applications and collects its commands.</summary>
    Public Sub Load(addInPath As String)
        For Each addInType As Type In Assembly.LoadFrom(IO.Path.GetFullPath(addInPath)).GetTypes()
            If GetType(IExtensionApplication).IsAssignableFrom(addInType) AndAlso Not addInType.IsAbstract Then
                Dim app As IExtensionApplication = Activator.CreateInstance(addInType)
                app.Initialize()
                mApplications.Add(app)
            End If
            For Each method As MethodInfo In addInType.GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static)
                Try
                    For Each command As CommandMethodAttribute In method.GetCustomAttributes(GetType(CommandMethodAttribute), False)
                        mCommands(command.GlobalName) = method
                    Next
                Catch ex As System.Exception
                    ' Under Mono a signature naming WPF's types cannot be loaded: not a command.
                End Try
            Next
        Next
    End Sub

    ''' <summary>
    ''' NAME=value sets a system variable and reports nothing; any other argument runs the command
    ''' of that global name and reports its name, USERS3 and USERS4.
    ''' </summary>
    Public Function Run(arg As String) As String
        Dim equalsAt As Integer = arg.IndexOf("="c)
        If equalsAt > 0 Then
            Application.SetSystemVariable(arg.Substring(0, equalsAt), arg.Substring(equalsAt + 1))
            Return Nothing
        End If

        Dim method As MethodInfo = Nothing
        If Not mCommands.TryGetValue(arg, method) Then Return arg & ": unknown command"

        Dim report As String = ""
        Try
            Dim target As Object = Nothing
            If Not method.IsStatic AndAlso Not mInstances.TryGetValue(method.DeclaringType, target) Then
                target = Activator.CreateInstance(method.DeclaringType)
                mInstances.Add(method.DeclaringType, target)
            End If
            method.Invoke(target, Nothing)
        Catch ex As TargetInvocationException
            report = arg & " failed: " & ex.InnerException.ToString() & Environment.NewLine
        Catch ex As System.Exception
            report = arg & " failed: " & ex.ToString() & Environment.NewLine
        End Try
        Return report & arg & ": USERS3=" & Application.GetSystemVariable("USERS3") & " USERS4=" & Application.GetSystemVariable("USERS4")
    End Function
End Module
