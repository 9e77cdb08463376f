' Replacement for the JTBW_AutoCAD shared library that the plug-in calls: helpers over the active
' document and a drawing's transaction, doing their work through the AutoCAD stand-in.
Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace JTBW_AutoCAD
    Public Class Commons1
        ''' <summary>Unlocks the library for the caller's key; the replacement has nothing to unlock.</summary>
        Public Shared Sub Activate(key As String)
        End Sub

        ''' <summary>The drawing's file; Nothing means the active document's database.</summary>
        Public Shared Function ThisFileName(db As Database) As String
            Return If(db, ThisDatabase()).Filename
        End Function
        Public Shared Function ThisDocument() As Document
            Return Core.Application.DocumentManager.MdiActiveDocument
        End Function
        Public Shared Function ThisEditor() As Editor
            Return ThisDocument().Editor
        End Function
        Public Shared Function ThisDatabase() As Database
            Return ThisDocument().Database
        End Function
        Public Shared Function NewTrans(db As Database) As Transaction
            Return If(db, ThisDatabase()).TransactionManager.StartTransaction
        End Function

        ''' <summary>The database of the document that has the file open in the editor, with doc set
        ''' to it; else the drawing read from the file, doc left Nothing.</summary>
        Public Shared Function OpenDwgAsHiddenDatabase(fileName As String, ByRef doc As Document) As Database
            For Each d As Document In Core.Application.DocumentManager
                If String.Equals(Path.GetFullPath(d.Name), Path.GetFullPath(fileName), StringComparison.OrdinalIgnoreCase) Then
                    doc = d
                    Return d.Database
                End If
            Next
            Dim db As New Database(False, True)
            db.ReadDwgFile(fileName, FileShare.ReadWrite, False, "")
            Return db
        End Function
    End Class

    Public Class Commons2
        Public Shared Sub Activate(key As String)
        End Sub
    End Class

    ''' <summary>A database with the transaction its caller works in.</summary>
    Public Class AcadDrawing
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Transaction As Transaction
        Public Sub New(db As Database, tr As Transaction)
            Database = db
            Transaction = tr
        End Sub
        Public Function ModelSpace(mode As OpenMode) As BlockTableRecord
            Dim bt = CType(Transaction.GetObject(Database.BlockTableId, OpenMode.ForRead), BlockTable)
            Return CType(Transaction.GetObject(bt(BlockTableRecord.ModelSpace), mode), BlockTableRecord)
        End Function
        Public Function CurSpace(mode As OpenMode) As BlockTableRecord
            Return CType(Transaction.GetObject(Database.CurrentSpaceId, mode), BlockTableRecord)
        End Function
    End Class

    Public Class AcadBlock
        Private ReadOnly _record As BlockTableRecord
        Private ReadOnly _drawing As AcadDrawing
        Public Sub New(btr As BlockTableRecord, drawing As AcadDrawing)
            _record = btr
            _drawing = drawing
        End Sub
        ''' <summary>The name of the dynamic block that an anonymous record shows, found through its
        ''' references; the record's own name when none shows another.</summary>
        Public Function EffectiveName() As String
            For Each id As ObjectId In _record.GetBlockReferenceIds(True, False)
                Dim br = CType(_drawing.Transaction.GetObject(id, OpenMode.ForRead), BlockReference)
                If br.DynamicBlockTableRecord <> _record.ObjectId Then
                    Return CType(_drawing.Transaction.GetObject(br.DynamicBlockTableRecord, OpenMode.ForRead), BlockTableRecord).Name
                End If
            Next
            Return _record.Name
        End Function
    End Class
End Namespace
