Imports System.Reflection
Namespace AlviRio
''' <summary>
''' AutoCAD calls Initialize on load and Terminate on unload. AssemblyResolver.Hook runs before
''' StartUp_Class_1.Init.
''' </summary>
Public Class StartUp_Class_0
    Implements Autodesk.AutoCAD.Runtime.IExtensionApplication

    Public Sub Initialize() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Initialize
        App.Spreadsheets.AssemblyResolver.Hook(Nothing, Nothing)
        StartUp_Class_1.Init()
    End Sub
    Public Sub Terminate() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Terminate
        StartUp_Class_1.Terminate()
    End Sub
End Class

Public Class LoadSharedDlls
    Public Shared ExtraFolders As New List(Of String)

    ''' <summary>
    ''' Forwards the domain and assembly to AssemblyResolver.Hook.
    ''' </summary>
    Public Shared Sub Patch(ByVal domain As System.AppDomain, ByVal exe_assembly As System.Reflection.Assembly)
        App.Spreadsheets.AssemblyResolver.Hook(domain, exe_assembly)
    End Sub

End Class
End Namespace
