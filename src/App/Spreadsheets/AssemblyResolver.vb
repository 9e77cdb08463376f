Imports System.Reflection

Namespace App.Spreadsheets
    Friend Class AssemblyResolver
        ''' <summary>
        ''' An assembly the runtime cannot find is loaded from the folder of exe_assembly (this
        ''' plug-in's when Nothing), then from each of LoadSharedDlls.ExtraFolders.
        ''' </summary>
        Shared Sub Hook(ByVal domain As System.AppDomain, ByVal exe_assembly As System.Reflection.Assembly)
            If domain Is Nothing Then domain = AppDomain.CurrentDomain
            If exe_assembly Is Nothing Then exe_assembly = GetType(AssemblyResolver).Assembly
            ' Location is empty for an assembly loaded from bytes; that empty folder is then
            ' skipped in the search below.
            Dim exeFolder As String = If(exe_assembly.Location = "", "", IO.Path.GetDirectoryName(exe_assembly.Location))
            AddHandler domain.AssemblyResolve,
                Function(sender As Object, e As ResolveEventArgs) As Assembly
                    Dim fileName As String = New AssemblyName(e.Name).Name & ".dll"
                    ' ExtraFolders is read at each failed load, so folders added after Hook are
                    ' searched too, always after the exe folder.
                    For Each folder In {exeFolder}.Concat(AlviRio.LoadSharedDlls.ExtraFolders)
                        If folder <> "" AndAlso IO.File.Exists(IO.Path.Combine(folder, fileName)) Then
                            Return Assembly.LoadFrom(IO.Path.Combine(folder, fileName))
                        End If
                    Next
                    ' Returning Nothing leaves the load failing as it would without this handler.
                    Return Nothing
                End Function
        End Sub
    End Class
End Namespace
