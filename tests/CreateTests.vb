Imports System.Reflection
Imports AlviRio
Imports App.Spreadsheets
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports StringTables

''' <summary>ExcelTextFieldCreateOrEdit and (l+InsertExcelTextField), run behind the licence check.</summary>
Public Class CreateTests
    ''' <summary>
    ''' B3 holds 42 in the workbook WriteWorkbook makes, so every pick links a cell whose value is
    ''' 42.
    ''' </summary>
    Private Shared Sub PickCell(form As ExcelPathForm, book As String)
        form.PathBox.Text = book
        form.SheetNameBox.Text = "Sheet1"
        form.CellBox.Text = "B3"
        form.OkButton.PerformClick()
    End Sub
    Private Shared Sub Cancel(form As ExcelPathForm)
        form.CancelButton.PerformClick()
    End Sub

    ''' <summary>The typed overload that the command body picks: MText, else DBText.</summary>
    Private Shared Function CreateAndEdit(ent As Entity) As Boolean
        ' MText and DBText have separate overloads; anything that is not MText goes to the DBText
        ' one.
        Dim t = If(TypeOf ent Is MText, GetType(MText), GetType(DBText))
        ' Looked up by its exact parameter list: the text type, a Boolean and a nullable
        ' LinkRecord.
        Dim m = GetType(md_Commands).GetMethod("CreateAndEdit", BindingFlags.NonPublic Or BindingFlags.Static, Nothing, {t, GetType(Boolean), GetType(LinkRecord?)}, Nothing)
        ' Passes True and no link, and returns whether a link was made.
        Return CBool(m.Invoke(Nothing, {ent, True, Nothing}))
    End Function

    ''' <summary>
    ''' The data store must be set before the command body runs; it takes the drawing's folder as
    ''' its default directory for relative workbooks.
    ''' </summary>
    Private Shared Function StartCommand(doc As Autodesk.AutoCAD.ApplicationServices.Document) As Transaction
        md_Commands.DataStore = New WorkbookCache With {.DefaultDirectory = Folder(doc)}
        ' mTran is the shared transaction the command body works in; callers commit and dispose it
        ' through their Using.
        md_Commands.mTran = JTBW_AutoCAD.Commons1.NewTrans(Nothing)
        Return md_Commands.mTran
    End Function

    <Fact>
    Public Sub CreateCommandLinksEachPickedTextUntilEscape()
        Dim doc = NewDocument()
        Dim book = WriteWorkbook(Path.Combine(Folder(doc), "book.xlsx"))
        Dim mt = Append(doc.Database, New MText With {.Contents = "Hello"})
        Dim dbt = Append(doc.Database, New DBText With {.TextString = "Old"})
        Dim kept = Append(doc.Database, New DBText With {.TextString = "Kept"})
        Dim two = Append(doc.Database, New DBText With {.TextString = "Two"})
        ' A field code for one cell, built from the same table strings the plug-in writes; two
        ' gets two such codes joined by a space.
        Dim cellCall = Function(cell As String) StringTable.GetString135() & StringTable.GetString138() & cell & StringTable.GetString140()
        two.SetField(New Field(cellCall("a") & " " & cellCall("b")))
        Dim blockId As ObjectId
        Using tr = doc.Database.TransactionManager.StartTransaction
            blockId = CType(tr.GetObject(doc.Database.BlockTableId, OpenMode.ForWrite), BlockTable).Add(New BlockTableRecord With {.Name = "TAG"})
            tr.Commit()
        End Using
        Dim br = Append(doc.Database, New BlockReference(New Point3d(0, 0, 0), blockId))
        Dim att As New AttributeReference With {.TextString = "Tag"}
        br.AttributeCollection.AppendAttribute(att)
        ' Six handles answered but five results expected below: the block reference brings no
        ' CreateAndEdit call of its own, only its attribute does.
        Answer(mt.Handle.ToString, dbt.Handle.ToString, br.Handle.ToString, att.Handle.ToString, two.Handle.ToString, kept.Handle.ToString)
        ' Four picks, then a cancel; the cancel falls on kept, the last text chosen.
        AnswerDialog(Of ExcelPathForm)(Sub(f) PickCell(f, book), Sub(f) PickCell(f, book), Sub(f) PickCell(f, book), Sub(f) PickCell(f, book), AddressOf Cancel)

        Dim results As New List(Of Boolean)
        Using tr = StartCommand(doc)
            Do
                Dim id = md_Commands.SelectText()
                ' SelectText gives Null once the answered lines run out, which stands for Escape
                ' and ends the command.
                If id = ObjectId.Null Then Exit Do
                results.Add(CreateAndEdit(CType(tr.GetObject(id, OpenMode.ForRead), Entity)))
            Loop
            tr.Commit()
        End Using
        ' Disposed only after the transaction is done, as the command would.
        md_Commands.DataStore.Dispose()

        Assert.Equal({True, True, True, True, False}, results)
        Assert.StartsWith("Hello", mt.getMTextWithFieldCodes)
        For Each code In {mt.getMTextWithFieldCodes, dbt.getTextWithFieldCodes, att.getTextWithFieldCodes}
            ' The picked value 42 ends up inside each field code.
            Assert.Contains("','42'))%>", code)
        Next
        ' Only the call whose link was picked takes the new value; the other keeps its own cell.
        Assert.Contains("','42'))%>" & StringTable.GetString140() & " ", two.getTextWithFieldCodes)
        ' The call on b keeps its place at the end of the text.
        Assert.EndsWith("b" & StringTable.GetString140(), two.getTextWithFieldCodes)
        ' The cancelled dialog leaves kept with no field and its text as before.
        Assert.False(kept.HasFields)
        Assert.Equal("Kept", kept.TextString)
    End Sub

    <Fact>
    Public Sub LispFunctionLinksTheLastMTextAndErasesItOnCancel()
        Dim doc = NewDocument()
        Dim book = WriteWorkbook(Path.Combine(Folder(doc), "book.xlsx"))
        AnswerDialog(Of ExcelPathForm)(Sub(f) PickCell(f, book), AddressOf Cancel)
        Dim linked = Append(doc.Database, New MText With {.Contents = "Old", .Width = 5})
        Dim results As New List(Of MText)
        ' The first pass is accepted, the second cancelled; before it a new MText is appended, so
        ' it becomes the last entity.
        For Each accept In {True, False}
            If Not accept Then Append(doc.Database, New MText With {.Contents = "Cancelled"})
            Using tr = StartCommand(doc)
                Dim idTxBw As ObjectId
                ' The loop keeps the last id in the current space, which is the most recently
                ' appended entity.
                For Each objId As ObjectId In New JTBW_AutoCAD.AcadDrawing(doc.Database, tr).CurSpace(OpenMode.ForRead)
                    idTxBw = objId
                Next
                Dim mTxBw = CType(tr.GetObject(idTxBw, OpenMode.ForWrite), MText)
                ' Contents and width are cleared before the call, which is why linked ends with
                ' width 0 and no trace of Old.
                mTxBw.Contents = ""
                mTxBw.Width = 0
                ' On cancel the new text is erased rather than left empty.
                If Not CreateAndEdit(mTxBw) Then mTxBw.Erase()
                results.Add(mTxBw)
                tr.Commit()
            End Using
            md_Commands.DataStore.Dispose()
        Next

        Assert.Equal(0, linked.Width)
        Assert.EndsWith("','42'))%>" & StringTable.GetString140(), linked.getMTextWithFieldCodes)
        Assert.DoesNotContain("Old", linked.getMTextWithFieldCodes)
        Assert.False(linked.IsErased)
        Assert.True(results(1).IsErased)
    End Sub

    <Fact>
    Public Sub PathFormPreviewsTheCellAndKeepsTheChoice()
        Dim doc = NewDocument()
        Dim book = WriteWorkbook(Path.Combine(Folder(doc), "book.xlsx"))
        ' An empty default workbook with Sheet1 and C4 sets what the form shows first.
        My.Settings.defaultExcelFile = ""
        My.Settings.defaultSheet = "Sheet1"
        My.Settings.defaultCell = "C4"
        md_Commands.DataStore = New WorkbookCache
        Dim seen As New List(Of String)
        Dim form As New ExcelPathForm With {._link = New LinkRecord}
        ' Each timer tick runs one step, so every step reads what the form shows after the
        ' previous step's edits.
        AnswerDialog(Of ExcelPathForm)(
            Sub(f)
                seen.AddRange({f._link.BaseFolder, f.PathBox.Text, f.SheetNameBox.Text, f.CellBox.Text, f.CellValueBox.Text})
                f.PathBox.Text = book
                f.CellBox.Text = "B3"
            End Sub,
            Sub(f)
                seen.Add(f.CellValueBox.Text)
                f.CellBox.Text = "C4"
            End Sub,
            Sub(f)
                seen.AddRange({f.CellValueBox.Text, f.PreviewLabel.Text})
                f.SheetNameBox.Text = "Nope"
            End Sub,
            Sub(f)
                seen.Add(f.CellValueBox.Text)
                f.SheetNameBox.Text = "Sheet1"
                f.RelativePathCheck.Checked = True
                seen.Add(f.PathBox.Text)
                f.RelativePathCheck.Checked = False
                seen.Add(f.PathBox.Text)
                f.OkButton.PerformClick()
            End Sub)
        Assert.Equal(DialogResult.OK, form.ShowDialog())
        md_Commands.DataStore.Dispose()

        ' First the base folder, a path in that folder, Sheet1 and C4 from the settings, and the
        ' no-workbook text; then 42 for B3 and 84 for the C4 formula.
        Assert.Equal({Folder(doc), Path.Combine(Folder(doc), StringTable.GetString66()), "Sheet1", "C4", StringTable.GetString33(), "42", "84"}, seen.Take(7))
        ' The preview shows the C4 formula after the label from the string table.
        Assert.EndsWith(StringTable.GetString81() & "B3*2", seen(7))
        ' Nope gives the missing-sheet text; the relative check gives a path beginning with the
        ' current folder and back to the full path when cleared.
        Assert.Equal({StringTable.GetString32(), "." & Path.DirectorySeparatorChar & "book.xlsx", book}, seen.Skip(8))
        Assert.Equal({book, "Sheet1", "C4"}, {form._link.Workbook, form._link.SheetName, form._link.CellRef})
        ' The choice is written back to the link and to the settings.
        Assert.Equal({book, "Sheet1", "C4"}, {My.Settings.defaultExcelFile, My.Settings.defaultSheet, My.Settings.defaultCell})
    End Sub

    <Fact>
    Public Sub WorkbookCacheFindsARelativeWorkbookOnceAndDeletesItsCopies()
        Dim folder = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
        Directory.CreateDirectory(folder)
        Dim book = WriteWorkbook(Path.Combine(folder, "Book.xlsx"))
        Dim copies As List(Of String)
        Using cache As New WorkbookCache
            Dim err As String = Nothing
            Dim link As New LinkRecord With {.Workbook = "Book.xlsx", .SheetName = "Sheet1", .CellRef = "B3", .BaseFolder = folder}
            ' The relative name is found through BaseFolder, and B3 reads as 42.
            Assert.Equal("42", cache.GetRange(link, err).Text)
            ' The second open with the path in upper case returns the same package, so one copy is
            ' made.
            Assert.Same(cache.OpenPackage(book), cache.OpenPackage(book.ToUpper))
            copies = CType(GetType(WorkbookCache).GetField("TempFiles", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(cache), List(Of String))
            Assert.True(copies.Count = 1 AndAlso File.Exists(copies(0)))
        End Using
        ' Disposing the cache deletes its copies.
        Assert.False(File.Exists(copies(0)))
    End Sub
End Class
