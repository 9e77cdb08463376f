Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartUpTests
    <Fact>
    Public Sub InitializeWelcomesInTheEditorAndTheLicenceStaysInForce()
        ' A drawing holding one text, whose handle is the only line of input.
        Dim doc = Application.DocumentManager.Add("")
        Dim text As New DBText With {.TextString = "Hello"}
        Using tr = doc.Database.TransactionManager.StartTransaction
            CType(tr.GetObject(doc.Database.CurrentSpaceId, OpenMode.ForWrite), BlockTableRecord).AppendEntity(text)
            tr.Commit()
        End Using
        Dim plugin = GetType(AlviRio.StartUp_Class_0).Assembly
        Dim output As New StringWriter
        Dim oldOut = Console.Out, oldIn = Console.In
        Console.SetOut(output)
        Console.SetIn(New StringReader(text.Handle.ToString & vbLf))
        Try
            HostProgram.NetLoad(plugin)
            ' NetLoad starts the plug-in, then the command runs with the licence refused.
            HostProgram.RunLine(plugin, "ExcelTextFieldCreateOrEdit")
            ' The handle is still unread, so the command stopped before asking for a text.
            Assert.Equal(text.Handle.ToString, Console.In.ReadLine)
        Finally
            Console.SetOut(oldOut)
            Console.SetIn(oldIn)
        End Try
        Dim info = FileVersionInfo.GetVersionInfo(plugin.Location)
        ' The welcome line names the product, its version and company.
        Assert.Contains(StringTables.StringTable.GetString88() & info.ProductName & StringTables.StringTable.GetString89() & plugin.GetName.Version.ToString & StringTables.StringTable.GetString90() & info.CompanyName, output.ToString)
        Assert.Equal("Hello", text.getTextWithFieldCodes)
        ' The text keeps its contents and gets no field.
        Assert.False(text.HasFields)
    End Sub
End Class
