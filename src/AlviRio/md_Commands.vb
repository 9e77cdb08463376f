' Provides AutoCAD commands and one LISP function that create, edit and refresh text fields whose
' codes embed a spreadsheet cell lookup. Each entry point gathers single-line text, MText or block
' attributes, either picked by the user or found by walking every block table record. The field
' code is split around its spreadsheet calls by ExcelField, the cell value is fetched through the
' shared WorkbookCache in DataStore, the code is rebuilt, and a Field is evaluated and attached.
' The entry points share state through shared fields. Each command must set DataStore, mTran and
' mDrawingFolder before any CreateAndEdit call, and it resets the counters and DataStore when it
' finishes. The typed CreateAndEdit overloads and ExcelCode_GetObjectId open objects through
' mTran, so it must hold the transaction that opened the entity being edited.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports App.Spreadsheets
Imports JTBW_AutoCAD
Imports JTBW_AutoCAD.Commons1
Imports StringTables

Namespace AlviRio
    ''' <summary>
    ''' Holds only shared members. All working state lives in shared fields, so one command runs at
    ''' a time and each command resets that state before and after its work.
    ''' </summary>
    Public Class md_Commands
        Public Const const_Licensed = "LICENSE-KEY-PLACEHOLDER"
        ''' <summary>
        ''' Each command creates a fresh cache and disposes it with a Using block, then sets the
        ''' field to Nothing. ParseReference, GetCellValue and GetValue are called on it only while
        ''' a command is running.
        ''' </summary>
        Friend Shared DataStore As WorkbookCache
        Private Shared _Tran As Transaction
        ''' <summary>
        ''' Set during the block table walk to "PS/" plus the layout name for layout records (model
        ''' space included), to the anonymous name plus " - " and the effective name, or to the
        ''' plain block name. It is read only by the error report in CreateAndEdit.
        ''' </summary>
        Private Shared sheetname As String
        ''' <summary>
        ''' errorCount is raised by the catch blocks in AddExcelField and CreateAndEdit, and
        ''' sucessCount by each successful evaluation in UpdateFieldCode. Commands zero both before
        ''' and after their work and print them to the command line.
        ''' </summary>
        Private Shared errorCount As Integer
        Private Shared sucessCount As Integer
        ''' <summary>
        ''' Folder of the drawing currently being processed, handed to ParseReference by
        ''' ExcelCode_Class. CollectFieldCodes and RunDatabase reset it for each database, so while
        ''' an xref is parsed it points at that xref's folder.
        ''' </summary>
        Private Shared mDrawingFolder As String

        ''' <summary>
        ''' Openings of the field-code forms for a DIESEL expression, an arithmetic expression and a
        ''' custom drawing-property variable.
        ''' </summary>
        Const const_field__Start = "%<\AcDiesel "
        Const const_field__expr_start = "%<\AcExpr "
        Const const_field__set_customDP_start = "%<\AcVar CustomDP."
        Public Shared mNotFoundText As String = "[Not Found]"

        ''' <summary>
        ''' Returns False when CheckLicenseOrTrial's result equals the string-table entry
        ''' GetString96, and True otherwise. The count written back into remaining is not read here.
        ''' The commands only do their work when this returns False.
        ''' </summary>
        Private Shared Function LicenseCheck() As Boolean

            'Requires Reference To License Assembly
            Dim remaining As Integer = 0
            If StartUp_Class_1.JTBW_License.CheckLicenseOrTrial(False, remaining, False) = StringTable.GetString96() Then
                Return False
            End If

            Return True

        End Function

        '7/12/2022 - Make Select Object method reusable
        '
        ''' <summary>
        ''' For selecting Text Annotations... LIMIT TO:  DBText, MText, Attribute, Attribute within Block and Field within Attribute
        ''' </summary>
        Public Shared Function SelectText() As ObjectId

            ' Builds a picker that repeats until it gets a single-line text, an MText, or an
            ' attribute belonging to the picked block. Enter or Escape ends the loop, and the
            ' function then returns ObjectId.Null.
            Dim opt = New PromptEntityOptions("Select Text, Attribute, or Attribute Field")
            opt.SetRejectMessage(vbLf & "Please pick only a text object or attribute object")
            opt.AllowNone = True
            opt.AllowObjectOnLockedLayer = True 'pick up locked layer texts.
            ' Passing True as the second argument requests an exact class match, so derived
            ' classes such as AttributeDefinition (a DBText subclass) are rejected at the prompt.
            opt.AddAllowedClass(GetType(DBText), True)
            opt.AddAllowedClass(GetType(MText), True)
            opt.AddAllowedClass(GetType(AttributeReference), True)
            'There are limits to nesting so blocks do not fully work
            opt.AddAllowedClass(GetType(BlockReference), True)

            Dim Res As PromptEntityResult
            '#######################################################################################
            Dim oEd = ThisEditor()
            ' This transaction is only used to read the picked block reference. Every return path
            ' leaves the Using block without Commit, so nothing opened here is written.
            Dim oTrans As Transaction = NewTrans(Nothing)
            Dim oCommon As New AcadDrawing(ThisDatabase(), oTrans)
            Using myTrans = oTrans
                '############################## SELECT A TEXT OBJECT  OR ATTRIBUTE ######################################
                Do

                    ' AllowNone makes Enter return PromptStatus.None. Like a cancel, that falls
                    ' into the Else branch and exits the loop.
                    Res = oEd.GetEntity(opt)
                    If Res.Status = PromptStatus.OK Then

                        'Will pick up texts on locked layers. Kind of a bug...
                        Select Case Res.ObjectId.ObjectClass.DxfName
                            Case "INSERT"
                                '----------------------------------
                                Dim oBR = CType(oTrans.GetObject(Res.ObjectId, OpenMode.ForRead), BlockReference)
                                ' Does this block contain an attribute collection?
                                If Not oBR.AttributeCollection Is Nothing Then
                                    'если блок динамический - не работает ! выбираем атрибут входящий в блок
                                    Dim optNested As PromptNestedEntityOptions = New PromptNestedEntityOptions(vbLf & "Select attribute or embedded field for the attribute")
                                    ' The nested pick reuses the point of the first pick, so the
                                    ' user does not click a second time. It resolves whatever lies
                                    ' under that point inside the block.
                                    optNested.NonInteractivePickPoint = Res.PickedPoint
                                    optNested.UseNonInteractivePickPoint = True

                                    Dim acNestedEnts As PromptNestedEntityResult = oEd.GetNestedEntity(optNested)
                                    If acNestedEnts.Status = PromptStatus.OK Then
                                        Select Case acNestedEnts.ObjectId.ObjectClass.DxfName
                                            Case "ATTRIB"
                                                ' Цикл по всем атрибутам выбранного блока
                                                Dim found As Boolean = False
                                                ' Accepts the nested pick only when it is one of
                                                ' this reference's own attributes. An attribute of a
                                                ' deeper nested block fails the test, gets a
                                                ' message, and the loop prompts again.
                                                For Each id_Att As ObjectId In oBR.AttributeCollection
                                                    If id_Att = acNestedEnts.ObjectId Then
                                                        found = True
                                                        Exit For
                                                    End If
                                                Next

                                                If found Then
                                                    Return acNestedEnts.ObjectId
                                                Else
                                                    oEd.WriteMessage(StringTable.GetString102())
                                                End If

                                            Case Else
                                                oEd.WriteMessage(StringTable.GetString103())
                                        End Select
                                    Else
                                        oEd.WriteMessage(StringTable.GetString103())
                                    End If
                                Else

                                    oEd.WriteMessage(vbLf & "It appears that this block has no attributes")
                                End If
                            ' Plain DBText and MText ids are returned as picked, and the caller
                            ' works out which overload handles them.
                            Case Else
                                '---------------------------------- 
                                Return Res.ObjectId

                        End Select
                    Else
                        'Cancel
                        Exit Do
                    End If

                Loop

                ' Reached only after a cancel or Enter. Nothing for an ObjectId is ObjectId.Null,
                ' which callers test to stop their own loops.
                Return Nothing

            End Using

        End Function

        ''' <summary>
        ''' Runs the interactive create-or-edit loop. Each pick goes to a typed CreateAndEdit with
        ''' bolVerify True, which shows the path dialog even when the text has no field yet, so a
        ''' field can be created as well as edited. The drawing regenerates after each change.
        ''' </summary>
        <CommandMethod("JTBWPLUGINS", "ExcelTextFieldCreateOrEdit", CommandFlags.Modal)>
        Public Shared Sub cmdCreateAndEdit()
            If LicenseCheck() = False Then

                DataStore = New WorkbookCache

                '#########INITIALIZE EXCEL
                DataStore.DefaultDirectory = System.IO.Path.GetDirectoryName(ThisDocument().Name)
                errorCount = 0
                sucessCount = 0
                Dim mTransaction As Transaction = NewTrans(Nothing)
                Dim oDrawing = New AcadDrawing(ThisDatabase(), mTransaction)
                ' The typed CreateAndEdit overloads open and register fields through mTran, so it
                ' must hold this transaction before the first pick.
                mTran = mTransaction

                'Set File Path for Reading or Updating from Excel
                mDrawingFolder = System.IO.Path.GetDirectoryName(ThisFileName(oDrawing.Database))

                ' Disposing DataStore at the end of this block releases the cache. The field is
                ' then set to Nothing so later calls cannot reach the disposed cache.
                Using DataStore
                    Using mTransaction
                        Do
                            Dim oBR_id = SelectText()
                            ' SelectText returns Null on cancel or Enter, which ends the session
                            ' normally.
                            If oBR_id = ObjectId.Null Then
                                Exit Do
                            End If
                            '***************************** USE SOME EXCELFIELD METHODS ****************************************************
                            Try

                                Dim oEnt = CType(mTransaction.GetObject(oBR_id, OpenMode.ForRead), Entity)

                                ' At most one TryCast gives a non-Nothing reference in each branch
                                ' test. That reference picks the overload that rewrites the
                                ' entity's field.
                                Dim oMT As MText = TryCast(oEnt, MText)
                                Dim oDBT As DBText = TryCast(oEnt, DBText)
                                Dim oATTDef As AttributeReference = TryCast(oEnt, AttributeReference)

                                If Not oMT Is Nothing Then
                                    If CreateAndEdit(oMT, True) Then _
                                        ThisEditor.Regen()
                                ElseIf Not oDBT Is Nothing Then
                                    If CreateAndEdit(oDBT, True) Then _
                                        ThisEditor.Regen()

                                ElseIf Not oATTDef Is Nothing Then
                                    If CreateAndEdit(oATTDef, True) Then _
                                        ThisEditor.Regen()

                                End If

                            Catch ex As System.Exception
                                MessageboxShow("Can not edit or create Excel Field: " & ex.Message)
                                ' A failure stops further picks, but execution still reaches the
                                ' Commit below, so edits from earlier picks in the same session
                                ' are kept.
                                Exit Do
                            End Try

                        Loop

                        ' One commit covers every pick in the session.
                        mTransaction.Commit()

                    End Using

                    DataStore = Nothing
                    errorCount = 0
                    sucessCount = 0
                End Using
            End If

        End Sub

        ''' <summary>
        ''' Called from LISP after an MText has been created. It treats the last entity in the
        ''' current space as that MText, clears it, and runs the creation dialog on it. If the
        ''' dialog is cancelled or nothing evaluates, the MText is erased. The result is T, or nil
        ''' when LicenseCheck returns True.
        ''' </summary>
        <LispFunction("l+InsertExcelTextField")>
        Public Shared Function lspCreateAndEdit(args As ResultBuffer) As Object
            If LicenseCheck() Then
                Return New TypedValue(CInt(LispDataType.Nil))
            End If

            DataStore = New WorkbookCache

            '#########INITIALIZE EXCEL
            DataStore.DefaultDirectory = System.IO.Path.GetDirectoryName(ThisDocument().Name)
            errorCount = 0
            sucessCount = 0
            Dim mTransaction As Transaction = NewTrans(Nothing)
            Dim oDrawing = New AcadDrawing(ThisDatabase(), mTransaction)
            mTran = mTransaction

            'Set File Path for Reading or Updating from Excel
            mDrawingFolder = System.IO.Path.GetDirectoryName(ThisFileName(oDrawing.Database))

            Using DataStore
                Using mTransaction

                    Dim idTxBw As ObjectId
                    ' The loop keeps only the last id in the current space's iteration order,
                    ' which is the entity the LISP caller expects to have just been added.
                    For Each objId As ObjectId In oDrawing.CurSpace(OpenMode.ForRead)

                        idTxBw = objId

                    Next

                    ' An empty current space gives T with nothing changed.
                    If idTxBw <> ObjectId.Null Then
                        Try

                            ' Opened for write because its contents and width are cleared straight
                            ' away.
                            Dim obj = CType(mTransaction.GetObject(idTxBw, OpenMode.ForWrite), Entity)

                            Dim mTxBw As MText = TryCast(obj, MText)

                            If mTxBw IsNot Nothing Then
                                mTxBw.Contents = ""
                                ' A width of zero gives the MText no wrapping boundary, so the
                                ' field text sets the line length. Empty contents means the field
                                ' is built from nothing.
                                mTxBw.Width = 0

                                If CreateAndEdit(mTxBw, True) Then
                                    ThisEditor.Regen()
                                Else
                                    ' The entity is normally still write-enabled from the ForWrite
                                    ' open. The guard only upgrades it when needed before erasing,
                                    ' so no blank MText is left behind.
                                    If Not mTxBw.IsWriteEnabled Then mTxBw.UpgradeOpen()
                                    mTxBw.Erase()
                                End If

                            End If
                        Catch ex As System.Exception
                            MessageboxShow("Can not edit or create Excel Field: " & ex.Message)
                            ' Returns without Commit, so disposing the transaction rolls back the
                            ' cleared contents along with anything else done here.
                            Return New TypedValue(CInt(LispDataType.T_atom))
                        End Try
                    Else
                        Return New TypedValue(CInt(LispDataType.T_atom))
                    End If
                    ' Keeps either the new field or the erase.
                    mTransaction.Commit()
                End Using

                DataStore = Nothing
                errorCount = 0
                sucessCount = 0
            End Using

            Return New TypedValue(CInt(LispDataType.T_atom))
        End Function

        ''' <summary>
        ''' Hands the link to ExcelPathForm for editing. LinkRecord is a structure, so the edited
        ''' copy must be written back through the ByRef argument on OK. A cancel leaves the argument
        ''' unchanged and returns False.
        ''' </summary>
        Private Shared Function ShowInnerForm(ByRef oTextField As LinkRecord) As Boolean
            Dim frmInner As New ExcelPathForm

            frmInner._link = oTextField

            If Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(frmInner) = DialogResult.OK Then
                oTextField = frmInner._link

                Return True
            Else

                Return False
            End If
        End Function

        '//////////////////////////////////////////////////////////////////////////////////////////////////////////////
        'FIX ALL DRAWINGS AND ALL XREFS----------------------- (we don't save an xref or XREF BLOCK that has no issues... save memory)
        <CommandMethod("JTBWPLUGINS", "FixExcelTextFields", CommandFlags.Session)>
        Public Shared Sub cmdFixAll()
            ' Fixes fields in the drawing and, optionally, in its xrefs in two phases. Every link
            ' is collected first, then one PageOrderDialog lets the user repath them all at once.
            ' Only after OK are entities rewritten and changed xrefs saved and reloaded.
            If LicenseCheck() = False Then

                Dim acDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument

                Dim acCurEd As Editor = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor
                Dim FixXrefs As Boolean = False

                Dim pKeyOptsResult As PromptResult

                ' Yes turns on xref processing. Enter (PromptStatus.None) continues without xrefs.
                ' Escape or any other status leaves before anything is opened.
                Dim pKeyOpts As PromptKeywordOptions = New PromptKeywordOptions(StringTable.GetString106())

                pKeyOpts.Keywords.Add("Yes")
                pKeyOpts.Keywords.Add("No")

                pKeyOpts.AppendKeywordsToMessage = False
                pKeyOpts.AllowNone = True

                pKeyOptsResult = acCurEd.GetKeywords(pKeyOpts)

                If pKeyOptsResult.Status = PromptStatus.OK Then
                    If pKeyOptsResult.StringResult = "Yes" Then
                        FixXrefs = True
                    End If
                ElseIf pKeyOptsResult.Status = PromptStatus.None Then
                    'Do Nothing
                Else
                    Exit Sub
                End If

                'DO WORK:
                DataStore = New WorkbookCache

                '#########INITIALIZE EXCEL
                DataStore.DefaultDirectory = System.IO.Path.GetDirectoryName(acDoc.Name)
                errorCount = 0
                sucessCount = 0

                Using DataStore

                    'Start Main TRANSACTION - MUST WRAP A TRANSACTION FOR CHANGES!!! PARENT...
                    Dim myTrans = acDoc.Database.TransactionManager.StartTransaction
                    ' The main transaction stays open until the end so ApplyFieldUpdates can find
                    ' it as the main database's TopTransaction.
                    Dim oDrawing = New AcadDrawing(acDoc.Database, myTrans)

                    ' These three collections are filled together, one entry per kept xref, so an
                    ' index into one matches the same xref in the others. The later loops rely on
                    ' this through Counter.
                    Dim mListXrefDocumentInUse As New List(Of AcadDrawing)
                    Dim mListDocLocks As New List(Of DocumentLock)

                    Dim idcolReloadXrefs As New ObjectIdCollection

                    'Add Extra Level To Run All Xrefs.....##================================================================
                    Using acDoc.LockDocument()
                        Using myTrans

                            'ADD THE MAIN DRAWING UPDATES... AT LEAST THE BLOCKS... TO LIST
                            Dim myListTextField As List(Of KeyValuePair(Of ObjectId, LinkRecord)) = CollectFieldCodes(oDrawing)

                            ' For each xref, OpenDwgAsHiddenDatabase returns the database and,
                            ' through doc, a document when it provides one. A document is locked.
                            ' Without a document, this code owns the database and must save, close
                            ' and dispose it.
                            If FixXrefs Then
                                Dim XrefList As List(Of BlockTableRecord) = AllXPaths.AllXrefs(acDoc.Database, False)
                                Dim myDocumentLock As DocumentLock
                                For Each xRefBtr In XrefList
                                    Dim db As Database
                                    Dim doc As Document
                                    myDocumentLock = Nothing
                                    doc = Nothing
                                    ' GetXrefDatabase(True) gives the xref's database, and its
                                    ' Filename is the path opened here.
                                    db = OpenDwgAsHiddenDatabase(xRefBtr.GetXrefDatabase(True).Filename, doc)

                                    If doc IsNot Nothing Then
                                        'LOCK DOC
                                        myDocumentLock = doc.LockDocument
                                    End If
                                    'Edit file before updating...
                                    Dim myListTextFieldXref As List(Of KeyValuePair(Of ObjectId, LinkRecord))
                                    ' Each xref gets its own transaction. It stays open until the
                                    ' xref is committed or released, so the collected ids remain
                                    ' usable during the update phase.
                                    Dim XrefDrawing As AcadDrawing = New AcadDrawing(db, NewTrans(db))

                                    myListTextFieldXref = CollectFieldCodes(XrefDrawing)
                                    ' Only xrefs holding at least one spreadsheet field are kept
                                    ' open. Their links join the main list so the single dialog
                                    ' covers them too.
                                    If myListTextFieldXref.Count > 0 Then
                                        'ADD XREF PROCESS to the main list
                                        myListTextField.AddRange(myListTextFieldXref)
                                        'keep this xref open and run the update on this database after success
                                        mListXrefDocumentInUse.Add(XrefDrawing)
                                        mListDocLocks.Add(myDocumentLock)
                                        idcolReloadXrefs.Add(xRefBtr.Id)

                                    Else
                                        ' An xref with no fields is released at once, and its
                                        ' transaction is disposed without committing.
                                        ReleaseXref(XrefDrawing, myDocumentLock)
                                    End If

                                Next

                            End If

                            'UPDATE
                            If ApplyFieldUpdates(myListTextField) Then

                                ' ApplyFieldUpdates returns True only when there were links and
                                ' the user confirmed the dialog.
                                If mListXrefDocumentInUse.Count > 0 Then
                                    'UPDATE XREFS OPEN

                                    Dim Counter As Integer = 0
                                    For Each xRefEdit In mListXrefDocumentInUse
                                        Dim myDocumentLock As DocumentLock
                                        myDocumentLock = mListDocLocks(Counter)

                                        ' A document-backed xref has its lock disposed, then its
                                        ' transaction committed, then the document saved through
                                        ' late-bound COM calls. Their member names come from
                                        ' GetString109 and GetString110, and the file is
                                        ' identified by name only.
                                        If myDocumentLock IsNot Nothing Then
                                            myDocumentLock.Dispose()

                                            xRefEdit.Transaction.Commit()
                                            CallByName(CallByName(Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication, StringTable.GetString109(), CallType.Get, System.IO.Path.GetFileName(xRefEdit.Database.Filename)), StringTable.GetString110(), CallType.Method)
                                        Else
                                            ' A database opened without a document is committed
                                            ' and then saved over its own file in the format it
                                            ' was originally saved in. CloseInput(True) finishes
                                            ' reading the file before the database is disposed.
                                            Dim db As Database
                                            db = xRefEdit.Database
                                            xRefEdit.Transaction.Commit()
                                            db.SaveAs(db.Filename, db.OriginalFileSavedByVersion)
                                            db.CloseInput(True)
                                            db.Dispose()
                                        End If
                                        Counter += 1
                                    Next

                                    'DO THIS ONE TIME AT THE END OF ALL RELOADS
                                    If idcolReloadXrefs.Count > 0 Then
                                        ' Reloading once after every save makes the host drawing
                                        ' show the new xref contents.
                                        acDoc.Database.ReloadXrefs(idcolReloadXrefs)
                                    End If

                                End If

                            Else
                                ' Nothing is written: the xrefs kept open are released unchanged.
                                For Counter As Integer = 0 To mListXrefDocumentInUse.Count - 1
                                    ' Counter indexes the drawing list and the lock list together,
                                    ' as they were filled.
                                    ReleaseXref(mListXrefDocumentInUse(Counter), mListDocLocks(Counter))
                                Next
                            End If 'ApplyFieldUpdates(myListTextField)

                            ' Commits the main drawing's edits. ApplyFieldUpdates made them
                            ' through TopTransaction, which for the main database is this
                            ' transaction.
                            myTrans.Commit()

                        End Using
                    End Using

                End Using

                acCurEd.WriteMessage("Finished Fixing.  Updated " & errorCount.ToString & " Fields and found " & sucessCount.ToString & " Fields that are OK.")

                DataStore = Nothing
                errorCount = 0
                sucessCount = 0
                ' Regenerates so the updated field values are redrawn.
                acCurEd.Regen()
            End If

        End Sub

        ''' <summary>
        ''' Releases an xref kept open and left unchanged: its transaction, then its document's lock
        ''' or, for a database opened here, the database itself.
        ''' </summary>
        Private Shared Sub ReleaseXref(ByVal xref As AcadDrawing, ByVal lock As DocumentLock)
            ' Disposing the transaction without Commit rolls back anything done in it. The
            ' database is closed and disposed only when no document lock exists, because in that
            ' case this code opened it.
            xref.Transaction.Dispose()
            If lock IsNot Nothing Then
                lock.Dispose()
            Else
                xref.Database.CloseInput(True)
                xref.Database.Dispose()
            End If
        End Sub

        '//////////////////////////////////////////////////////////////////////////////////////////////////////////////
        'CURRENT DRAWING:
        <CommandMethod("JTBWPLUGINS", "ExcelTextFieldUpdAll", CommandFlags.Session)>
        Public Shared Sub cmdUpdAll()
            ' Refreshes every existing field in the active drawing through RunDatabase without any
            ' dialog, then reports and resets the counters. With Yes, each xref is opened and run
            ' the same way, saved if changed and released, and then all xrefs are reloaded.
            If LicenseCheck() = False Then

                Dim acDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
                Dim acCurEd As Editor = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor

                Dim FixXrefs As Boolean = False

                Dim pKeyOptsResult As PromptResult

                Dim pKeyOpts As PromptKeywordOptions = New PromptKeywordOptions(StringTable.GetString114())

                pKeyOpts.Keywords.Add("Yes")
                pKeyOpts.Keywords.Add("No")

                pKeyOpts.AppendKeywordsToMessage = False
                pKeyOpts.AllowNone = True

                pKeyOptsResult = acCurEd.GetKeywords(pKeyOpts)

                If pKeyOptsResult.Status = PromptStatus.OK Then
                    If pKeyOptsResult.StringResult = "Yes" Then
                        FixXrefs = True
                    End If
                ElseIf pKeyOptsResult.Status = PromptStatus.None Then
                    'Do Nothing
                Else
                    Exit Sub
                End If

                'DO WORK:
                DataStore = New WorkbookCache

                '#########INITIALIZE EXCEL
                DataStore.DefaultDirectory = System.IO.Path.GetDirectoryName(acDoc.Name)
                errorCount = 0
                sucessCount = 0

                Using DataStore

                    ' The document lock is needed because this command runs with
                    ' CommandFlags.Session, outside the normal document context.
                    Using acDoc.LockDocument()

                        '#####################USE STANDARD METHOD TO RUN MODEL SPACE #################################

                        RunDatabase(acDoc.Database, False)

                        acCurEd.WriteMessage(StringTable.GetString115() & errorCount.ToString & " Fields and found " & sucessCount.ToString & " Fields that are OK.")
                        errorCount = 0
                        sucessCount = 0
                        'Below only applies to XREFS!!
                        If FixXrefs Then
                            'Add Extra Level To Run All Xrefs.....##================================================================
                            Dim mTransPYramid As Transaction = acDoc.Database.TransactionManager.StartTransaction
                            ' This outer transaction on the host database only wraps the xref loop
                            ' and the reload. Each xref's edits run in the transaction RunDatabase
                            ' starts on that xref's database.
                            Dim mDrawingPyramid = New AcadDrawing(acDoc.Database, mTransPYramid)
                            Using mTransPYramid
                                ' AllXrefs is called with False here, the same argument cmdFixAll
                                ' passes.
                                Dim XrefList As List(Of BlockTableRecord) = AllXPaths.AllXrefs(acDoc.Database, False)
                                Dim idcolReloadXrefs As New ObjectIdCollection
                                Dim myDocumentLock As DocumentLock
                                For Each xRefBtr In XrefList
                                    Dim db As Database
                                    Dim doc As Document
                                    myDocumentLock = Nothing
                                    doc = Nothing
                                    ' As in cmdFixAll, a returned document means its lock must be
                                    ' taken. Otherwise the database opened here must be closed by
                                    ' this code.
                                    db = OpenDwgAsHiddenDatabase(xRefBtr.GetXrefDatabase(True).Filename, doc)
                                    If doc IsNot Nothing Then
                                        myDocumentLock = doc.LockDocument
                                    End If
                                    ' Each xref runs in its own transaction inside RunDatabase,
                                    ' committed before the file is saved. The lock and a database
                                    ' opened here are released, changed or not.
                                    Try
                                        ' True means at least one entity in the xref had a field
                                        ' rewritten and evaluated. An unchanged xref is not saved.
                                        If RunDatabase(db, False) Then
                                            If doc IsNot Nothing Then
                                                If myDocumentLock IsNot Nothing Then
                                                    myDocumentLock.Dispose()
                                                    ' Clearing the variable stops the Finally block from
                                                    ' disposing the same lock a second time.
                                                    myDocumentLock = Nothing
                                                End If
                                                '1/16/2024 - DO NOT RISK NOT SAVING... MAY CLOSE DWG!
                                                CallByName(CallByName(Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication, StringTable.GetString109(), CallType.Get, System.IO.Path.GetFileName(db.Filename)), StringTable.GetString110(), CallType.Method)
                                            Else
                                                ' Writes over the xref's own file, keeping the
                                                ' format version it was last saved in.
                                                db.SaveAs(db.Filename, db.OriginalFileSavedByVersion)
                                            End If
                                        End If
                                    Finally
                                        ' Runs whether or not RunDatabase succeeded. A lock still
                                        ' held is released. A database opened here is closed and
                                        ' disposed. A document-backed database is left open.
                                        If myDocumentLock IsNot Nothing Then
                                            myDocumentLock.Dispose()
                                        ElseIf doc Is Nothing Then
                                            db.CloseInput(True)
                                            db.Dispose()
                                        End If
                                    End Try

                                    ' Every xref is queued for reload, changed or not.
                                    idcolReloadXrefs.Add(xRefBtr.Id)

                                Next
                                ' Makes the original drawing the active document again before its
                                ' xrefs are reloaded.
                                Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument = acDoc
                                If idcolReloadXrefs.Count > 0 Then
                                    acDoc.Database.ReloadXrefs(idcolReloadXrefs)
                                End If

                                ' Committing the outer transaction comes after the reload. Nothing
                                ' else is written through it.
                                mTransPYramid.Commit()

                            End Using

                            acCurEd.WriteMessage(StringTable.GetString116() & errorCount.ToString & " Fields and found " & sucessCount.ToString & " Fields that are OK.")

                        End If

                    End Using

                End Using

                DataStore = Nothing
                errorCount = 0
                sucessCount = 0
                acCurEd.Regen()
            End If

        End Sub

        '//////////////////////////////////////////////////////////////////////////////////////////////////////////////
        '//////////////////////////////////////////////////////////////////////////////////////////////////////////////
        'UPDATE ALL THAT ARE SELECTED ---------------------------------------
        <CommandMethod("JTBWPLUGINS", "ExcelTextFieldUpd", CommandFlags.Modal)>
        Public Shared Sub cmdUpd()

            ' Refreshes only the selected entities. The filter allows TEXT, MTEXT and INSERT
            ' between two operator entries from the string table. Each id goes to CreateAndEdit
            ' without a known link, so no dialog appears and only existing fields are rewritten.
            If LicenseCheck() = False Then

                Dim acDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
                Dim oEd As Editor = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor

                Dim objSet As SelectionSet
                Dim pso = New PromptSelectionOptions()
                Dim psr As PromptSelectionResult
                Dim sf As New SelectionFilter(New TypedValue() {
                                              New TypedValue(CInt(DxfCode.Operator), StringTable.GetString117()),
                                              New TypedValue(CInt(DxfCode.Start), "TEXT"),
                                              New TypedValue(CInt(DxfCode.Start), "MTEXT"),
                                              New TypedValue(CInt(DxfCode.Start), "INSERT"),
                                              New TypedValue(CInt(DxfCode.Operator), StringTable.GetString120())})

                pso.MessageForAdding = vbLf & "Pick objects to Update ..."
                ' GetSelection applies the filter while the user picks, so other entity types
                ' never reach the loop.
                psr = oEd.GetSelection(pso, sf)

                errorCount = 0
                sucessCount = 0

                If psr.Status = PromptStatus.OK Then
                    objSet = psr.Value

                    Dim tr As Transaction = acDoc.Database.TransactionManager.StartTransaction()
                    Using tr
                        ' Set before any CreateAndEdit call, because the typed overloads open
                        ' fields through mTran. The ObjectId overload also sets mTran to the
                        ' transaction it is given.
                        mTran = tr
                        'Set File Path for Reading or Updating from Excel
                        mDrawingFolder = System.IO.Path.GetDirectoryName(ThisFileName(acDoc.Database))

                        DataStore = New WorkbookCache
                        DataStore.DefaultDirectory = System.IO.Path.GetDirectoryName(acDoc.Name)

                        Using DataStore
                            Dim ssIds As ObjectId() = objSet.GetObjectIds()

                            For Each objId In ssIds
                                ' The return value is ignored; changes are counted through the
                                ' shared counters instead.
                                CreateAndEdit(objId, tr)
                            Next

                        End Using

                        DataStore = Nothing

                        ' Commits after the cache has been disposed. By then every cell value is
                        ' already baked into the field codes.
                        tr.Commit()

                        ' Clears the shared reference so no later code reaches a finished
                        ' transaction through mTran.
                        mTran = Nothing 'removes the transaction from global variable

                    End Using
                End If

                oEd.Regen()
                errorCount = 0
                sucessCount = 0
            End If
        End Sub

        ''' <summary>
        ''' Orders longer strings first. For equal lengths it orders by the negated String.Compare
        ''' result. Example: "ABC" against "AB" gives -1, so "ABC" sorts first; "B" against "A"
        ''' gives -1, so "B" comes before "A".
        ''' </summary>
        Private Shared Function CompareStringLengths(ByVal a As String, ByVal b As String) As Integer
            If a.Length > b.Length Then
                Return -1
            ElseIf a.Length < b.Length Then
                Return 1
            End If

            Return -String.Compare(a, b)
        End Function

        ''' <summary>
        ''' The transaction that CreateAndEdit, UpdateFieldCode's callers and ExcelCode_GetObjectId
        ''' open objects with. Commands and RunDatabase set it. CreateAndEdit(ObjectId) overwrites
        ''' it on each call.
        ''' </summary>
        Public Shared Property mTran As Transaction
            Get
                Return _Tran
            End Get
            Set(value As Transaction)
                _Tran = value
            End Set
        End Property

        'RETURN ALL TEXT OBJECTS CONTAINING EXCEL FIELDS IN ONE DRAWING
        Friend Shared Function CollectFieldCodes(oDrawing As AcadDrawing) As List(Of KeyValuePair(Of ObjectId, LinkRecord))
            ' Walks every block table record of one drawing with the drawing's own transaction and
            ' returns an (entity id, link) pair for each entity whose field code carries a
            ' spreadsheet call. Nothing is changed here; ApplyFieldUpdates uses the pairs later.
            Dim oDB As Database = oDrawing.Database
            Dim oTr As Transaction = oDrawing.Transaction
            Dim oListText As New List(Of KeyValuePair(Of ObjectId, LinkRecord))

            ' ExcelCode_Class resolves file names against mDrawingFolder while AddExcelField
            ' parses. It therefore has to point at this drawing before the walk starts.
            mDrawingFolder = System.IO.Path.GetDirectoryName(ThisFileName(oDB))

            Dim btTable As BlockTable = CType(oTr.GetObject(oDB.BlockTableId, OpenMode.ForRead), BlockTable)

            'Get all the Block Table Records
            For Each btrId As ObjectId In btTable
                Dim btr = CType(oTr.GetObject(btrId, OpenMode.ForRead), BlockTableRecord)
                Dim Editable As Boolean = True

                ' Anonymous records whose names start with "*D", and records that come from an
                ' xref, are skipped. Xref contents are handled by opening the xref file itself.
                If btr.IsAnonymous Then
                    If btr.Name.StartsWith("*D") Then
                        Editable = False
                    End If
                ElseIf btr.IsFromExternalReference Then
                    Editable = False
                End If

                If Editable Then
                    ' Layout records, including model space, are named after their layout.
                    ' sheetname only labels error reports.
                    If btr.IsLayout Then
                        Dim lay = CType(oTr.GetObject(btr.LayoutId, OpenMode.ForRead), Layout)

                        sheetname = "PS/" & lay.LayoutName
                    ElseIf btr.IsAnonymous Then
                        Dim oBlockBase As New AcadBlock(btr, oDrawing)
                        'ANONYMOUS BLOCKS AREN'T EXACTLY BOTTOM BLOCKS IN THE PYRAMID... BUT THE STANDARD METHOD COVERS THEM 
                        'AND WOMON BLOCKS ARE UNIQUE TO POINT OF USE AND ARE BOTTOM BLOCKS IN A SENSE
                        sheetname = btr.Name & " - " & oBlockBase.EffectiveName()
                    Else
                        sheetname = btr.Name
                    End If

                    ' Every entity in the record is offered to AddExcelField. Entities without a
                    ' spreadsheet call add nothing.
                    For Each entId As ObjectId In btr
                        AddExcelField(entId, oTr, oListText)
                    Next

                End If
            Next

            Return oListText
        End Function

        ''' <summary>
        ''' Merges links that share the same uppercased key of getString, " - " and CellRef into one
        ''' entry, where a later duplicate replaces an earlier one. The merged entries are shown in
        ''' PageOrderDialog. After OK, every entity whose original key matches an entry takes that
        ''' entry's TableName and CellRef and is rewritten. Example: two attributes keyed "X - B3"
        ''' appear once; change the cell to B4 and both are rewritten to B4.
        ''' </summary>
        Friend Shared Function ApplyFieldUpdates(ByVal myListTextField As List(Of KeyValuePair(Of ObjectId, LinkRecord))) As Boolean
            '################################### CONTINUE ON TO UPDATE PHASE ######################################
            If (myListTextField.Count > 0) Then
                Dim Dic_TextFields As New Dictionary(Of String, LinkRecord)

                For Each kvpoid In myListTextField
                    Dim oTextField As LinkRecord = kvpoid.Value
                    ' Uppercasing makes keys that differ only in letter case merge into one entry.
                    Dim keyString As String = (oTextField.getString() & " - " & oTextField.CellRef).ToUpper
                    Dic_TextFields(keyString) = oTextField
                Next
                'Open a drill down form... and reform it here
                'then Update accordingly
                Dim frm As New PageOrderDialog

                ' A cancelled dialog returns False with nothing written, and the caller then
                ' releases the xrefs unchanged.
                If frm.ShowPageList(Dic_TextFields) <> DialogResult.OK Then

                    Return False
                Else

                    'START TEXT FIELD UPDATE PROCESS>>
                    For Each keyString In Dic_TextFields.Keys
                        Dim tField As LinkRecord = Dic_TextFields(keyString)

                        For Each kvpoid In myListTextField
                            Dim oTextField As LinkRecord = kvpoid.Value

                            ' The stored records are never modified, because oTextField is a copy
                            ' of a structure. Each entity is therefore matched by the key it was
                            ' collected under, even after the dialog has edited the shared entry.
                            If (oTextField.getString() & " - " & oTextField.CellRef).ToUpper = keyString Then

                                ' Only the table name and cell reference are taken from the edited
                                ' entry. The rest of the record stays as collected for this
                                ' entity.
                                oTextField.TableName = tField.TableName
                                oTextField.CellRef = tField.CellRef

                                Dim oEntRef As ObjectId = kvpoid.Key
                                ' TopTransaction of the entity's own database is the main
                                ' transaction for host entities and the xref's own transaction for
                                ' xref entities. Each edit therefore lands in the transaction that
                                ' will be committed for its file.
                                Dim myTran As Transaction = oEntRef.Database.TransactionManager.TopTransaction

                                'Update Text with ObjectID and NEW LinkRecord (it could have been repathed/resheeted, etc)
                                CreateAndEdit(kvpoid.Key, myTran, oTextField)
                            End If

                        Next
                    Next

                    Return True

                End If

            Else

                ' Reached when no collected entity carried a spreadsheet call. The caller treats
                ' the False result like a cancelled dialog.
                ThisEditor.WriteMessage(vbLf & "No Excel Field Reference Entities Found ")

                Return False
            End If
        End Function

        ''' <summary>
        ''' Reads the raw field code of a text, an MText or a block's attributes and records a pair
        ''' when it holds a spreadsheet call. For a block, each attribute with fields overwrites
        ''' fieldcode, so the last such attribute supplies the code and the pair is stored under the
        ''' block reference's id.
        ''' </summary>
        Private Shared Sub AddExcelField(ByVal oEntId As ObjectId, ByVal myTran As Transaction, ByVal oListText As List(Of KeyValuePair(Of ObjectId, LinkRecord)))
            Dim mType As String = oEntId.ObjectClass.DxfName
            Dim fieldcode As String = ""
            Try

                Select Case mType
                    Case "TEXT"

                        Dim dbText = CType(myTran.GetObject(oEntId, OpenMode.ForRead), DBText)

                        If dbText.HasFields = True Then
                            fieldcode = dbText.getTextWithFieldCodes
                        End If

                    Case "MTEXT"
                        Dim mtext = CType(myTran.GetObject(oEntId, OpenMode.ForRead), MText)

                        If mtext.HasFields = True Then
                            fieldcode = mtext.getMTextWithFieldCodes
                        End If

                    Case "INSERT"
                        Dim oBR = CType(myTran.GetObject(oEntId, OpenMode.ForRead), BlockReference)

                        Try
                            ' Cycle the attributes
                            For Each objID As ObjectId In oBR.AttributeCollection

                                Dim oAR = CType(myTran.GetObject(objID, OpenMode.ForRead), AttributeReference)

                                ' Errors while reading a block's attributes are swallowed by the
                                ' inner catch and are not counted.
                                If oAR.HasFields = True Then
                                    fieldcode = oAR.getTextWithFieldCodes
                                End If
                            Next
                        Catch ex As System.Exception
                        End Try

                End Select

                ' Empty means no entity type matched or nothing had fields, so no parse is
                ' attempted.
                If fieldcode <> "" Then
                    Dim tf_list As List(Of String) = Nothing
                    Dim chflag As String = Nothing
                    Dim mTextField As LinkRecord = Nothing

                    ExcelField(fieldcode, tf_list, chflag, mTextField)

                    ' The link is kept only when its getString is non-empty, which filters out
                    ' codes whose call could not be resolved into a table.
                    If mTextField.getString() <> "" Then
                        oListText.Add(New KeyValuePair(Of ObjectId, LinkRecord)(oEntId, mTextField))
                    End If

                End If

            Catch ex As System.Exception
                ' A failure to open or parse one entity is counted and skipped, so the walk
                ' continues with the next entity.
                errorCount += 1
            End Try

        End Sub

        ''' <summary>
        ''' Updates the Excel Text Fields of one drawing From Spreadsheet
        ''' </summary>
        ''' Return value is True if any change was made
        Public Shared Function RunDatabase(data As Database, Optional ModelSpaceOnly As Boolean = False) As Boolean
            ' Refreshes existing fields in one database in a transaction of its own, committed
            ' even when nothing changed. The result is True when at least one CreateAndEdit call
            ' rewrote a field. mDrawingFolder is reset first so references resolve relative to
            ' this database's file.
            mDrawingFolder = System.IO.Path.GetDirectoryName(ThisFileName(data))

            ' The transaction is published through mTran before any edit, because the typed
            ' overloads open fields through it.
            Dim oTrans As Transaction = data.TransactionManager.StartTransaction
            Dim oCommon As New AcadDrawing(data, oTrans)
            Dim oModelSpace As BlockTableRecord = oCommon.ModelSpace(OpenMode.ForRead)
            Dim bolValue As Boolean = False
            Using oTrans
                mTran = oTrans
                ' ModelSpaceOnly limits the walk to model space. Otherwise every editable block
                ' table record is visited, with the same skipping rules as CollectFieldCodes.
                If ModelSpaceOnly Then
                    For Each oEntId As ObjectId In oModelSpace

                        If CreateAndEdit(oEntId, oTrans) Then
                            bolValue = True
                        End If

                    Next

                Else
                    Dim btTable As BlockTable = CType(oTrans.GetObject(data.BlockTableId, OpenMode.ForRead), BlockTable)
                    For Each btrId As ObjectId In btTable
                        Dim btr = CType(oTrans.GetObject(btrId, OpenMode.ForRead), BlockTableRecord)
                        Dim Editable As Boolean = True

                        If btr.IsAnonymous Then
                            If btr.Name.StartsWith("*D") Then
                                Editable = False
                            End If
                        ElseIf btr.IsFromExternalReference Then
                            Editable = False
                        End If

                        If Editable Then
                            If btr.IsLayout Then
                                Dim lay = CType(oTrans.GetObject(btr.LayoutId, OpenMode.ForRead), Layout)

                                sheetname = "PS/" & lay.LayoutName
                            ElseIf btr.IsAnonymous Then
                                Dim oBlockBase As New AcadBlock(btr, oCommon)
                                'ANONYMOUS BLOCKS AREN'T EXACTLY BOTTOM BLOCKS IN THE PYRAMID... BUT THE STANDARD METHOD COVERS THEM 'AND WOMON BLOCKS ARE UNIQUE TO POINT OF USE AND ARE BOTTOM BLOCKS IN A SENSE
                                sheetname = btr.Name & " - " & oBlockBase.EffectiveName()
                            Else
                                sheetname = btr.Name
                            End If

                            For Each oEntId As ObjectId In btr
                                ' No known link is passed, so only entities that already have
                                ' fields are refreshed and no dialog is shown.
                                If CreateAndEdit(oEntId, oTrans) Then
                                    bolValue = True

                                End If
                            Next
                        End If
                    Next
                End If

                ' Commits even when bolValue is False. Nothing was written in that case.
                oTrans.Commit()

            End Using

            Return bolValue

        End Function

        'MAIN TEXT FIELD UPDATE
        Private Shared Function CreateAndEdit(ByVal oEntId As ObjectId, ByVal oTran As Transaction, Optional KnownLink As LinkRecord? = Nothing) As Boolean
            ' Opens one entity by DXF name with the given transaction and hands it to the typed
            ' overload. bolVerify is True only when a known link is passed, so without one only
            ' existing fields are refreshed. Other entity types give False. For blocks, True means
            ' at least one attribute changed.
            Dim oEd As Editor = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor

            Dim mType As String = oEntId.ObjectClass.DxfName
            Dim text As String = ""

            Dim fieldcode As String = ""
            Dim oEnt As Entity = Nothing
            Dim UseKnownLink As Boolean = KnownLink.HasValue
            Try
                ' Points the shared transaction at oTran, because the typed overloads open and
                ' register fields through mTran.
                mTran = oTran
                Select Case mType
                    Case "TEXT"

                        Dim dbText = CType(oTran.GetObject(oEntId, OpenMode.ForRead), DBText)

                        oEnt = dbText

                        text = dbText.TextString
                        fieldcode = dbText.getTextWithFieldCodes

                        ' text and fieldcode are captured beforehand so the catch block can print
                        ' them if the typed overload throws.
                        If CreateAndEdit(dbText, UseKnownLink, KnownLink) Then
                            Return True
                        End If

                    Case "MTEXT"
                        Dim mtext = CType(oTran.GetObject(oEntId, OpenMode.ForRead), MText)
                        oEnt = mtext
                        text = mtext.Text
                        fieldcode = mtext.getMTextWithFieldCodes
                        If CreateAndEdit(mtext, UseKnownLink, KnownLink) Then
                            Return True
                        End If

                    Case "INSERT"
                        Dim oBR = CType(oTran.GetObject(oEntId, OpenMode.ForRead), BlockReference)
                        oEnt = oBR

                        ' Cycle the attributes
                        Dim oHaveSuccess As Boolean = False
                        ' An exception here skips only this attribute and is counted.
                        For Each objID As ObjectId In oBR.AttributeCollection
                            ' The per-attribute catch means one bad attribute does not stop the
                            ' others. Each failure adds one to errorCount.
                            Try

                                Dim oAR = CType(oTran.GetObject(objID, OpenMode.ForRead), AttributeReference)

                                text = oAR.TextString  'the text with no evluated field codes
                                fieldcode = oAR.getTextWithFieldCodes

                                If CreateAndEdit(oAR, UseKnownLink, KnownLink) Then
                                    oHaveSuccess = True

                                End If
                            Catch ex As System.Exception
                                errorCount += 1
                            End Try
                        Next

                        If oHaveSuccess Then
                            Return True
                        End If

                End Select

            Catch ex As System.Exception
                ' Prints the DXF name, display text, raw field code, visibility, handle and the
                ' sheetname of the record being walked, then counts the failure. The method then
                ' returns False.
                oEd.WriteMessage(vbLf & "Could Not Read Entity - " & ex.Message & StringTable.GetString127())
                oEd.WriteMessage(mType & " with Text " & text & " and fieldcode " & fieldcode & StringTable.GetString127())
                oEd.WriteMessage(vbLf & "Visible = " & oEnt.Visible.ToString & StringTable.GetString127())
                oEd.WriteMessage(vbLf & "Handle = " & oEnt.Handle.ToString & StringTable.GetString127())
                oEd.WriteMessage(vbLf & "Sheet = " & sheetname & StringTable.GetString127())
                errorCount += 1
            End Try

            Return False
        End Function

        ''' <summary>
        ''' Applies a rewritten code to a field and evaluates it. With EvalAlready False the code is
        ''' first rewritten here by PrepareFieldCodeAndGetChanged, and an unchanged code returns
        ''' Nothing with the field untouched. With EvalAlready True the caller has already rewritten
        ''' it. A successful evaluation counts one success and returns the field.
        ''' </summary>
        Public Shared Function UpdateFieldCode(ByRef fieldcode As String, ByRef field As Field, Optional EvalAlready As Boolean = False) As Field
            If EvalAlready = True OrElse PrepareFieldCodeAndGetChanged(fieldcode, Nothing) = True Then
                ' When the text has no field yet, a new Field is built from the code. The caller
                ' then attaches it and registers it with the transaction.
                If field Is Nothing Then
                    field = New Field(fieldcode)
                Else
                    field.SetFieldCode(fieldcode)
                End If
                field.Evaluate()
                If field.EvaluationStatus.Status = FieldEvaluationStatus.Success Then
                    sucessCount += 1
                    Return field
                Else
                    ' An evaluation failure becomes an exception, so the caller's catch reports it
                    ' and counts an error instead of keeping a broken field.
                    Throw New System.Exception("Original Failed to evaluate.")
                End If
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Rebuilds fieldcode with each spreadsheet call's body replaced by a freshly built
        ''' expression. Returns True when at least one replacement was made. Example: pieces "A",
        ''' prefix, tag+body, end marker, "B" give "A" + prefix, then the prefix is stripped and
        ''' prefix + new expression added, then end marker + "B".
        ''' </summary>
        Private Shared Function PrepareFieldCodeAndGetChanged(ByRef fieldcode As String, Optional NewValue As String = Nothing) As Boolean
            Dim eval As Boolean
            Dim tf_list As List(Of String)
            Dim chflag As String = ""

            ' chflag receives the prefix the splitter used. Nothing back means the code holds no
            ' spreadsheet call, and fieldcode is then left exactly as given.
            tf_list = ExcelField(chflag, fieldcode)

            If tf_list Is Nothing Then
                Return False
            End If

            'Loop Through all the text fields - REPLACE THE ONES THAT START THE WAY THEY ARE SUPPOSED TO
            fieldcode = ""
            For Each tf_new In tf_list
                ' Body pieces are the ones tagged with GetString134. Substring(3) strips that
                ' three-character tag, leaving the call's body.
                If tf_new.StartsWith(StringTable.GetString134()) = True Then
                    'Get Cell Address 
                    Dim remainder As String = tf_new.Substring(3)

                    Dim newtext As String = Nothing

                    ' In Visual Basic a Nothing string compares equal to "". So an omitted
                    ' NewValue and an empty one both fall through to the spreadsheet lookup.
                    ' NewValue belongs to the first call only; later calls read their own cell.
                    If NewValue <> "" Then
                        newtext = NewValue
                        NewValue = Nothing
                    Else
                        ' The expression builder is chosen by the prefix returned in chflag.
                        Select Case chflag
                            Case StringTable.GetString135()
                                'Get Excel Reference For Radial
                                newtext = ExcelCode_Run(remainder, Nothing)
                            Case "@"
                                'Get Excel Reference For Linear
                                newtext = ExcelCode_Calc(remainder)
                            Case "$"
                                'GET HARDCODE REFERENCE TOO... need to build these in the touch screen tool
                                newtext = ExcelCode_HardCode(remainder)
                        End Select
                    End If

                    If newtext IsNot Nothing Then
                        eval = True
                        ' Removes the prefix that was appended as the previous piece, so the
                        ' prefix and the new expression are not doubled.
                        fieldcode = fieldcode.Substring(0, fieldcode.Length - chflag.Length)

                        fieldcode = fieldcode & StringTable.GetString135() & newtext
                    Else
                        ' When no replacement could be built, the body is written back untagged,
                        ' so that part of the code keeps its old content.
                        fieldcode = fieldcode & remainder
                    End If
                Else
                    fieldcode = fieldcode & tf_new
                    'Let's Let Db Values Pass Through
                End If

            Next

            ' eval stays False when no body was replaced. Callers then leave the text untouched.
            Return eval
        End Function

        ''' <summary>
        ''' Splits listitem around each embedded spreadsheet call. The result repeats a pattern: the
        ''' literal text before the call, the prefix (also handed back through the ByRef argument),
        ''' the call body tagged with GetString134, then the end marker. The last item is whatever
        ''' follows the final call. Returns Nothing when neither form of the call marker occurs, which
        ''' callers read as no spreadsheet field.
        ''' </summary>
        Private Shared Function ExcelField(ByRef prefix As String, ByVal listitem As String) As List(Of String)
            ' Tries the prefix followed by GetString138 first, then the form with GetString139
            ' inserted in between. Whichever form is found is then used to split the rest of the
            ' string.
            prefix = StringTable.GetString135()
            Dim excelfieldcode As String = StringTable.GetString138()
            Dim index As Integer = listitem.IndexOf(prefix & excelfieldcode)

            If index < 0 Then
                excelfieldcode = StringTable.GetString139() & excelfieldcode
                index = listitem.IndexOf(prefix & excelfieldcode)
                If index < 0 Then
                    Return Nothing
                End If
            End If

            Dim apostropheFunctionEnd As String = StringTable.GetString140()
            Dim parenthFunctionEnd As String = StringTable.GetString141()
            Dim ret As New List(Of String)
            Do
                index = listitem.IndexOf(prefix & excelfieldcode)
                If index < 0 Then
                    ret.Add(listitem)
                    Exit Do
                End If

                ret.Add(listitem.Substring(0, index))
                ret.Add(prefix)
                ' Only the prefix is cut off, so the body that follows still starts with the
                ' marker text that ExcelCode_Class checks for.
                listitem = listitem.Substring(index + prefix.Length)

                ' The body ends at the first closing marker that is not balanced by an opening
                ' marker after the current position.
                index = ParenthesisIndex(listitem, parenthFunctionEnd, apostropheFunctionEnd)
                If index = -1 Then
                    ' With no unbalanced closing marker, the rest is added untagged and splitting
                    ' stops. A later rebuild then writes that part back unchanged.
                    ret.Add(listitem)
                    Exit Do
                End If
                Dim excelbits As String = listitem.Substring(0, index)
                ' Skips the end marker by its own length. The marker is then re-added as a
                ' separate piece, so rebuilding by plain concatenation restores it.
                listitem = listitem.Substring(index + apostropheFunctionEnd.Length)
                ret.Add(StringTable.GetString134() & excelbits)
                ret.Add(apostropheFunctionEnd)
            Loop

            Return ret

        End Function

        ''' <summary>
        ''' Parses a field code into its pieces and reads the first tagged body. chflag gets that
        ''' body without its tag, and oTextField gets the link that ExcelCode_Class or
        ''' ExcelCode_GetObjectId builds from it. Every path returns False, so callers use only the
        ''' ByRef outputs.
        ''' </summary>
        Private Shared Function ExcelField(ByVal fieldcode As String, ByRef list As List(Of String), ByRef chflag As String, ByRef oTextField As LinkRecord) As Boolean
            list = New List(Of String)
            Dim prefix As String = ""
            chflag = Nothing

            list = ExcelField(prefix, fieldcode)

            If list Is Nothing Then
                Return False
            End If

            For Each listItem In list
                If listItem.StartsWith(StringTable.GetString134()) Then
                    ' Only the first call in the code decides the link. Any later calls are still
                    ' replaced by PrepareFieldCodeAndGetChanged but do not appear in the link.
                    chflag = listItem.Substring(3)
                    Select Case prefix
                        Case StringTable.GetString135()
                            oTextField = ExcelCode_Class(chflag)
                        Case "@"
                            Dim remainder As String = ""
                            oTextField = ExcelCode_GetObjectId(chflag, remainder)
                        Case "$"
                            Exit For
                    End Select
                    Exit For
                End If
            Next

            Return False
        End Function

        'RETURNS THE FIRST PARENTHESISINDEX
        Private Shared Function ParenthesisIndex(ByVal thestring As String, ByVal opening As String, ByVal closing As String) As Integer

            ' Scans from index zero. An opening marker raises the depth and a closing marker
            ' lowers it. Example: opening at 2, closing at 5 and another closing at 8 take the
            ' depth 1, 0, -1, so 8 is returned.
            Dim i As Integer
            Dim depth As Integer = 0
            Do
                Try
                    ' Near the end of the string Substring throws because the length runs past the
                    ' end. The catch turns that into the end of the scan and a result of -1.
                    If thestring.Substring(i, opening.Length) = opening Then
                        depth += 1
                    End If
                    If thestring.Substring(i, closing.Length) = closing Then
                        depth -= 1
                    End If

                    If depth = -1 Then
                        Return i
                    End If

                    i += 1
                Catch
                    Exit Do
                End Try
            Loop
            Return -1

        End Function

        ''' <summary>
        ''' A plain comma split with no regard to quotes. A workbook name containing commas
        ''' therefore arrives in several pieces, which ExcelCode_Class joins back together.
        ''' </summary>
        Private Shared Function SplitAnExcelField(ByVal stg As String) As String()
            Return stg.Split(","c)
        End Function

        ''' <summary>
        ''' Builds a link from a body of the form excel, Sheet, name pieces, cell. It needs at least
        ''' four comma pieces, the first starting with EXCEL (trimmed, any case) and the second
        ''' trimmed to exactly "Sheet". Any other form gives Nothing.
        ''' </summary>
        Private Shared Function ExcelCode_Class(ByVal FieldCode As String) As LinkRecord
            'excel('Key Map','Key Map - Master Floor Computer','Revit Room Code!B3'),",

            If FieldCode = "" Then
                Return Nothing
            End If

            Dim tableName As String = Nothing

            Dim list As String() = SplitAnExcelField(FieldCode)

            'Use first 4 anyway if the first one is excel
            If (list.Length >= 4 AndAlso list(0).ToUpper.Trim.StartsWith("EXCEL")) Then

                ' The comparison is exact, so "sheet" or "SHEET" in the second position does not
                ' match and the body yields Nothing.
                If list(1).Trim = "Sheet" Then
                    'Old format with sheet, excel name and cell
                    tableName = ""
                    ' Joins pieces from index 2 up to the one before last with GetString2 until
                    ' the quote-trimmed result ends in ".xlsm". Example: excel, Sheet, A, B.xlsm,
                    ' C gives A joined to B.xlsm, and joining stops there.
                    For cntr As Integer = 2 To list.Length - 2
                        If tableName = "" Then
                            tableName = list(cntr)
                        Else
                            tableName = tableName & StringTable.GetString2() & list(cntr)
                        End If
                        'GET ALL UP TO LAST POINT IF necessary for commas in the name!!!!

                        If tableName.Trim.Trim({""""c}) Like "*.xlsm" Then

                            Exit For
                        End If

                    Next

                    tableName = tableName.Trim.Trim({""""c}) 'In case there are extra " 
                    ' A joined name that never ends in ".xlsm" is rejected with a message on the
                    ' command line.
                    If (Not tableName Like "*.xlsm") Then
                        tableName = Nothing
                        ThisEditor.WriteMessage("Fieldcode Eror table or is not a correct excel file name: " & FieldCode)
                        ThisEditor.WriteMessage("Have proper format in form as in : excel('Order','VALVES','B3')")

                    End If
                End If

            End If
            ' Nothing and an empty name both compare equal to "" in Visual Basic, so every
            ' rejected form returns here.
            If tableName = "" Then
                Return Nothing

            End If

            Try
                ' mDrawingFolder goes in alongside the name; callers set it to the drawing's
                ' folder before parsing starts. A failure inside ParseReference gives Nothing
                ' rather than an exception.
                Return DataStore.ParseReference(tableName, mDrawingFolder)
            Catch
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Returns a DIESEL expression carrying the cell's reference and current text. Any link
        ''' passed in is used as given; when it has no table name, one is parsed from the body.
        ''' Nothing comes back when neither yields a table, and callers then keep the old body.
        ''' </summary>
        Private Shared Function ExcelCode_Run(ByVal startstring As String, Optional ByVal oField As LinkRecord = Nothing) As String

            If oField.TableName = "" Then
                oField = ExcelCode_Class(startstring)
            End If
            If oField.TableName = "" Then
                Return Nothing
            End If
            Dim cellText As String
            Try
                ' A read failure does not throw. The exception message becomes the cell text, so
                ' the failure is visible in the drawing.
                cellText = DataStore.GetCellValue(oField, True).ToString
            Catch ex As System.Exception
                cellText = ex.Message
            End Try
            If cellText = "" Then
                ' An empty cell is written as one non-breaking space so the field still shows and
                ' keeps its place. The "¡" character is swapped for the GetString147 entry.
                cellText = Chr(160) 'non-breaking space to maintain formatting for blank cells
            ElseIf cellText.Contains("¡") Then
                cellText = cellText.Replace("¡", StringTable.GetString147())
            End If
            Return String.Format("%<\AcDiesel (xlTextRunSHEET('{0}','{1}'))%>", oField.GetReference(), cellText)

        End Function

        ''' <summary>
        ''' Resolves a call that points at a drawing table cell. The object id number after the
        ''' GetString149 tag opens the table through mTran, the cell address follows the first ".",
        ''' and an Excel data link on that cell supplies the workbook path and sheet. The result is
        ''' a link built from a connection string, or Nothing when the cell has no such link.
        ''' </summary>
        Private Shared Function ExcelCode_GetObjectId(ByVal startstring As String, ByRef remainder As String) As LinkRecord

            Dim startTag As String = StringTable.GetString149()
            ' The tag is searched in an uppercased copy, so the tag entry is matched regardless of
            ' the body's letter case.
            Dim index As Integer = startstring.ToUpper.IndexOf(startTag)

            If index >= 0 Then

                'Trim startstring to begin after the tag found above
                startstring = startstring.Substring(index + startTag.Length)

                ' Val reads the leading digits and stops at the first non-numeric character, which
                ' gives the id number on its own.
                Dim ONum As Long = Val(startstring) 'returns just the number
                'Get Cell Reference => Open Table
                Dim id As New ObjectId(New IntPtr(ONum))
                If id = ObjectId.Null Then
                    Throw New System.Exception("Object Id for field code " & ONum.ToString & StringTable.GetString140())
                End If

                ' The address runs from after the first "." up to GetString151. remainder keeps
                ' what follows the address plus one character and is appended back by
                ' ExcelCode_Calc. A body with no "." throws here.
                Dim cellAddress As String = startstring.Split("."c)(1)
                cellAddress = cellAddress.Substring(0, cellAddress.IndexOf(StringTable.GetString151()))
                remainder = startstring.Substring(startstring.IndexOf(cellAddress) + cellAddress.Length + 1)

                Dim tableCol As Integer
                Dim tableRow As Integer
                Dim columnLetters As String = ""
                ' SplitCellAddress gives a one-based column and row. Table cells are zero-based,
                ' so B3 gives column 2 and row 3 and reads Cells(2, 1).
                WorkbookCache.SplitCellAddress(cellAddress, tableCol, tableRow, columnLetters)

                Dim tbl As Table = CType(mTran.GetObject(id, OpenMode.ForRead), Table)
                Dim cell As Cell = tbl.Cells(tableRow - 1, tableCol - 1) 'has zero row but we will edit from 1
                Dim oldValueLinkId = cell.DataLink

                If oldValueLinkId = ObjectId.Null Then

                    Return Nothing

                End If

                Dim oldLink As DataLink = TryCast(mTran.GetObject(oldValueLinkId, OpenMode.ForRead), DataLink)
                If oldLink Is Nothing Then

                    Return Nothing
                End If

                ' Only links made by AutoCAD's Excel data adapter are used. Any other adapter
                ' falls through to Nothing.
                If oldLink.DataAdapterId = "AcExcel.DataAdapter" Then
                    ' The connection string must contain "!". The part before it is the path and
                    ' the part after is the sheet, and without it the index access throws.
                    Dim ValueList As String() = oldLink.ConnectionString.Split("!"c)

                    Dim oPath As String = ValueList(0)
                    Dim oSheet As String = ValueList(1)

                    ' A quoted path loses its first two characters before it is used as the data
                    ' source.
                    If oPath.StartsWith("'") Then oPath = oPath.Substring(2)

                    Dim newConnectionString As String = "Provider=Excel;Data Source=" & oPath & ";Sheet=" & oSheet & "!" & cellAddress

                    Return DataStore.ParseReference(newConnectionString, Nothing)

                End If

            End If

            Return Nothing

        End Function

        'OPENS TABLE FROM FIELDCODECELL
        Private Shared Function ExcelCode_Calc(ByVal startstring As String) As String
            ' Builds the replacement for a table-cell call. The link from ExcelCode_GetObjectId is
            ' read through its reference, wrapped with the GetString153 to GetString155 entries,
            ' and followed by the text that trailed the cell address.
            Dim remainder As String = ""
            Dim textfield As LinkRecord = ExcelCode_GetObjectId(startstring, remainder)
            'USE DATA LINK

            If textfield.TableName = "" Then
                Return Nothing
            End If

            Dim cellText As String
            Try
                ' As in ExcelCode_Run, a read failure puts the exception message into the field
                ' instead of aborting.
                cellText = DataStore.GetValue(textfield.GetReference(), Nothing, True).ToString
            Catch ex As System.Exception
                cellText = ex.Message
            End Try

            If cellText = "" Then
                cellText = Chr(160) 'non-breaking space for blank cells
            End If

            Return StringTable.GetString153() & textfield.GetReference() & StringTable.GetString154() & cellText & StringTable.GetString155() & remainder

        End Function

        Private Shared Function ExcelCode_HardCode(ByVal startstring As String) As String
            Return Nothing
        End Function

        '###############################################################################################
        'REFER TO ADDED TRANSACTION ON FIELDS FOR DELETING....https://through-the-interface.typepad.com/through_the_interface/2009/08/avoiding-one-popular-way-to-crash-acad-in-net.html
        'Ok, Now Test The Change With The Necessary Field Components And Update The Text  (EXCEL ONLY...)
        Private Shared Function CreateAndEdit(ByVal oDbt As DBText, Optional bolVerify As Boolean = False, Optional KnownLink As LinkRecord? = Nothing) As Boolean
            ' Without bolVerify, text with no field is skipped. With bolVerify,
            ' PrepareFieldCodeWithLink builds or rewrites the code, through the dialog unless a
            ' link is known, and a False from it leaves the text alone.
            If bolVerify = False AndAlso oDbt.HasFields = False Then
                Return False
            End If
            Dim fieldcode As String = oDbt.getTextWithFieldCodes
            'REFER TO FIELD - HAND PICKED, PATH-BASED, OR REGULAR...
            If bolVerify = True AndAlso PrepareFieldCodeWithLink(fieldcode, KnownLink) = False Then
                ' Reached when the dialog was cancelled or the code could not be rewritten.
                Return False
            Else

                Dim field As Field
                If oDbt.HasFields = True Then
                    ' An existing field is opened for write through mTran, which must be the
                    ' transaction that opened the text.
                    field = mTran.GetObject(oDbt.GetField(), OpenMode.ForWrite)
                Else
                    field = Nothing
                End If

                ' Passing bolVerify as EvalAlready stops UpdateFieldCode from rewriting a code
                ' that PrepareFieldCodeWithLink has already rewritten. In refresh mode the rewrite
                ' happens inside UpdateFieldCode.
                field = UpdateFieldCode(fieldcode, field, bolVerify)

                If Not (field Is Nothing) Then

                    If oDbt.HasFields = False Then
                        'The field itself and the text field are updated fine!
                        oDbt.UpgradeOpen()
                        ' Only a newly created field needs attaching. An existing field was
                        ' updated in place through SetFieldCode.
                        oDbt.SetField(field)

                        'Add The New Field
                        If oDbt.ObjectId <> Nothing Then
                            'Only Add the field if the text is non-transient
                            Try
                                ' Registers the new field with the transaction after SetField, so
                                ' it is committed or rolled back with the text. An AutoCAD
                                ' exception here is ignored and the field stays attached.
                                mTran.AddNewlyCreatedDBObject(field, True)

                            Catch e As Autodesk.AutoCAD.Runtime.Exception
                            End Try
                        End If
                    End If

                Else
                    ' Reached when nothing was evaluated: as in the MText and attribute overloads,
                    ' the text is left as it is and does not count as changed.
                    Return False
                End If

                Return True
            End If
        End Function

        ''' <summary>
        ''' Same steps as the DBText overload, with the MText's contents used as the starting code
        ''' when it has no field yet.
        ''' </summary>
        Private Shared Function CreateAndEdit(ByVal oMtext As MText, Optional bolVerify As Boolean = False, Optional KnownLink As LinkRecord? = Nothing) As Boolean
            'REFER TO FIELD - HAND PICKED, PATH-BASED, OR REGULAR...
            If bolVerify = False AndAlso oMtext.HasFields = False Then
                Return False
            End If
            'MADE IT THIS WAY- EMPTY IF NO FIELD TO SEE WHAT ELSE IS IN HERE...
            Dim fieldcode As String
            ' Contents keeps the existing formatted text, so a newly created call is appended
            ' after it and does not replace it.
            If oMtext.HasFields = True Then
                fieldcode = oMtext.getMTextWithFieldCodes
            Else
                fieldcode = oMtext.Contents
            End If

            If bolVerify = True AndAlso PrepareFieldCodeWithLink(fieldcode, KnownLink) = False Then
                Return False
            Else
                Dim field As Field
                If oMtext.HasFields = True Then
                    ' As for DBText, the existing field is opened for write through mTran so
                    ' UpdateFieldCode can set its new code.
                    field = mTran.GetObject(oMtext.GetField(), OpenMode.ForWrite)
                Else
                    field = Nothing
                End If

                field = UpdateFieldCode(fieldcode, field, bolVerify)

                If Not (field Is Nothing) Then

                    If oMtext.HasFields = False Then

                        'The field itself and the field link are updated fine!
                        If Not oMtext.IsWriteEnabled Then oMtext.UpgradeOpen()
                        ' The write guard matters here because the LISP entry point passes an
                        ' MText that is already open for write.
                        oMtext.SetField(field)

                        'Add The New Field
                        If oMtext.ObjectId <> Nothing Then
                            'Only Add the field if the MText is non-transient
                            Try
                                mTran.AddNewlyCreatedDBObject(field, True)

                            Catch e As Autodesk.AutoCAD.Runtime.Exception

                            End Try
                        End If
                    End If

                    ' True only when a field was evaluated successfully. The callers use it to
                    ' decide whether to regenerate.
                    Return True

                End If

            End If

            Return False

        End Function

        'The solution code for xrefs and their own definition of attributes is differnt than that for the main drawing attrdefs and attrefs 
        Private Shared Function CreateAndEdit(ByVal oAtr As AttributeReference, Optional ByVal bolVerify As Boolean = False, Optional ByVal KnownLink As LinkRecord? = Nothing) As Boolean
            'REFER TO FIELD - HAND PICKED, PATH-BASED, OR REGULAR...
            If bolVerify = False AndAlso oAtr.HasFields = False Then
                Return False
            Else
                ' Same steps as the DBText overload. After a new field is attached, an MText
                ' attribute also gets a matching field in its MText copy.
                Dim fieldcode As String = oAtr.getTextWithFieldCodes

                If bolVerify = True AndAlso PrepareFieldCodeWithLink(fieldcode, KnownLink) = False Then
                    Return False

                Else
                    Dim field As Field
                    If oAtr.HasFields = True Then
                        field = mTran.GetObject(oAtr.GetField(), OpenMode.ForWrite)
                    Else
                        field = Nothing
                    End If

                    field = UpdateFieldCode(fieldcode, field, bolVerify)

                    If Not (field Is Nothing) Then

                        If oAtr.HasFields = False Then
                            'The field itself and the text field are updated fine!
                            oAtr.UpgradeOpen()
                            oAtr.SetField(field)

                            'Add The New Field
                            If oAtr.ObjectId <> Nothing Then
                                'Only Add the field if the attribute is non-transient

                                Try
                                    ' As in the other overloads, registration failures are ignored
                                    ' and the attached field is kept.
                                    mTran.AddNewlyCreatedDBObject(field, True)
                                Catch e As Autodesk.AutoCAD.Runtime.Exception
                                End Try

                                ' A multiline attribute also holds its text in an MText object,
                                ' a copy that receives its own field with the same code and is
                                ' written back.
                                If oAtr.IsMTextAttribute = True Then
                                    'Attribute which contains an MText
                                    Dim m As MText = oAtr.MTextAttribute
                                    m.SetField(New Field(fieldcode))
                                    oAtr.MTextAttribute = m

                                End If
                            End If
                        End If

                        Return True
                    Else

                        Return False
                    End If
                End If
            End If
        End Function

        ''' <summary>
        ''' Produces the rewritten code for the create/edit path. With no known link, the current
        ''' code is parsed and its link goes through the path dialog. With a known link the dialog
        ''' is skipped. The new expression then replaces the first call or, when the code had none,
        ''' is appended as a fresh call.
        ''' </summary>
        Private Shared Function PrepareFieldCodeWithLink(ByRef fieldcode As String, Optional ByVal KnownLink As LinkRecord? = Nothing) As Boolean
            Dim list As List(Of String) = Nothing
            Dim chflag As String = Nothing
            Dim oTextField As LinkRecord = Nothing

            If Not KnownLink.HasValue Then
                If fieldcode <> "" Then
                    ' chflag receives the first call's body, and oTextField the link parsed from
                    ' it. Both stay Nothing when the code has no spreadsheet call.
                    ExcelField(fieldcode, list, chflag, oTextField)
                Else
                    oTextField = Nothing
                End If
            Else
                oTextField = KnownLink.Value
            End If

            ' A cancelled dialog returns False and the caller leaves the entity unchanged.
            If KnownLink.HasValue OrElse ShowInnerForm(oTextField) Then
                ' The link now has a table name from the dialog or the known link, so
                ' ExcelCode_Run uses it directly. If the name is still empty it parses chflag, and
                ' otherwise returns Nothing.
                Dim newtext As String = ExcelCode_Run(chflag, oTextField)
                If KnownLink.HasValue Then
                    ' newtext replaces only the first call. A Nothing newtext falls through to a
                    ' spreadsheet lookup for each call.
                    Return PrepareFieldCodeAndGetChanged(fieldcode, newtext)
                ElseIf chflag = "" Then
                    ' A Nothing chflag compares equal to "", so this branch covers text with no
                    ' call. The new expression is wrapped between GetString156 and GetString140
                    ' and added after any existing text with GetString139 between.
                    newtext = StringTable.GetString156() & newtext & StringTable.GetString140()
                    If fieldcode = "" Then
                        fieldcode = newtext
                    Else
                        fieldcode = fieldcode & StringTable.GetString139() & newtext
                    End If
                    Return True
                Else
                    Return PrepareFieldCodeAndGetChanged(fieldcode, newtext)
                End If
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Shows the message with the assembly's product name as the caption.
        ''' </summary>
        Public Shared Sub MessageboxShow(ByVal msg As String)
            MessageBox.Show(msg, My.Application.Info.ProductName)
        End Sub

    End Class
End Namespace
