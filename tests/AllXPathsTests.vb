Imports System.Collections
Imports AlviRio
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>The public calls of AllXPaths on drawings built here in the AutoCAD stand-in.</summary>
Public Class AllXPathsTests
    ''' <summary>
    ''' Each call puts a new, empty dictionary under the key in the drawing's named objects
    ''' dictionary, where the list calls under test look; callers fill it only after it is in the
    ''' drawing.
    ''' </summary>
    Private Shared Function Dict(tr As Transaction, db As Database, key As String) As DBDictionary
        Dim d As New DBDictionary
        CType(tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForWrite), DBDictionary).SetAt(key, d)
        Return d
    End Function
    ''' <summary>
    ''' The PDF key comes from the same GetDictionaryKey call as the DGN and DWF keys, so each
    ''' underlay kind lands under the key AllUnderLays reads.
    ''' </summary>
    Private Shared Function PdfKey() As String
        Return UnderlayDefinition.GetDictionaryKey(GetType(PdfDefinition))
    End Function
    Private Shared Function Space(tr As Transaction, db As Database) As BlockTableRecord
        Return CType(tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite), BlockTableRecord)
    End Function
    ''' <summary>
    ''' Every record made here has a path name ending in .dwg, and the tests treat each such record
    ''' as an xref.
    ''' </summary>
    Private Shared Function Xref(tr As Transaction, db As Database, name As String) As ObjectId
        Return CType(tr.GetObject(db.BlockTableId, OpenMode.ForWrite), BlockTable).Add(New BlockTableRecord With {.Name = name, .PathName = name & ".dwg"})
    End Function
    ''' <summary>
    ''' One block reference at the origin per id, all appended to the record into; passing the same
    ''' id twice gives two references, which is how a count of 2 is made below.
    ''' </summary>
    Private Shared Sub Insert(tr As Transaction, into As ObjectId, ParamArray xrefs As ObjectId())
        For Each x In xrefs
            CType(tr.GetObject(into, OpenMode.ForWrite), BlockTableRecord).AppendEntity(New BlockReference(New Point3d(0, 0, 0), x))
        Next
    End Sub
    ''' <summary>
    ''' The image is appended before its definition is set; reactors are switched on before
    ''' AssociateRasterDef, so the image is tied to the definition both by ImageDefId and by
    ''' reactor.
    ''' </summary>
    Private Shared Function Image(ms As BlockTableRecord, def As RasterImageDef) As RasterImage
        Dim img As New RasterImage
        ms.AppendEntity(img)
        img.ImageDefId = def.ObjectId
        RasterImage.EnableReactors(True)
        img.AssociateRasterDef(def)
        Return img
    End Function
    ''' <summary>
    ''' Unlike Image, no reactor step: the reference reaches its definition only through
    ''' DefinitionId.
    ''' </summary>
    Private Shared Function Pdf(ms As BlockTableRecord, def As UnderlayDefinition) As UnderlayReference
        Dim ref As New PdfReference
        ms.AppendEntity(ref)
        ref.DefinitionId = def.ObjectId
        Return ref
    End Function

    <Fact>
    Public Sub XrefsComeOnceReachableFirstWithoutTheRootNestedOnRequestAndUnopenableSkipped()
        Dim db As New Database(True, True)
        Dim tr = db.TransactionManager.StartTransaction
        Dim u = Xref(tr, db, "U"), a = Xref(tr, db, "A"), b = Xref(tr, db, "B"), c = Xref(tr, db, "C"), g = Xref(tr, db, "G")
        Insert(tr, db.CurrentSpaceId, a, c, g)
        Insert(tr, a, b)
        Insert(tr, c, b)
        ' g keeps its reference in the current space, but its record is erased and can no longer
        ' be opened.
        tr.GetObject(g, OpenMode.ForWrite).Erase()
        tr.Commit()
        ' The graph lists every xref record once, erased g and never-inserted u included, without
        ' the drawing's own root: a first, then b found inside a, then c, then g, and u last; b
        ' comes once though both a and c insert it.
        Assert.Equal({a, b, c, g, u}, AllXPaths.AllXrefGraphNodes(db).Select(Function(n) n.BlockTableRecordId))
        ' By default only a and c: nested b, erased g and uninserted u are all left out.
        Assert.Equal({a, c}, AllXPaths.AllXrefs(db).Select(Function(r) r.ObjectId))
        ' With True, nested b and the uninserted u are added; the erased g is still skipped.
        Assert.Equal({a, b, c, u}, AllXPaths.AllXrefs(db, True).Select(Function(r) r.ObjectId))
    End Sub

    <Fact>
    Public Sub ListsReadTheirDictionariesAndAreEmptyWithoutThem()
        Dim db As New Database(True, True)
        ' Before any of the dictionaries exists, each list call gives an empty result instead of
        ' failing.
        Assert.Empty(AllXPaths.AllRasterImageDefs(db))
        Assert.Empty(AllXPaths.AllDataLinks(db))
        Assert.Empty(AllXPaths.AllUnderLays(db))
        Dim tr = db.TransactionManager.StartTransaction
        Dim pic As New RasterImageDef, link As New DataLink, pdfDef As New PdfDefinition, dgn As New DgnDefinition, dwf As New DwfDefinition
        Dict(tr, db, "ACAD_IMAGE_DICT").SetAt("pic", pic)
        Dict(tr, db, "ACAD_DATALINK").SetAt("link", link)
        Dict(tr, db, PdfKey).SetAt("p", pdfDef)
        Dict(tr, db, UnderlayDefinition.GetDictionaryKey(GetType(DgnDefinition))).SetAt("d", dgn)
        Dict(tr, db, UnderlayDefinition.GetDictionaryKey(GetType(DwfDefinition))).SetAt("w", dwf)
        tr.Commit()
        ' A raster entry is keyed by a DictionaryEntry of the entry name and the definition's
        ' ObjectId, and its value is the definition object itself.
        Dim entry = Assert.Single(AllXPaths.AllRasterImageDefs(db))
        Assert.Equal(New DictionaryEntry("pic", pic.ObjectId), entry.Key)
        Assert.Same(pic, entry.Value)
        Assert.Same(link, Assert.Single(AllXPaths.AllDataLinks(db)))
        Dim underlays = AllXPaths.AllUnderLays(db)
        ' The three underlay dictionaries come back as one list, PDF then DGN then DWF, each keyed
        ' by its entry name.
        Assert.Equal({"p", "d", "w"}, underlays.Keys.Select(Function(k) CStr(k.Key)))
        Assert.Equal(New UnderlayDefinition() {pdfDef, dgn, dwf}, underlays.Values)
    End Sub

    <Fact>
    Public Sub ReferencesAreImagesUnderlayReferencesLinkTargetsAndInsertionsAndAFailureCountsZero()
        Dim db As New Database(True, True)
        Dim tr = db.TransactionManager.StartTransaction
        Dim ms = Space(tr, db)
        Dim pic As New RasterImageDef, other As New RasterImageDef, pdfDef As New PdfDefinition, link As New DataLink, table As New Table
        Dim images = Dict(tr, db, "ACAD_IMAGE_DICT")
        images.SetAt("pic", pic)
        images.SetAt("other", other)
        Dict(tr, db, PdfKey).SetAt("p", pdfDef)
        Dict(tr, db, "ACAD_DATALINK").SetAt("link", link)
        Dim img = Image(ms, pic)
        Image(ms, pic).ImageDefId = other.ObjectId ' its reactor stays on pic, but it shows other
        Dim ref = Pdf(ms, pdfDef)
        ms.AppendEntity(table)
        ' Pointing a table cell at the link is what makes the table a reference of that link.
        table.Cells(1, 1).DataLink = link.ObjectId
        Dim x = Xref(tr, db, "X")
        ' x is inserted twice, so its reference count below is 2.
        Insert(tr, db.CurrentSpaceId, x, x)
        ' Only the first image comes back, so ReferencesGet goes by the definition an image shows,
        ' not by its reactor.
        Assert.Same(img, Assert.Single(AllXPaths.ReferencesGet(pic)))
        Assert.Same(ref, Assert.Single(AllXPaths.ReferencesGet(pdfDef)))
        Assert.Same(table, Assert.Single(AllXPaths.ReferencesGet(link)))
        Assert.Equal({1, 1, 1, 2}, {AllXPaths.ReferenceCount(pic), AllXPaths.ReferenceCount(pdfDef), AllXPaths.ReferenceCount(link), AllXPaths.ReferenceCount(CType(tr.GetObject(x, OpenMode.ForRead), BlockTableRecord))})
        tr.Commit() ' no transaction left, and a record outside any drawing: each call fails
        ' With the transaction committed every call fails, and each failure counts as 0 rather
        ' than throwing; a record that belongs to no drawing also gives 0.
        Assert.Equal({0, 0, 0, 0}, {AllXPaths.ReferenceCount(pic), AllXPaths.ReferenceCount(pdfDef), AllXPaths.ReferenceCount(link), AllXPaths.ReferenceCount(New BlockTableRecord)})
    End Sub

    <Fact>
    Public Sub DetachUnloadsAndErasesAndRenameHandsBackANewDefinitionOfTheSameKind()
        ' A real temp file as source lets both definitions load, so the test can see Detach unload
        ' them.
        Dim file = Path.GetTempFileName
        Dim db As New Database(True, True)
        Dim tr = db.TransactionManager.StartTransaction
        Dim pic As New RasterImageDef With {.SourceFileName = file}, pdfDef As New PdfDefinition With {.SourceFileName = file}
        ' old keeps the first definition because RenameTo hands the new one back through dgn.
        Dim dgn As UnderlayDefinition = New DgnDefinition With {.SourceFileName = file, .ItemName = "Sheet 2"}, old = dgn
        Dict(tr, db, "ACAD_IMAGE_DICT").SetAt("pic", pic)
        Dict(tr, db, PdfKey).SetAt("p", pdfDef)
        Dict(tr, db, UnderlayDefinition.GetDictionaryKey(GetType(DgnDefinition))).SetAt("d", dgn)
        pic.Load()
        pdfDef.Load(Nothing)
        AllXPaths.Detach(pic, Nothing)
        AllXPaths.Detach(pdfDef, Nothing)
        ' Renaming within the same open transaction: the new definition replaces dgn and the old
        ' one is erased.
        AllXPaths.RenameTo("e", dgn)
        tr.Commit()
        Assert.False(pic.IsLoaded OrElse pdfDef.IsLoaded)
        Assert.True(pic.IsErased AndAlso pdfDef.IsErased AndAlso old.IsErased)
        ' Detach removes the definition from the image dictionary as well as erasing it.
        Assert.Empty(AllXPaths.AllRasterImageDefs(db))
        Dim entry = Assert.Single(AllXPaths.AllUnderLays(db))
        Assert.Equal("e", CStr(entry.Key.Key))
        Assert.Same(dgn, entry.Value)
        ' The new definition is again a DgnDefinition, with the same source file and item name as
        ' the one it replaced.
        Assert.Equal({file, "Sheet 2"}, {Assert.IsType(Of DgnDefinition)(dgn).SourceFileName, dgn.ItemName})
    End Sub

    <Fact>
    Public Sub RenameKeepsEveryImageAndUnderlayReference()
        Dim db As New Database(True, True)
        Dim tr = db.TransactionManager.StartTransaction
        Dim ms = Space(tr, db)
        Dim oldPic As New RasterImageDef, oldPdf As New PdfDefinition
        Dict(tr, db, "ACAD_IMAGE_DICT").SetAt("pic", oldPic)
        Dict(tr, db, PdfKey).SetAt("p", oldPdf)
        Dim images = {Image(ms, oldPic), Image(ms, oldPic)}
        Dim refs = {Pdf(ms, oldPdf), Pdf(ms, oldPdf)}
        tr.Commit()
        tr = db.TransactionManager.StartTransaction ' the listed definitions are open for read
        ' These come from the list calls, so they are the definitions as the list opened them, not
        ' the objects made above.
        Dim pic = AllXPaths.AllRasterImageDefs(db).Values.Single, pdfDef = AllXPaths.AllUnderLays(db).Values.Single
        AllXPaths.RenameTo("pic2", pic)
        AllXPaths.RenameTo("p2", pdfDef)
        Assert.True(oldPic.IsErased AndAlso oldPdf.IsErased)
        Assert.IsType(Of PdfDefinition)(pdfDef)
        ' Both images, in their order, now show the renamed definition; the same holds for both
        ' PDF references on the next line.
        Assert.Equal(images, AllXPaths.ReferencesGet(pic))
        Assert.Equal(refs, AllXPaths.ReferencesGet(pdfDef))
        tr.Commit()
        ' After commit the image dictionary holds only the new key; the old pic entry is gone.
        Assert.Equal({"pic2"}, AllXPaths.AllRasterImageDefs(db).Keys.Select(Function(k) CStr(k.Key)))
    End Sub

    <Fact>
    Public Sub ListsUseAnOpenCurrentTransactionAndLeaveItOpenElseDisposeTheirOwn()
        Dim db As New Database(True, True)
        Dim tr = db.TransactionManager.StartTransaction
        Dict(tr, db, "ACAD_IMAGE_DICT").SetAt("pic", New RasterImageDef)
        Dict(tr, db, "ACAD_DATALINK").SetAt("link", New DataLink)
        Dict(tr, db, PdfKey).SetAt("p", New PdfDefinition)
        Insert(tr, db.CurrentSpaceId, Xref(tr, db, "X"))
        ' One count per list; the xref count is 1 for the single inserted X.
        Dim counts = Function() New Integer() {AllXPaths.AllRasterImageDefs(db).Count, AllXPaths.AllDataLinks(db).Count, AllXPaths.AllUnderLays(db).Count, AllXPaths.AllXrefs(db).Count}
        ' CurrentTransaction is shared by all calls, so the Finally below resets it for the tests
        ' that follow.
        AllXPaths.CurrentTransaction = tr
        Try
            Assert.Equal({1, 1, 1, 1}, counts())
            ' The list calls neither committed nor disposed the given transaction: it is still the
            ' top one.
            Assert.Same(tr, db.TransactionManager.TopTransaction)
            tr.Dispose()
            ' With the shared transaction disposed, the lists still work, starting a transaction
            ' of their own and disposing it, so none is left open afterwards.
            Assert.Equal({1, 1, 1, 1}, counts())
            Assert.Null(db.TransactionManager.TopTransaction)
        Finally
            AllXPaths.CurrentTransaction = Nothing
        End Try
    End Sub
End Class
