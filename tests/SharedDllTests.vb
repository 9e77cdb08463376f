Imports System.CodeDom.Compiler
Imports System.Reflection
Imports AlviRio

''' <summary>After Patch, a shared DLL that is only in one of ExtraFolders loads by its name.</summary>
Public Class SharedDllTests
    ''' <summary>Compiles an empty assembly of a new name into a new temp folder; returns the name.</summary>
    Private Shared Function CompileInNewFolder(ByRef folder As String) As String
        folder = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
        Directory.CreateDirectory(folder)
        Dim name = "Shared" & Guid.NewGuid.ToString("N")
        Dim options As New CompilerParameters With {.OutputAssembly = Path.Combine(folder, name & ".dll")}
        Dim result = New Microsoft.CSharp.CSharpCodeProvider().CompileAssemblyFromSource(options, "public class C {}")
        Assert.Empty(result.Errors)
        Return name
    End Function

    <Fact>
    Public Sub AnAssemblyInAnExtraFolderLoadsByItsName()
        Dim folder As String = Nothing
        Dim name = CompileInNewFolder(folder)
        LoadSharedDlls.ExtraFolders.Add(folder)
        Try
            LoadSharedDlls.Patch(AppDomain.CurrentDomain, GetType(SharedDllTests).Assembly)
            Assert.Equal(name, Assembly.Load(name).GetName.Name)
        Finally
            LoadSharedDlls.ExtraFolders.Remove(folder)
        End Try
    End Sub

    <Fact>
    Public Sub AnAssemblyThatIsNowhereStillFails()
        LoadSharedDlls.Patch(AppDomain.CurrentDomain, GetType(SharedDllTests).Assembly)
        Assert.Throws(Of FileNotFoundException)(Function() Assembly.Load("Shared" & Guid.NewGuid.ToString("N")))
    End Sub
End Class
