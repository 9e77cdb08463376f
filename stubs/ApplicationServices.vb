' Stand-in for AutoCAD's application, documents and editor (Autodesk.AutoCAD.ApplicationServices,
' .Core and EditorInput): only the members the plug-in and the host program use, named as AutoCAD
' names them. The editor writes to standard output and reads each answer as one line of standard
' input: an empty line is Enter, the end of input is Escape.
Imports System.IO
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.ApplicationServices.Core
    Public Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices
    Public Class Application
        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return Core.Application.DocumentManager
            End Get
        End Property
        ''' <summary>The host's automation object; there is no COM here, so it has no members.</summary>
        Public Shared ReadOnly Property AcadApplication As New Object
        ''' <summary>
        ''' Shows the form with no owner window, while AutoCAD's ShowModalDialog makes the AutoCAD
        ''' main window its owner.
        ''' </summary>
        Public Shared Function ShowModalDialog(formToShow As Form) As DialogResult
            Return formToShow.ShowDialog()
        End Function
    End Class

    Public Class DocumentCollection
        Private ReadOnly _documents As New List(Of Document)
        Public Property MdiActiveDocument As Document

        ''' <summary>A new drawing named DrawingN.dwg in the current folder, read from the template
        ''' when it names a file; it becomes the active document.</summary>
        Public Function Add(templateFileName As String) As Document
            Dim db As New Database(templateFileName = "", False)
            If templateFileName <> "" Then db.ReadDwgFile(templateFileName, FileShare.Read, False, "")
            db.Filename = Path.GetFullPath("Drawing" & (_documents.Count + 1) & ".dwg")
            Return Activate(New Document(db))
        End Function
        ''' <summary>
        ''' forReadOnly is ignored here, while AutoCAD opens the drawing read-only when it is True.
        ''' </summary>
        Public Function Open(fileName As String, forReadOnly As Boolean, password As String) As Document
            Dim db As New Database(False, False)
            db.ReadDwgFile(fileName, FileShare.Read, False, password)
            Return Activate(New Document(db))
        End Function
        Private Function Activate(doc As Document) As Document
            _documents.Add(doc)
            MdiActiveDocument = doc
            Return doc
        End Function
        Public Function GetEnumerator() As List(Of Document).Enumerator
            Return _documents.ToList.GetEnumerator
        End Function
    End Class

    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Editor
        Friend Sub New(db As Database)
            Database = db
            Editor = New Editor(Me)
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return Database.Filename
            End Get
        End Property
        ''' <summary>
        ''' The lock does nothing and its Dispose is empty, while AutoCAD's LockDocument locks the
        ''' document until the lock is disposed.
        ''' </summary>
        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.EditorInput
    Public Enum PromptStatus
        Cancel = -5002
        None = 5000
        [Error] = -5001
        OK = 5100
    End Enum

    Public Class PromptOptions
        Public Property Message As String
        Public Property AllowNone As Boolean
        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class PromptEntityOptions
        Inherits PromptOptions
        Friend ReadOnly Allowed As New Dictionary(Of Type, Boolean)
        Friend RejectMessage As String = ""
        ''' <summary>
        ''' Never read: GetEntity accepts objects on any layer, while AutoCAD rejects objects on
        ''' locked layers unless this is True.
        ''' </summary>
        Public Property AllowObjectOnLockedLayer As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        Public Sub SetRejectMessage(message As String)
            RejectMessage = message
        End Sub
        ''' <summary>
        ''' There is no check that SetRejectMessage came first, unlike AutoCAD, which throws in that
        ''' case.
        ''' </summary>
        Public Sub AddAllowedClass(type As Type, exactMatch As Boolean)
            Allowed(type) = exactMatch
        End Sub
    End Class

    Public Class PromptNestedEntityOptions
        Inherits PromptOptions
        ''' <summary>
        ''' Both properties are ignored and GetNestedEntity always reads a line, while AutoCAD picks
        ''' at this point without asking when UseNonInteractivePickPoint is True.
        ''' </summary>
        Public Property NonInteractivePickPoint As Point3d
        Public Property UseNonInteractivePickPoint As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class KeywordCollection
        Inherits List(Of String)
    End Class

    Public Class PromptKeywordOptions
        Inherits PromptOptions
        Public ReadOnly Property Keywords As New KeywordCollection
        ''' <summary>
        ''' Ignored: the prompt shows only Message, while AutoCAD appends the keyword list to it
        ''' when this is True.
        ''' </summary>
        Public Property AppendKeywordsToMessage As Boolean = True
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptSelectionOptions
        Public Property MessageForAdding As String = ""
    End Class

    Public Class SelectionFilter
        Friend ReadOnly Values As TypedValue()
        Public Sub New(values As TypedValue())
            Me.Values = values
        End Sub
    End Class

    Public Class SelectionSet
        Private ReadOnly _ids As ObjectId()
        Friend Sub New(ids As ObjectId())
            _ids = ids
        End Sub
        Public Function GetObjectIds() As ObjectId()
            Return _ids
        End Function
    End Class

    Public Class PromptResult
        Public Property Status As PromptStatus
        Public Property StringResult As String = ""
    End Class

    Public Class PromptEntityResult
        Inherits PromptResult
        Public Property ObjectId As ObjectId
        Public Property PickedPoint As Point3d
    End Class

    Public Class PromptNestedEntityResult
        Inherits PromptEntityResult
    End Class

    Public Class PromptSelectionResult
        Inherits PromptResult
        Public Property Value As SelectionSet
    End Class

    Public Class Editor
        Private ReadOnly _document As ApplicationServices.Document
        Friend Sub New(document As ApplicationServices.Document)
            _document = document
        End Sub

        Public Sub WriteMessage(message As String)
            Console.Write(message)
        End Sub
        ''' <summary>Drawing on screen is the renderer's work, not stood in for.</summary>
        Public Sub Regen()
        End Sub

        ''' <summary>Writes the prompt and reads one line; Nothing at the end of input.</summary>
        Private Function Ask(message As String) As String
            WriteMessage(vbLf & message & ": ")
            Dim line = Console.ReadLine()
            If line IsNot Nothing Then WriteMessage(line & vbLf)
            Return line?.Trim
        End Function
        Private Function Lookup(handle As String) As ObjectId
            Dim value As Long
            If Not Long.TryParse(handle, Globalization.NumberStyles.HexNumber, Nothing, value) Then Return ObjectId.Null
            Return _document.Database.GetObjectId(False, New Handle(value), 0)
        End Function
        Private Shared Function Ended(line As String, allowNone As Boolean, result As PromptResult) As Boolean
            If line Is Nothing Then
                result.Status = PromptStatus.Cancel
            ElseIf line = "" AndAlso allowNone Then
                result.Status = PromptStatus.None
            Else
                Return False
            End If
            Return True
        End Function

        ''' <summary>The line is an entity's handle, of one of the allowed classes.</summary>
        Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
            Dim result As New PromptEntityResult
            Do
                Dim line = Ask(options.Message)
                If Ended(line, options.AllowNone, result) Then Return result
                Dim id = Lookup(line)
                If id.IsNull Then
                    WriteMessage(vbLf & "*Invalid selection*")
                ElseIf options.Allowed.Count > 0 AndAlso Not options.Allowed.Any(Function(a) If(a.Value, id.Obj.GetType Is a.Key, a.Key.IsInstanceOfType(id.Obj))) Then
                    WriteMessage(options.RejectMessage)
                Else
                    result.Status = PromptStatus.OK
                    result.ObjectId = id
                    ' PickedPoint is the entity's Position, not the point the user picked as in
                    ' AutoCAD.
                    result.PickedPoint = CType(id.Obj, Entity).Position
                    Return result
                End If
            Loop
        End Function

        ''' <summary>The line is the handle of the entity picked inside a block.</summary>
        Public Function GetNestedEntity(options As PromptNestedEntityOptions) As PromptNestedEntityResult
            Dim result As New PromptNestedEntityResult
            Dim line = Ask(options.Message)
            If Ended(line, options.AllowNone, result) Then Return result
            result.ObjectId = Lookup(line)
            result.Status = If(result.ObjectId.IsNull, PromptStatus.Error, PromptStatus.OK)
            Return result
        End Function

        ''' <summary>The line is one of the keywords, in any case.</summary>
        Public Function GetKeywords(options As PromptKeywordOptions) As PromptResult
            Dim result As New PromptResult
            Do
                Dim line = Ask(options.Message)
                If Ended(line, options.AllowNone, result) Then Return result
                Dim keyword = options.Keywords.Find(Function(k) String.Equals(k, line, StringComparison.OrdinalIgnoreCase))
                If keyword IsNot Nothing Then
                    result.Status = PromptStatus.OK
                    result.StringResult = keyword
                    Return result
                End If
                WriteMessage(vbLf & "Invalid option keyword.")
            Loop
        End Function

        ''' <summary>The line holds handles parted by spaces; the objects whose DXF name the filter
        ''' lists are kept. None kept is an error, as an empty selection is in the host.</summary>
        Public Function GetSelection(options As PromptSelectionOptions, filter As SelectionFilter) As PromptSelectionResult
            Dim result As New PromptSelectionResult
            Dim line = Ask(options.MessageForAdding)
            If line Is Nothing Then
                result.Status = PromptStatus.Cancel
                Return result
            End If
            ' Only DxfCode.Start entries count and Operator entries are skipped, while AutoCAD
            ' applies the operators to the filter.
            Dim names = filter.Values.Where(Function(v) v.TypeCode = DxfCode.Start).Select(Function(v) CStr(v.Value)).ToList
            Dim ids = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(AddressOf Lookup).
                Where(Function(id) Not id.IsNull AndAlso names.Contains(id.ObjectClass.DxfName)).ToArray
            result.Status = If(ids.Length = 0, PromptStatus.Error, PromptStatus.OK)
            result.Value = New SelectionSet(ids)
            Return result
        End Function
    End Class
End Namespace
