Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports OfficeOpenXml

''' <summary>What the tests share: a drawing saved in a new folder, a workbook written with EPPlus,
''' the editor's answers and a dialog answered by a timer.</summary>
Friend Module TestDrawing
    ''' <summary>A new active drawing saved as host.dwg in a new folder.</summary>
    Function NewDocument() As Document
        Dim folder = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
        Directory.CreateDirectory(folder)
        Dim doc = Application.DocumentManager.Add("")
        doc.Database.SaveAs(Path.Combine(folder, "host.dwg"), DwgVersion.Current)
        Return doc
    End Function

    Function Folder(doc As Document) As String
        Return Path.GetDirectoryName(doc.Name)
    End Function

    ''' <summary>Adds the entity to the model space of the drawing.</summary>
    Function Append(Of T As Entity)(db As Database, ent As T) As T
        Using tr = db.TransactionManager.StartTransaction
            CType(tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite), BlockTableRecord).AppendEntity(ent)
            tr.Commit()
        End Using
        Return ent
    End Function

    ''' <summary>A workbook with 42 in Sheet1!B3 and the formula B3*2 in Sheet1!C4.</summary>
    Function WriteWorkbook(fileName As String) As String
        Using pk As New ExcelPackage(New FileInfo(fileName))
            Dim ws = pk.Workbook.Worksheets.Add("Sheet1")
            ws.Cells("B3").Value = 42
            ws.Cells("C4").Formula = "B3*2"
            ws.Calculate()
            pk.Save()
        End Using
        Return fileName
    End Function

    ''' <summary>The editor reads these lines; after them comes the end of input (Escape).</summary>
    Sub Answer(ParamArray lines As String())
        Console.SetIn(New StringReader(String.Join(vbLf, lines)))
    End Sub

    ''' <summary>Each tick of a timer runs the next step on the open dialog of type T.</summary>
    Sub AnswerDialog(Of T As Form)(ParamArray steps As Action(Of T)())
        Dim timer As New Timer With {.Interval = 500}
        Dim index = 0
        AddHandler timer.Tick, Sub()
                                   Dim dialog = System.Windows.Forms.Application.OpenForms.OfType(Of T).FirstOrDefault
                                   If dialog Is Nothing Then Return
                                   If index = steps.Length - 1 Then timer.Dispose()
                                   index += 1
                                   steps(index - 1)(dialog)
                               End Sub
        timer.Start()
    End Sub
End Module
