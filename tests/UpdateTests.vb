Imports AlviRio
Imports App.Spreadsheets
Imports Autodesk.AutoCAD.DatabaseServices
Imports StringTables

''' <summary>The update and repath jobs, run behind the licence check.</summary>
Public Class UpdateTests
    ''' <summary>
    ''' Panels sorted by their row number label, so p(0) is the first record.
    ''' </summary>
    Private Shared Function Panels(dialog As PageOrderDialog) As List(Of ExcelSourcePanel)
        Return dialog.pnUcs.Controls.OfType(Of ExcelSourcePanel).OrderBy(Function(p) CInt(p.lbRowNumber.Text)).ToList
    End Function

    <Fact>
    Public Sub PageOrderDialogShowsEachLinkAndWritesTheEditsBackUnderTheirKeys()
        Dim doc = NewDocument()
        Dim book = WriteWorkbook(Path.Combine(Folder(doc), "book.xlsx"))
        md_Commands.DataStore = New WorkbookCache
        ' The second record names a sheet the workbook lacks.
        Dim records As New Dictionary(Of String, LinkRecord) From {
            {"first", New LinkRecord With {.Workbook = book, .SheetName = "Sheet1", .CellRef = "B3", .BaseFolder = Folder(doc)}},
            {"second", New LinkRecord With {.Workbook = book, .SheetName = "Nope", .CellRef = "C4", .BaseFolder = Folder(doc)}}}
        Dim seen As New List(Of Object)
        AnswerDialog(Of PageOrderDialog)(
            Sub(d)
                Dim p = Panels(d)
                ' Two panels, the first above the second and each of a different colour; the first
                ' shows its workbook, the second the missing sheet name, each with its own
                ' description text.
                seen.AddRange({p.Count, p(0).Top < p(1).Top, p(0).BackColor <> p(1).BackColor, p(0).lbCurrentExcelFile.Text, p(1).lbCurrentWorksheet.Text, p(0).lbDesc1.Text, p(1).lbDesc1.Text})
                ' The edits are made in the panels, then OK writes them back.
                p(0).chRelativePath.Checked = True
                p(1).txSheetName.Text = "Sheet1"
                d.cmdOK.PerformClick()
            End Sub)
        Assert.Equal(DialogResult.OK, New PageOrderDialog().ShowPageList(records))
        md_Commands.DataStore.Dispose()

        Assert.Equal(New Object() {2, True, True, book, "Nope", String.Format(StringTable.GetString31(), StringTable.GetString49()), StringTable.GetString32()}, seen)
        ' The relative path check turned the first workbook into a path from the current folder.
        Assert.Equal("." & Path.DirectorySeparatorChar & "book.xlsx", records("first").Workbook)
        ' The second keeps its workbook and cell but takes the corrected sheet.
        Assert.Equal({book, "Sheet1", "C4"}, {records("second").Workbook, records("second").SheetName, records("second").CellRef})
    End Sub

    <Fact>
    Public Sub FieldUpdatesAskThePageDialogAndStopOnCancelOrAnEmptyList()
        Dim doc = NewDocument()
        Dim book = WriteWorkbook(Path.Combine(Folder(doc), "book.xlsx"))
        Dim mt = Append(doc.Database, New MText With {.Contents = "Old"})
        Dim link As New LinkRecord With {.Workbook = book, .SheetName = "Sheet1", .CellRef = "B3"}
        Dim list As New List(Of KeyValuePair(Of ObjectId, LinkRecord)) From {New KeyValuePair(Of ObjectId, LinkRecord)(mt.ObjectId, link)}
        md_Commands.DataStore = New WorkbookCache
        Dim output As New StringWriter
        Dim oldOut = Console.Out
        Console.SetOut(output)
        Dim results As New List(Of Boolean)
        Try
            ' Two dialog answers for three calls: the empty list brings no dialog, so Cancel falls
            ' on the second call and OK on the third.
            AnswerDialog(Of PageOrderDialog)(Sub(d) d.cmdCancel.PerformClick(), Sub(d) d.cmdOK.PerformClick())
            Using tr = doc.Database.TransactionManager.StartTransaction
                ' An empty list returns False and prints the not-found message.
                results.Add(md_Commands.ApplyFieldUpdates(New List(Of KeyValuePair(Of ObjectId, LinkRecord))))
                results.Add(md_Commands.ApplyFieldUpdates(list))
                results.Add(md_Commands.ApplyFieldUpdates(list))
                tr.Commit()
            End Using
        Finally
            Console.SetOut(oldOut)
            md_Commands.DataStore.Dispose()
        End Try
        Assert.Equal({False, False, True}, results)
        Assert.Contains("No Excel Field Reference Entities Found", output.ToString)
        ' Even the accepted update leaves the text as Old.
        Assert.Equal("Old", mt.getMTextWithFieldCodes)
    End Sub

    <Fact>
    Public Sub RunDatabaseLeavesFieldsAndTextsAsTheyWereWhenNothingChanged()
        Dim doc = NewDocument()
        Dim dbt = Append(doc.Database, New DBText With {.TextString = "Date"})
        Dim mt = Append(doc.Database, New MText With {.Contents = "Date"})
        Const code = "%<\AcVar Date>%"
        dbt.SetField(New Field(code))
        mt.SetField(New Field(code))
        md_Commands.DataStore = New WorkbookCache
        ' Fields that are not workbook links give False.
        Assert.False(md_Commands.RunDatabase(doc.Database, False))
        md_Commands.DataStore.Dispose()
        ' Neither text nor field code changed.
        Assert.Equal({"Date", code, "Date", code}, {dbt.TextString, dbt.getTextWithFieldCodes, mt.Contents, mt.getMTextWithFieldCodes})
    End Sub
End Class
