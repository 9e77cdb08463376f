' Collects the external references of a drawing database (xref graph nodes and their block
' records, raster image definitions, data links and underlay definitions) and finds, counts,
' detaches or re-creates them. The collector functions borrow the shared CurrentTransaction when
' it is set and not disposed; otherwise they start their own and dispose it before returning or
' rethrowing, so objects returned in that case were opened by a transaction that has already
' ended. ReferencesGet, Detach and RenameTo use the database's top transaction instead, so one
' must be open. RenameTo builds a replacement definition, repoints references found through
' ReferencesGet, then calls Detach on the old definition.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace AlviRio
Public Class AllXPaths
    ''' <summary>
    ''' Transaction the collectors borrow when set and not disposed; they never dispose it, so
    ''' whoever assigns it keeps ownership and closes it.
    ''' </summary>
    Friend Shared CurrentTransaction As Transaction

    ''' <summary>
    ''' The result lists nodes reachable from the root in depth-first order first, then any node
    ''' left over in graph index order; the root, which is the host drawing, is never added by the
    ''' loop below. The True argument asks the graph to include ghost nodes.
    ''' </summary>
    Public Shared Function AllXrefGraphNodes(ByVal dwgdata As Database) As List(Of XrefGraphNode)
        Dim modelRefs As New List(Of XrefGraphNode)()
        Dim xGraph As XrefGraph = dwgdata.GetHostDwgXrefGraph(True)
        TraverseGraphNodes(xGraph.RootNode, modelRefs)
        ' Second pass picks up nodes that no chain of outgoing edges from the root reaches;
        ' Contains keeps each node listed once.
        For i = 0 To xGraph.NumNodes - 1
            Dim node As XrefGraphNode = xGraph.GetXrefNode(i)
            If node = xGraph.RootNode Then Continue For
            If Not modelRefs.Contains(node) Then
                modelRefs.Add(node)
            End If
        Next

        Return modelRefs
    End Function

    ''' <summary>
    ''' Recursive depth-first walk over outgoing edges. Checking Contains before recursing both
    ''' removes duplicates and stops cycles: with A pointing to B and B back to A, A and B are each
    ''' added once and the walk ends.
    ''' </summary>
    Private Shared Sub TraverseGraphNodes(gNode As GraphNode, allRefs As List(Of XrefGraphNode))
        For i = 0 To gNode.NumOut - 1
            Dim xrefNode As XrefGraphNode = CType(gNode.Out(i), XrefGraphNode)
            If Not allRefs.Contains(xrefNode) Then
                allRefs.Add(xrefNode)
                TraverseGraphNodes(xrefNode, allRefs)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Keys are the image dictionary entries (name and object id) converted to DictionaryEntry;
    ''' values are the definitions opened for read. Returns an empty dictionary when the drawing has
    ''' no image dictionary, and skips entries whose object is not a RasterImageDef.
    ''' </summary>
    Public Shared Function AllRasterImageDefs(ByVal data As Database) As Dictionary(Of DictionaryEntry, RasterImageDef)
        Dim imageDefs As New Dictionary(Of DictionaryEntry, RasterImageDef)
        Dim trans As Transaction
        If CurrentTransaction Is Nothing OrElse CurrentTransaction.IsDisposed Then
            trans = data.TransactionManager.StartTransaction
        Else
            trans = CurrentTransaction
        End If
        Try
            Dim ImageDictId As ObjectId = RasterImageDef.GetImageDictionary(data)
            If Not ImageDictId.IsNull Then
                Dim ImageDict As DBDictionary = TryCast(trans.GetObject(ImageDictId, OpenMode.ForRead), DBDictionary)
                Using dbDictionaryEnumerator As DbDictionaryEnumerator = ImageDict.GetEnumerator
                    While dbDictionaryEnumerator.MoveNext
                        Dim _current As DBDictionaryEntry = dbDictionaryEnumerator.Current
                        Dim iDef As RasterImageDef = TryCast(trans.GetObject(_current.Value, OpenMode.ForRead), RasterImageDef)
                        If iDef IsNot Nothing Then
                            imageDefs.Add(CType(_current, DictionaryEntry), iDef)
                        End If
                    End While
                End Using
            End If
        Catch ex As Exception
            ' Only a transaction this method started is disposed; a borrowed CurrentTransaction
            ' stays open for its owner.
            If trans IsNot CurrentTransaction Then
                trans.Dispose()
            End If
            Throw ex
        End Try
        If trans IsNot CurrentTransaction Then
            trans.Dispose()
        End If
        Return imageDefs
    End Function

    ''' <summary>
    ''' Returns the block table records behind the xref graph nodes, by default only those not
    ''' nested inside another xref. A node whose record cannot be opened or cast is skipped by the
    ''' inner empty Catch, so one bad node does not stop the rest.
    ''' </summary>
    Public Shared Function AllXrefs(ByVal dwgdata As Database, Optional WithNested As Boolean = False) As List(Of BlockTableRecord)
        Dim xrefRecords As New List(Of BlockTableRecord)

        Dim trans As Transaction
        If CurrentTransaction Is Nothing OrElse CurrentTransaction.IsDisposed Then
            trans = dwgdata.TransactionManager.StartTransaction
        Else
            trans = CurrentTransaction
        End If
        Try
            Dim modelRefs As List(Of XrefGraphNode) = AllXrefGraphNodes(dwgdata)
            For Each xn As XrefGraphNode In modelRefs
                ' With WithNested False a nested node is skipped; with True every non-root node is
                ' tried.
                If Not WithNested And xn.IsNested Then Continue For
                Try
                    Dim xrefRecord As BlockTableRecord = CType(trans.GetObject(xn.BlockTableRecordId, OpenMode.ForRead), BlockTableRecord)
                    ' Several nodes may lead to the same record, so Contains keeps each record
                    ' once.
                    If Not xrefRecords.Contains(xrefRecord) Then
                        xrefRecords.Add(xrefRecord)
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
            If trans IsNot CurrentTransaction Then
                trans.Dispose()
            End If
            Throw ex
        End Try
        If trans IsNot CurrentTransaction Then
            trans.Dispose()
        End If

        Return xrefRecords

    End Function

    ''' <summary>
    ''' Returns the DataLink objects in the data link dictionary, skipping entries of any other
    ''' type.
    ''' </summary>
    Public Shared Function AllDataLinks(ByVal dwgdata As Database) As List(Of DataLink)
        Dim dataLinks As New List(Of DataLink)()

        Dim DataLinkId As ObjectId
        Try
            DataLinkId = dwgdata.DataLinkDictionaryId
        Catch ex As Exception

        End Try
        ' If reading DataLinkDictionaryId threw, DataLinkId keeps its default null value, so the
        ' method returns an empty list before starting any transaction.
        If DataLinkId.IsNull Then
            Return dataLinks
        End If

        Dim trans As Transaction
        If CurrentTransaction Is Nothing OrElse CurrentTransaction.IsDisposed Then
            trans = dwgdata.TransactionManager.StartTransaction
        Else
            trans = CurrentTransaction
        End If

        Try
            Dim datalinkdictionary As DBDictionary = CType(trans.GetObject(DataLinkId, OpenMode.ForRead), DBDictionary)
            Using dbDictionaryEnumerator As DbDictionaryEnumerator = datalinkdictionary.GetEnumerator
                While dbDictionaryEnumerator.MoveNext
                    Dim _current As ObjectId = dbDictionaryEnumerator.Current.Value
                    Dim datalinkObj As DataLink = TryCast(trans.GetObject(_current, OpenMode.ForRead), DataLink)
                    If datalinkObj IsNot Nothing Then
                        dataLinks.Add(datalinkObj)
                    End If
                End While
            End Using
        Catch ex As Exception
            If trans IsNot CurrentTransaction Then
                trans.Dispose()
            End If
            Throw ex
        End Try
        If trans IsNot CurrentTransaction Then
            trans.Dispose()
        End If

        Return dataLinks

    End Function

    ''' <summary>
    ''' Looks up the PDF, DGN and DWF underlay definition dictionaries in the named objects
    ''' dictionary under the key each type reports, skipping any that are absent, then returns every
    ''' entry of those dictionaries keyed by its DictionaryEntry.
    ''' </summary>
    Public Shared Function AllUnderLays(ByVal dwgdata As Database) As Dictionary(Of DictionaryEntry, UnderlayDefinition)
        Dim underlayDefs As New Dictionary(Of DictionaryEntry, UnderlayDefinition)

        Dim trans As Transaction
        If CurrentTransaction Is Nothing OrElse CurrentTransaction.IsDisposed Then
            trans = dwgdata.TransactionManager.StartTransaction
        Else
            trans = CurrentTransaction
        End If

        Try
            Dim nod As DBDictionary = CType(trans.GetObject(dwgdata.NamedObjectsDictionaryId, OpenMode.ForRead), DBDictionary)

            Dim underlayDefDicts As New List(Of DBDictionary)
            Dim dictId As ObjectId
            Dim dict As DBDictionary
            Dim key As String

            ' Get PDF Underlay dictionary, if it exists
            key = UnderlayDefinition.GetDictionaryKey(GetType(PdfDefinition))
            If nod.Contains(key) Then
                dictId = nod.GetAt(key)
                dict = CType(trans.GetObject(dictId, OpenMode.ForRead), DBDictionary)
                underlayDefDicts.Add(dict)
            End If

            ' Get DGN Underlay dictionary, if it exists
            key = UnderlayDefinition.GetDictionaryKey(GetType(DgnDefinition))
            If nod.Contains(key) Then
                dictId = nod.GetAt(key)
                dict = CType(trans.GetObject(dictId, OpenMode.ForRead), DBDictionary)
                underlayDefDicts.Add(dict)
            End If

            ' Get DWF Underlay dictionary, if it exists
            key = UnderlayDefinition.GetDictionaryKey(GetType(DwfDefinition))
            If nod.Contains(key) Then
                dictId = nod.GetAt(key)
                dict = CType(trans.GetObject(dictId, OpenMode.ForRead), DBDictionary)
                underlayDefDicts.Add(dict)
            End If

            Dim defId As ObjectId
            Dim underlayDef As UnderlayDefinition
            For Each dict In underlayDefDicts
                For Each entry As DBDictionaryEntry In dict
                    defId = entry.Value
                    ' Unlike the raster and data link collectors, an entry of another type is not
                    ' skipped: CType throws, the own transaction is disposed and the exception
                    ' propagates.
                    underlayDef = CType(trans.GetObject(defId, OpenMode.ForRead), UnderlayDefinition)
                    underlayDefs.Add(CType(entry, DictionaryEntry), underlayDef)
                Next
            Next
        Catch ex As Exception
            If trans IsNot CurrentTransaction Then
                trans.Dispose()
            End If
            Throw ex
        End Try
        If trans IsNot CurrentTransaction Then
            trans.Dispose()
        End If

        Return underlayDefs

    End Function

    ''' <summary>
    ''' Finds raster images using this definition by walking its persistent reactors. Each reactor's
    ''' owner is opened and kept only if it is a RasterImage whose ImageDefId is this definition's
    ''' id, so other reactors drop out.
    ''' </summary>
    Public Shared Function ReferencesGet(ByVal raster As RasterImageDef) As List(Of RasterImage)
        Dim trans As Transaction = raster.Database.TransactionManager.TopTransaction
        Dim images As New List(Of RasterImage)
        For Each id As ObjectId In raster.GetPersistentReactorIds()
            Dim img As RasterImage
            Dim obj As DBObject = trans.GetObject(id, OpenMode.ForRead)
            ' The image sought is the owner of the reactor object, not the reactor itself.
            obj = trans.GetObject(obj.OwnerId, OpenMode.ForRead)
            img = TryCast(obj, RasterImage)
            If img IsNot Nothing Then
                If img.ImageDefId.Equals(raster.Id) Then
                    images.Add(img)
                End If
            End If
        Next
        Return images
    End Function

    ''' <summary>
    ''' Here the reactor ids themselves are checked for being an UnderlayReference that points back
    ''' to this definition.
    ''' </summary>
    Public Shared Function ReferencesGet(ByVal underlay As UnderlayDefinition) As List(Of UnderlayReference)
        Dim trans As Transaction = underlay.Database.TransactionManager.TopTransaction
        Dim refs As New List(Of UnderlayReference)
        For Each id As ObjectId In underlay.GetPersistentReactorIds()
            Dim underlayRef As UnderlayReference = TryCast(trans.GetObject(id, OpenMode.ForRead), UnderlayReference)
            If underlayRef IsNot Nothing Then
                If underlayRef.DefinitionId.Equals(underlay.Id) Then
                    refs.Add(underlayRef)
                End If
            End If
        Next
        Return refs
    End Function

    ''' <summary>
    ''' Returns the link's targets that open as entities; other target objects are left out.
    ''' </summary>
    Public Shared Function ReferencesGet(ByVal dataL As DataLink) As List(Of Entity)
        Dim trans As Transaction = dataL.Database.TransactionManager.TopTransaction
        Dim targets As New List(Of Entity)
        For Each id As ObjectId In dataL.GetTargets()
            Dim ent As Entity = TryCast(trans.GetObject(id, OpenMode.ForRead), Entity)
            If ent IsNot Nothing Then
                targets.Add(ent)
            End If
        Next
        Return targets
    End Function

    ''' <summary>
    ''' Counts block references through GetBlockReferenceIds with both flags set. Any exception
    ''' gives 0, so 0 means either no references or a failed lookup.
    ''' </summary>
    Public Shared Function ReferenceCount(ByVal Xref As BlockTableRecord) As Integer
        Try
            Return Xref.GetBlockReferenceIds(True, True).Count
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Like the other overloads, returns 0 when ReferencesGet throws, for example when there is no
    ''' top transaction to open objects in.
    ''' </summary>
    Public Shared Function ReferenceCount(ByVal UnderlayDef As UnderlayDefinition) As Integer
        Try
            Return ReferencesGet(UnderlayDef).Count
        Catch
            Return 0
        End Try
    End Function

    Public Shared Function ReferenceCount(ByVal Raster As RasterImageDef) As Integer
        Try
            Return ReferencesGet(Raster).Count
        Catch
            Return 0
        End Try
    End Function

    Public Shared Function ReferenceCount(ByVal DataL As DataLink) As Integer
        Try
            Return ReferencesGet(DataL).Count
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Unloads and then erases the definition, opened for write if it was read. References to it
    ''' are left as they are, so callers repoint them first, as RenameTo does.
    ''' </summary>
    Public Shared Sub Detach(ByVal raster As RasterImageDef, ByVal dictItem As DictionaryEntry)
        ' Erase needs the object open for write, so a definition opened for read is upgraded
        ' first.
        If Not raster.IsWriteEnabled Then raster.UpgradeOpen()
        raster.Unload(True)
        raster.Erase()
    End Sub

    Public Shared Sub Detach(ByVal UnderlayDef As UnderlayDefinition, ByVal dictItem As DictionaryEntry)
        ' Same order as the raster overload: upgrade, unload, then erase.
        If Not UnderlayDef.IsWriteEnabled Then UnderlayDef.UpgradeOpen()
        UnderlayDef.Unload()
        UnderlayDef.Erase()
    End Sub

    ''' <summary>
    ''' Replaces the definition with a new one of the same concrete type, storing the same source
    ''' file and item name under newName in that type's dictionary, repointing every reference and
    ''' erasing the old one; the ByRef argument then holds the new definition. Types other than PDF,
    ''' DGN and DWF return with nothing changed. Needs a top transaction and an existing dictionary
    ''' for the type, since GetAt is called without a Contains check.
    ''' </summary>
    Public Shared Sub RenameTo(ByVal newName As String, ByRef underlay As UnderlayDefinition)
        Dim trans As Transaction = underlay.Database.TransactionManager.TopTransaction
        Dim pdfDef As PdfDefinition = TryCast(underlay, PdfDefinition)
        Dim newDef As UnderlayDefinition
        Dim dict As DBDictionary
        Dim dictId As ObjectId
        Dim key As String
        Dim dgnDef As DgnDefinition = TryCast(underlay, DgnDefinition)
        Dim dwfDef As DwfDefinition = TryCast(underlay, DwfDefinition)
        If pdfDef IsNot Nothing Then
            key = UnderlayDefinition.GetDictionaryKey(GetType(PdfDefinition))
            newDef = New PdfDefinition()
        ElseIf dgnDef IsNot Nothing Then
            key = UnderlayDefinition.GetDictionaryKey(GetType(DgnDefinition))
            newDef = New DgnDefinition()
        ElseIf dwfDef IsNot Nothing Then
            key = UnderlayDefinition.GetDictionaryKey(GetType(DwfDefinition))
            newDef = New DwfDefinition()
        Else
            Exit Sub
        End If
        dictId = CType(trans.GetObject(underlay.Database.NamedObjectsDictionaryId, OpenMode.ForRead), DBDictionary).GetAt(key)
        dict = CType(trans.GetObject(dictId, OpenMode.ForWrite), DBDictionary)
        newDef.SourceFileName = underlay.SourceFileName
        newDef.ItemName = underlay.ItemName
        Try
            ' A failed load is ignored so the rename still completes when the source file cannot
            ' be loaded.
            newDef.Load(Nothing)
        Catch
        End Try
        dict.SetAt(newName, newDef)
        ' SetAt gives newDef its ObjectId, which the loop below assigns to each reference.
        trans.AddNewlyCreatedDBObject(newDef, True)
        ' References must be gathered before Detach, since they are found through the old
        ' definition's reactors.
        Dim refs As List(Of UnderlayReference) = ReferencesGet(underlay)
        For Each underlayRef As UnderlayReference In refs
            ' ReferencesGet opens references for read, so each is upgraded before its DefinitionId
            ' changes.
            underlayRef.UpgradeOpen()
            underlayRef.DefinitionId = newDef.ObjectId
        Next
        Detach(underlay, Nothing)
        underlay = newDef
    End Sub

    ''' <summary>
    ''' Raster counterpart of the underlay RenameTo: a new definition in the image dictionary under
    ''' newName takes over the old one's images, then the old one is detached. Copying each file
    ''' name and loading are in separate Try blocks, so one failure does not stop the others.
    ''' </summary>
    Public Shared Sub RenameTo(ByVal newName As String, ByRef raster As RasterImageDef)
        Dim trans As Transaction = raster.Database.TransactionManager.TopTransaction
        Dim imageDict As DBDictionary
        Dim imageDictId As ObjectId = RasterImageDef.GetImageDictionary(raster.Database)
        imageDict = CType(trans.GetObject(imageDictId, OpenMode.ForWrite), DBDictionary)
        Dim newDef As New RasterImageDef()
        Try
            newDef.SourceFileName = raster.SourceFileName
        Catch
        End Try
        Try
            newDef.ActiveFileName = raster.ActiveFileName
        Catch
        End Try
        Try
            newDef.Load()
        Catch
        End Try
        Dim newDefId As ObjectId = imageDict.SetAt(newName, newDef)
        trans.AddNewlyCreatedDBObject(newDef, True)
        ' Reactors are switched on while images are associated with the new definition and
        ' switched off afterwards, whatever their state was before.
        RasterImage.EnableReactors(True)
        Dim images As List(Of RasterImage) = ReferencesGet(raster)
        For Each img As RasterImage In images
            img.UpgradeOpen()
            ' Each image is both associated with the new definition object and given its id from
            ' SetAt.
            img.AssociateRasterDef(newDef)
            img.ImageDefId = newDefId
        Next
        RasterImage.EnableReactors(False)
        Detach(raster, Nothing)
        raster = newDef
    End Sub
End Class
End Namespace
