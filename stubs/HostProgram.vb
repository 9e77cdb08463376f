' Stand-in for the host program: loads the plug-in named on the command line as NETLOAD does, with a
' new drawing open, and runs each line of standard input that names a command (its global name) or a
' LISP function in parentheses; the lines after it answer the prompts. The end of input unloads it.
Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime

Public Module HostProgram
    <STAThread>
    Public Sub Main(args As String())
        Application.DocumentManager.Add("")
        Dim plugin = Assembly.LoadFrom(Path.GetFullPath(args(0)))
        Dim apps = NetLoad(plugin)
        Dim line = Console.ReadLine()
        While line IsNot Nothing
            RunLine(plugin, line.Trim)
            line = Console.ReadLine()
        End While
        For Each app In apps
            app.Terminate()
        Next
    End Sub

    ''' <summary>Creates and initializes every IExtensionApplication of the plug-in.</summary>
    Public Function NetLoad(plugin As Assembly) As List(Of IExtensionApplication)
        Dim apps As New List(Of IExtensionApplication)
        For Each t In plugin.GetTypes.Where(Function(c) GetType(IExtensionApplication).IsAssignableFrom(c) AndAlso Not c.IsAbstract)
            Dim app = CType(Activator.CreateInstance(t), IExtensionApplication)
            app.Initialize()
            apps.Add(app)
        Next
        Return apps
    End Function

    ''' <summary>Runs the command or the "(function)" that the line names.</summary>
    Public Sub RunLine(plugin As Assembly, line As String)
        If line = "" Then Return
        Dim editor = Application.DocumentManager.MdiActiveDocument.Editor
        For Each t In plugin.GetTypes
            For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.Instance)
                Dim command = m.GetCustomAttribute(Of CommandMethodAttribute)
                Dim lisp = m.GetCustomAttribute(Of LispFunctionAttribute)
                If (command IsNot Nothing AndAlso String.Equals(command.GlobalName, line, StringComparison.OrdinalIgnoreCase)) OrElse
                   (lisp IsNot Nothing AndAlso String.Equals("(" & lisp.GlobalName & ")", line, StringComparison.OrdinalIgnoreCase)) Then
                    Try
                        Dim target = If(m.IsStatic, Nothing, Activator.CreateInstance(t))
                        m.Invoke(target, If(lisp Is Nothing, Nothing, New Object() {Nothing}))
                    Catch ex As TargetInvocationException
                        editor.WriteMessage(vbLf & "Error: " & ex.InnerException.Message)
                    End Try
                    editor.WriteMessage(vbLf)
                    Return
                End If
            Next
        Next
        editor.WriteMessage(vbLf & "Unknown command """ & line & """." & vbLf)
    End Sub
End Module
