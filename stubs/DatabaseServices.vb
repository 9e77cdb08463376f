' Stand-in for AutoCAD's drawing database (Autodesk.AutoCAD.DatabaseServices): only the members the
' plug-in calls and the few that the host program and the tests need to build a drawing, named as
' AutoCAD names them. A drawing file is the database's objects written with the BinaryFormatter.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices
    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Enum DwgVersion
        AC1027 = 29
        AC1032 = 33
        Current = AC1032
    End Enum

    Public Enum DxfCode
        [Operator] = -4
        Start = 0
    End Enum

    Public Enum LispDataType
        Nil = 5019
        T_atom = 5021
    End Enum

    Public Enum FieldEvaluationStatus
        NotYetEvaluated = 1
        Success = 2
    End Enum

    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object
        Public Sub New(typeCode As Integer)
            Me.TypeCode = CShort(typeCode)
        End Sub
        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode)
            Me.Value = value
        End Sub
    End Structure

    Public Class ResultBuffer
    End Class

    <Serializable>
    Public Structure Handle
        Public ReadOnly Property Value As Long
        Public Sub New(value As Long)
            Me.Value = value
        End Sub
        Public Overrides Function ToString() As String
            Return Value.ToString("X")
        End Function
    End Structure

    ''' <summary>Points at the object itself, as AutoCAD's id points at the object in memory.</summary>
    <Serializable>
    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject
        Friend Sub New(obj As DBObject)
            Me.Obj = obj
        End Sub
        Public Sub New(ptr As IntPtr)
            ' ptr is read as the number Register gave the object, not a native pointer as in
            ' AutoCAD; reading a drawing again registers its objects under new numbers.
            DBObject.Registry.TryGetValue(ptr.ToInt64, Obj)
        End Sub
        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId()
            End Get
        End Property
        Public ReadOnly Property IsNull As Boolean
            Get
                Return Obj Is Nothing
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.IsErased
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return Obj?.Database
            End Get
        End Property
        Public ReadOnly Property ObjectClass As RXClass
            Get
                Return New RXClass(Obj.DxfName)
            End Get
        End Property
        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj Is b.Obj
        End Operator
        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj IsNot b.Obj
        End Operator
        Public Overrides Function Equals(o As Object) As Boolean
            Return TypeOf o Is ObjectId AndAlso CType(o, ObjectId) = Me
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return If(Obj Is Nothing, 0, Obj.GetHashCode)
        End Function
    End Structure

    <Serializable>
    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
    End Class

    ''' <summary>What a drawing file holds.</summary>
    <Serializable>
    Friend Class DbStore
        <NonSerialized> Friend Owner As Database
        Friend Objects As New List(Of DBObject)
        Friend NextHandle As Long = 1
        Friend BlockTableId As ObjectId
        Friend NodId As ObjectId
        Friend ModelSpaceId As ObjectId
        Friend Version As DwgVersion = DwgVersion.Current
    End Class

    Public Class Database
        Implements IDisposable
        Friend Store As New DbStore
        Public ReadOnly Property TransactionManager As TransactionManager
        Private _filename As String = ""
        Public Property Filename As String
            Get
                Return _filename
            End Get
            Friend Set(value As String)
                _filename = value
            End Set
        End Property

        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            Store.Owner = Me
            TransactionManager = New TransactionManager(Me)
            If Not buildDefaultDrawing Then Return
            ' The default drawing holds only the block table, the named-objects dictionary with
            ' its ACAD_LAYOUT entry, and model and paper space with one layout each; AutoCAD's
            ' default drawing also has symbol tables such as layers and text styles.
            Store.BlockTableId = AddObject(New BlockTable, ObjectId.Null)
            Store.NodId = AddObject(New DBDictionary, ObjectId.Null)
            Dim layouts As New DBDictionary
            CType(Store.NodId.Obj, DBDictionary).SetAt("ACAD_LAYOUT", layouts)
            For Each name In {BlockTableRecord.ModelSpace, BlockTableRecord.PaperSpace}
                Dim btr As New BlockTableRecord With {.Name = name}
                CType(Store.BlockTableId.Obj, BlockTable).Add(btr)
                Dim lay As New Layout With {.LayoutName = If(name = BlockTableRecord.ModelSpace, "Model", "Layout1")}
                btr.LayoutId = layouts.SetAt(lay.LayoutName, lay)
            Next
            Store.ModelSpaceId = CType(Store.BlockTableId.Obj, BlockTable)(BlockTableRecord.ModelSpace)
        End Sub

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return Store.BlockTableId
            End Get
        End Property
        Public ReadOnly Property NamedObjectsDictionaryId As ObjectId
            Get
                Return Store.NodId
            End Get
        End Property
        ''' <summary>
        ''' Always model space, while AutoCAD gives paper space when a layout is current.
        ''' </summary>
        Public ReadOnly Property CurrentSpaceId As ObjectId
            Get
                Return Store.ModelSpaceId
            End Get
        End Property
        ''' <summary>The named-objects dictionary's ACAD_DATALINK entry; Null without one.</summary>
        Public ReadOnly Property DataLinkDictionaryId As ObjectId
            Get
                Dim nod = CType(Store.NodId.Obj, DBDictionary)
                Return If(nod.Contains("ACAD_DATALINK"), nod.GetAt("ACAD_DATALINK"), ObjectId.Null)
            End Get
        End Property
        Public ReadOnly Property OriginalFileSavedByVersion As DwgVersion
            Get
                Return Store.Version
            End Get
        End Property

        Friend Function AddObject(o As DBObject, owner As ObjectId) As ObjectId
            If o.Store IsNot Nothing Then Throw New Runtime.Exception("eAlreadyInDb")
            o.Store = Store
            o.HandleValue = Store.NextHandle
            Store.NextHandle += 1
            o.OwnerId = owner
            Store.Objects.Add(o)
            o.Register()
            ' A new object stays open for write until the transaction it joins ends.
            If TransactionManager.TopTransaction Is Nothing Then o.WriteOpen = False Else TransactionManager.TopTransaction.Opened.Add(o)
            Return o.ObjectId
        End Function

        ''' <summary>
        ''' createIfNotFound and identifier are ignored, so an unknown or erased handle gives Null,
        ''' while AutoCAD makes a new id for an unknown handle when createIfNotFound is True.
        ''' </summary>
        Public Function GetObjectId(createIfNotFound As Boolean, objHandle As Handle, identifier As Integer) As ObjectId
            For Each o In Store.Objects
                If o.HandleValue = objHandle.Value AndAlso Not o.IsErased Then Return o.ObjectId
            Next
            Return ObjectId.Null
        End Function

        ''' <summary>
        ''' version is only recorded for OriginalFileSavedByVersion; the file written is the same
        ''' whatever version is given, unlike AutoCAD, which writes that DWG format.
        ''' </summary>
        Public Sub SaveAs(fileName As String, version As DwgVersion)
            Store.Version = version
            Using fs = File.Create(fileName)
                Dim bf As New BinaryFormatter
                bf.Serialize(fs, Store)
            End Using
            _filename = IO.Path.GetFullPath(fileName)
        End Sub

        ''' <summary>
        ''' mode, allowCPConversion and password are ignored, and every object is read at once,
        ''' unlike AutoCAD, which can leave objects in the file until CloseInput.
        ''' </summary>
        Public Sub ReadDwgFile(fileName As String, mode As FileShare, allowCPConversion As Boolean, password As String)
            Using fs = File.OpenRead(fileName)
                Dim bf As New BinaryFormatter
                Store = CType(bf.Deserialize(fs), DbStore)
            End Using
            Store.Owner = Me
            For Each o In Store.Objects
                o.Register()
            Next
            _filename = IO.Path.GetFullPath(fileName)
        End Sub

        Public Sub CloseInput(closeFile As Boolean)
        End Sub

        ''' <summary>
        ''' Frees nothing and the database stays usable, while AutoCAD's Dispose releases it.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>
        ''' Node 0 is the host drawing. An xref referenced from the host's own records hangs from it;
        ''' one referenced only from inside another xref's record is nested. With includeGhosts,
        ''' erased xref records stay in the graph.
        ''' </summary>
        Public Function GetHostDwgXrefGraph(includeGhosts As Boolean) As XrefGraph
            Dim graph As New XrefGraph
            Dim nodes As New Dictionary(Of DBObject, XrefGraphNode)
            For Each btr In Store.Objects.OfType(Of BlockTableRecord)()
                If btr.IsFromExternalReference AndAlso (includeGhosts OrElse Not btr.IsErased) Then
                    nodes(btr) = New XrefGraphNode(btr.ObjectId)
                    graph.Nodes.Add(nodes(btr))
                End If
            Next
            For Each btr In Store.Objects.OfType(Of BlockTableRecord)()
                If btr.IsErased Then Continue For
                Dim from As GraphNode = If(btr.IsFromExternalReference, nodes(btr), graph.RootNode)
                For Each id In btr.Ids
                    Dim br = TryCast(id.Obj, BlockReference)
                    If br IsNot Nothing AndAlso nodes.ContainsKey(br.BlockTableRecord.Obj) AndAlso Not from.Outs.Contains(nodes(br.BlockTableRecord.Obj)) Then
                        from.Outs.Add(nodes(br.BlockTableRecord.Obj))
                    End If
                Next
            Next
            For Each node In nodes.Values
                node.IsNested = Not graph.RootNode.Outs.Contains(node)
            Next
            Return graph
        End Function

        Public Sub ReloadXrefs(xrefIds As ObjectIdCollection)
            For Each id In xrefIds
                CType(id.Obj, BlockTableRecord).XrefDatabase = Nothing
                CType(id.Obj, BlockTableRecord).GetXrefDatabase(True)
            Next
        End Sub
    End Class

    Public Class TransactionManager
        Private ReadOnly _db As Database
        Friend ReadOnly Open As New List(Of Transaction)
        Friend Sub New(db As Database)
            _db = db
        End Sub
        Public Function StartTransaction() As Transaction
            Dim tr As New Transaction(Me)
            Open.Add(tr)
            Return tr
        End Function
        Public ReadOnly Property TopTransaction As Transaction
            Get
                Return Open.LastOrDefault
            End Get
        End Property
    End Class

    ''' <summary>Objects change in place: a transaction disposed without Commit undoes nothing.</summary>
    Public Class Transaction
        Implements IDisposable
        Private ReadOnly _manager As TransactionManager
        ''' <summary>What this transaction opened for write; it is closed when the transaction ends.</summary>
        Friend ReadOnly Opened As New List(Of DBObject)
        Public ReadOnly Property IsDisposed As Boolean
        Friend Sub New(manager As TransactionManager)
            _manager = manager
        End Sub
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            If IsDisposed Then Throw New Runtime.Exception("eNoActiveTransactions")
            If id.IsNull Then Throw New Runtime.Exception("eNullObjectId")
            If id.IsErased Then Throw New Runtime.Exception("eWasErased")
            If mode = OpenMode.ForWrite AndAlso Not id.Obj.WriteOpen Then
                id.Obj.WriteOpen = True
                Opened.Add(id.Obj)
            End If
            Return id.Obj
        End Function
        ''' <summary>
        ''' Only checks that the object is in a database; AddObject has already joined it to the top
        ''' transaction, whereas AutoCAD ties a new object to a transaction only through this call.
        ''' </summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If obj.Database Is Nothing Then Throw New Runtime.Exception("eNotInDatabase")
        End Sub
        Public Sub Commit()
            Dispose()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            _IsDisposed = True
            _manager.Open.Remove(Me)
            For Each o In Opened
                o.WriteOpen = False
            Next
        End Sub
    End Class

    <Serializable>
    Public MustInherit Class DBObject
        Friend Shared ReadOnly Registry As New Dictionary(Of Long, DBObject)
        Private Shared _lastNumber As Long
        Friend Store As DbStore
        Friend HandleValue As Long
        Friend Reactors As New ObjectIdCollection
        Friend FieldObj As Field
        <NonSerialized> Friend WriteOpen As Boolean = True

        Friend Sub Register()
            _lastNumber += 1
            Registry(_lastNumber) = Me
        End Sub

        Friend Overridable ReadOnly Property DxfName As String
            Get
                ' The type name in upper case serves as DXF name, so DBDictionary gives
                ' DBDICTIONARY and RasterImageDef RASTERIMAGEDEF, where AutoCAD uses DICTIONARY
                ' and IMAGEDEF; GetSelection filters match against this name.
                Return Me.GetType.Name.ToUpperInvariant
            End Get
        End Property
        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(Store Is Nothing, ObjectId.Null, New ObjectId(Me))
            End Get
        End Property
        Public ReadOnly Property Id As ObjectId
            Get
                Return ObjectId
            End Get
        End Property
        Public Property OwnerId As ObjectId
        Public ReadOnly Property Database As Database
            Get
                Return Store?.Owner
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(HandleValue)
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean

        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return WriteOpen
            End Get
        End Property
        Public Sub UpgradeOpen()
            If WriteOpen Then Throw New Runtime.Exception("eWasOpenForWrite")
            WriteOpen = True
            Database?.TransactionManager.TopTransaction?.Opened.Add(Me)
        End Sub

        ''' <summary>Marks the object erased and takes it out of its owner's list.</summary>
        Public Sub [Erase]()
            If Not WriteOpen Then Throw New Runtime.Exception("eNotOpenForWrite")
            _IsErased = True
            If Not OwnerId.IsNull Then OwnerId.Obj.RemoveEntry(ObjectId)
        End Sub
        Friend Overridable Sub RemoveEntry(id As ObjectId)
        End Sub

        Public Function GetPersistentReactorIds() As ObjectIdCollection
            Dim ids As New ObjectIdCollection
            ids.AddRange(Reactors)
            Return ids
        End Function

        Public ReadOnly Property HasFields As Boolean
            Get
                Return FieldObj IsNot Nothing
            End Get
        End Property
        Public Function GetField() As ObjectId
            Return FieldObj.ObjectId
        End Function
        ''' <summary>The field joins the database of its text, owned by the text.</summary>
        Public Function SetField(field As Field) As ObjectId
            If Database IsNot Nothing AndAlso field.Database Is Nothing Then Database.AddObject(field, ObjectId)
            FieldObj = field
            Return field.ObjectId
        End Function
        ''' <summary>
        ''' Returns the field code in place of the whole text when a field is set, while AutoCAD
        ''' returns the text with each field's code embedded where the field sits.
        ''' </summary>
        Friend Function TextWithFieldCodes(text As String) As String
            Return If(HasFields, FieldObj.GetFieldCode, text)
        End Function
    End Class

    <Serializable>
    Public Class Field
        Inherits DBObject
        Private _code As String
        Private _status As FieldEvaluationStatus = FieldEvaluationStatus.NotYetEvaluated
        Public Sub New()
        End Sub
        Public Sub New(code As String)
            _code = code
        End Sub
        Public Sub SetFieldCode(code As String)
            _code = code
            _status = FieldEvaluationStatus.NotYetEvaluated
        End Sub
        Public Function GetFieldCode() As String
            Return _code
        End Function
        ''' <summary>
        ''' Marks success without working out a value or changing any text, while AutoCAD evaluates
        ''' the code and updates the text holding the field.
        ''' </summary>
        Public Sub Evaluate()
            _status = FieldEvaluationStatus.Success
        End Sub
        Public ReadOnly Property EvaluationStatus As FieldEvaluationStatusResult
            Get
                Return New FieldEvaluationStatusResult(_status)
            End Get
        End Property
    End Class

    Public Structure FieldEvaluationStatusResult
        Public ReadOnly Property Status As FieldEvaluationStatus
        Friend Sub New(status As FieldEvaluationStatus)
            Me.Status = status
        End Sub
    End Structure

    <Serializable>
    Public Class DBDictionary
        Inherits DBObject
        Private ReadOnly _entries As New List(Of DBDictionaryEntry)

        Private Function IndexOf(key As String) As Integer
            Return _entries.FindIndex(Function(e) String.Equals(e.Key, key, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function Contains(key As String) As Boolean
            Return IndexOf(key) >= 0
        End Function
        Public Function GetAt(key As String) As ObjectId
            If Not Contains(key) Then Throw New Runtime.Exception("eKeyNotFound")
            Return _entries(IndexOf(key)).Value
        End Function
        Public Function SetAt(key As String, value As DBObject) As ObjectId
            If value.Database Is Nothing Then Database.AddObject(value, ObjectId)
            If Contains(key) Then _entries.RemoveAt(IndexOf(key))
            _entries.Add(New DBDictionaryEntry(key, value.ObjectId))
            Return value.ObjectId
        End Function
        Friend Overrides Sub RemoveEntry(id As ObjectId)
            _entries.RemoveAll(Function(e) e.Value = id)
        End Sub
        Public Function GetEnumerator() As DbDictionaryEnumerator
            Return New DbDictionaryEnumerator(_entries.ToList)
        End Function
    End Class

    <Serializable>
    Public Structure DBDictionaryEntry
        Public ReadOnly Property Key As String
        Public ReadOnly Property Value As ObjectId
        Public Sub New(key As String, value As ObjectId)
            Me.Key = key
            Me.Value = value
        End Sub
        Public Shared Widening Operator CType(entry As DBDictionaryEntry) As DictionaryEntry
            Return New DictionaryEntry(entry.Key, entry.Value)
        End Operator
    End Structure

    Public Class DbDictionaryEnumerator
        Implements IDisposable
        Private ReadOnly _entries As List(Of DBDictionaryEntry)
        Private _index As Integer = -1
        Friend Sub New(entries As List(Of DBDictionaryEntry))
            _entries = entries
        End Sub
        Public Function MoveNext() As Boolean
            _index += 1
            Return _index < _entries.Count
        End Function
        Public ReadOnly Property Current As DBDictionaryEntry
            Get
                Return _entries(_index)
            End Get
        End Property
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    <Serializable>
    Public Class BlockTable
        Inherits DBObject
        Private ReadOnly _records As New List(Of ObjectId)
        Public Function Add(record As BlockTableRecord) As ObjectId
            _records.Add(Database.AddObject(record, ObjectId))
            Return record.ObjectId
        End Function
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                ' A missing name gives ObjectId.Null, where AutoCAD's indexer throws eKeyNotFound.
                Return _records.Find(Function(r) String.Equals(CType(r.Obj, BlockTableRecord).Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
        Friend Overrides Sub RemoveEntry(id As ObjectId)
            _records.Remove(id)
        End Sub
        Public Function GetEnumerator() As List(Of ObjectId).Enumerator
            Return _records.ToList.GetEnumerator
        End Function
    End Class

    <Serializable>
    Public Class BlockTableRecord
        Inherits DBObject
        Public Const ModelSpace As String = "*Model_Space"
        Public Const PaperSpace As String = "*Paper_Space"
        Friend ReadOnly Ids As New List(Of ObjectId)
        <NonSerialized> Friend XrefDatabase As Database
        Public Property Name As String = ""
        ''' <summary>The file of an xref record; empty for the drawing's own records.</summary>
        Public Property PathName As String = ""
        Public Property LayoutId As ObjectId

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "BLOCK_RECORD"
            End Get
        End Property
        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Not LayoutId.IsNull
            End Get
        End Property
        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return Name.StartsWith("*") AndAlso Not IsLayout
            End Get
        End Property
        Public ReadOnly Property IsFromExternalReference As Boolean
            Get
                Return PathName <> ""
            End Get
        End Property

        Public Function AppendEntity(ent As Entity) As ObjectId
            Ids.Add(Database.AddObject(ent, ObjectId))
            Return ent.ObjectId
        End Function
        Friend Overrides Sub RemoveEntry(id As ObjectId)
            Ids.Remove(id)
        End Sub
        Public Function GetEnumerator() As List(Of ObjectId).Enumerator
            Return Ids.ToList.GetEnumerator
        End Function

        Public Function GetBlockReferenceIds(directOnly As Boolean, forceValidity As Boolean) As ObjectIdCollection
            Dim ids As New ObjectIdCollection
            For Each br In Store.Objects.OfType(Of BlockReference)()
                If Not br.IsErased AndAlso br.BlockTableRecord = ObjectId Then ids.Add(br.ObjectId)
            Next
            Return ids
        End Function

        ''' <summary>The xref's drawing, read from PathName (relative to the host's folder) once and
        ''' kept until ReloadXrefs; Nothing when the file can't be read.</summary>
        Public Function GetXrefDatabase(includeUnresolved As Boolean) As Database
            ' includeUnresolved is ignored and the file is looked for only beside the host
            ' drawing, while AutoCAD also tries the saved path and its support search paths.
            If XrefDatabase Is Nothing AndAlso IsFromExternalReference Then
                Try
                    Dim db As New Database(False, True)
                    db.ReadDwgFile(IO.Path.Combine(IO.Path.GetDirectoryName(Database.Filename), PathName), FileShare.Read, False, "")
                    XrefDatabase = db
                Catch ex As IOException
                End Try
            End If
            Return XrefDatabase
        End Function
    End Class

    <Serializable>
    Public Class Layout
        Inherits DBObject
        Public Property LayoutName As String
    End Class

    <Serializable>
    Public MustInherit Class Entity
        Inherits DBObject
        Public Property Visible As Boolean = True
        Public Property Position As Point3d
    End Class

    <Serializable>
    Public Class DBText
        Inherits Entity
        Public Property TextString As String = ""
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "TEXT"
            End Get
        End Property
        Public Function getTextWithFieldCodes() As String
            Return TextWithFieldCodes(TextString)
        End Function
    End Class

    <Serializable>
    Public Class MText
        Inherits Entity
        Public Property Contents As String = ""
        Public Property Width As Double
        Public ReadOnly Property Text As String
            Get
                ' Gives Contents with its format codes, while AutoCAD's Text strips them to plain
                ' text.
                Return Contents
            End Get
        End Property
        Public Function getMTextWithFieldCodes() As String
            Return TextWithFieldCodes(Contents)
        End Function
    End Class

    <Serializable>
    Public Class AttributeReference
        Inherits DBText
        Public Property IsMTextAttribute As Boolean
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ATTRIB"
            End Get
        End Property
        ''' <summary>A copy of the text as an MText that is not in the database; setting it takes its text back.</summary>
        Public Property MTextAttribute As MText
            Get
                Return New MText With {.Contents = TextString}
            End Get
            Set(value As MText)
                TextString = value.Contents
            End Set
        End Property
    End Class

    <Serializable>
    Public Class BlockReference
        Inherits Entity
        Private _dynamicRecord As ObjectId
        Public ReadOnly Property AttributeCollection As AttributeCollection
        Public Property BlockTableRecord As ObjectId
        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position
            Me.BlockTableRecord = blockTableRecord
            AttributeCollection = New AttributeCollection(Me)
        End Sub
        Friend Overrides Sub RemoveEntry(id As ObjectId)
            AttributeCollection.Ids.Remove(id)
        End Sub
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "INSERT"
            End Get
        End Property
        ''' <summary>The dynamic block this reference shows; its own record unless set.</summary>
        Public Property DynamicBlockTableRecord As ObjectId
            Get
                Return If(_dynamicRecord.IsNull, BlockTableRecord, _dynamicRecord)
            End Get
            Set(value As ObjectId)
                _dynamicRecord = value
            End Set
        End Property
    End Class

    <Serializable>
    Public Class AttributeCollection
        Friend ReadOnly Ids As New List(Of ObjectId)
        Private ReadOnly _owner As BlockReference
        Friend Sub New(owner As BlockReference)
            _owner = owner
        End Sub
        Public Function AppendAttribute(attribute As AttributeReference) As ObjectId
            Ids.Add(_owner.Database.AddObject(attribute, _owner.ObjectId))
            Return attribute.ObjectId
        End Function
        Public Function GetEnumerator() As List(Of ObjectId).Enumerator
            Return Ids.ToList.GetEnumerator
        End Function
    End Class

    <Serializable>
    Public Class Cell
        Public Property DataLink As ObjectId
    End Class

    <Serializable>
    Public Class Table
        Inherits Entity
        Private ReadOnly _cells As New Dictionary(Of String, Cell)
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ACAD_TABLE"
            End Get
        End Property
        Public ReadOnly Property Cells(row As Integer, column As Integer) As Cell
            Get
                Dim key = row & "," & column
                If Not _cells.ContainsKey(key) Then _cells(key) = New Cell
                Return _cells(key)
            End Get
        End Property
        Friend ReadOnly Property DataLinks As IEnumerable(Of ObjectId)
            Get
                Return _cells.Values.Select(Function(c) c.DataLink)
            End Get
        End Property
    End Class

    <Serializable>
    Public Class DataLink
        Inherits DBObject
        Public Property DataAdapterId As String = ""
        Public Property ConnectionString As String = ""
        ''' <summary>The tables that have a cell linked to this data link.</summary>
        Public Function GetTargets() As ObjectIdCollection
            Dim ids As New ObjectIdCollection
            For Each t In Store.Objects.OfType(Of Table)()
                If Not t.IsErased AndAlso t.DataLinks.Contains(ObjectId) Then ids.Add(t.ObjectId)
            Next
            Return ids
        End Function
    End Class

    ''' <summary>A file an image or underlay definition shows; Load fails when the file is missing.</summary>
    <Serializable>
    Public MustInherit Class FileDefinition
        Inherits DBObject
        Public Property SourceFileName As String = ""
        Public ReadOnly Property IsLoaded As Boolean
        Friend Sub LoadFile(fileName As String)
            If Not File.Exists(fileName) Then Throw New Runtime.Exception("eFileNotFound")
            _IsLoaded = True
        End Sub
        Friend Sub UnloadFile()
            _IsLoaded = False
        End Sub
    End Class

    <Serializable>
    Public Class RasterImageDef
        Inherits FileDefinition
        Public Property ActiveFileName As String = ""
        ''' <summary>The named-objects dictionary's ACAD_IMAGE_DICT entry; Null without one.</summary>
        Public Shared Function GetImageDictionary(db As Database) As ObjectId
            Dim nod = CType(db.NamedObjectsDictionaryId.Obj, DBDictionary)
            Return If(nod.Contains("ACAD_IMAGE_DICT"), nod.GetAt("ACAD_IMAGE_DICT"), ObjectId.Null)
        End Function
        Public Sub Load()
            LoadFile(If(ActiveFileName <> "", ActiveFileName, SourceFileName))
        End Sub
        Public Sub Unload(modifyDatabase As Boolean)
            UnloadFile()
        End Sub
    End Class

    ''' <summary>Owned by an image, it ties the image to its definition.</summary>
    <Serializable>
    Public Class RasterImageDefReactor
        Inherits DBObject
    End Class

    <Serializable>
    Public Class RasterImage
        Inherits Entity
        Private Shared _reactorsEnabled As Boolean
        Public Property ImageDefId As ObjectId
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "IMAGE"
            End Get
        End Property
        Public Shared Sub EnableReactors(enable As Boolean)
            _reactorsEnabled = enable
        End Sub
        ''' <summary>With reactors enabled, adds a reactor owned by this image to the definition.</summary>
        Public Sub AssociateRasterDef(imageDef As RasterImageDef)
            If Not _reactorsEnabled Then Return
            imageDef.Reactors.Add(Database.AddObject(New RasterImageDefReactor, ObjectId))
        End Sub
    End Class

    <Serializable>
    Public MustInherit Class UnderlayDefinition
        Inherits FileDefinition
        Public Shared Function GetDictionaryKey(underlayDefinitionType As Type) As String
            Return "ACAD_" & underlayDefinitionType.Name.Replace("Definition", "").ToUpperInvariant & "DEFINITIONS"
        End Function
        Public Property ItemName As String = ""
        Public Sub Load(password As String)
            LoadFile(SourceFileName)
        End Sub
        Public Sub Unload()
            UnloadFile()
        End Sub
    End Class

    <Serializable>
    Public Class PdfDefinition
        Inherits UnderlayDefinition
    End Class

    <Serializable>
    Public Class DgnDefinition
        Inherits UnderlayDefinition
    End Class

    <Serializable>
    Public Class DwfDefinition
        Inherits UnderlayDefinition
    End Class

    <Serializable>
    Public MustInherit Class UnderlayReference
        Inherits Entity
        Private _definitionId As ObjectId
        ''' <summary>Moves this reference from the old definition's reactors to the new one's.</summary>
        Public Property DefinitionId As ObjectId
            Get
                Return _definitionId
            End Get
            Set(value As ObjectId)
                If Not _definitionId.IsNull Then _definitionId.Obj.Reactors.Remove(ObjectId)
                _definitionId = value
                If Not value.IsNull Then value.Obj.Reactors.Add(ObjectId)
            End Set
        End Property
    End Class

    <Serializable>
    Public Class PdfReference
        Inherits UnderlayReference
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "PDFUNDERLAY"
            End Get
        End Property
    End Class

    Public Class GraphNode
        Friend ReadOnly Outs As New List(Of GraphNode)
        Public ReadOnly Property NumOut As Integer
            Get
                Return Outs.Count
            End Get
        End Property
        Public Function Out(index As Integer) As GraphNode
            Return Outs(index)
        End Function
        Public Shared Operator =(a As GraphNode, b As GraphNode) As Boolean
            Return a Is b
        End Operator
        Public Shared Operator <>(a As GraphNode, b As GraphNode) As Boolean
            Return a IsNot b
        End Operator
    End Class

    Public Class XrefGraphNode
        Inherits GraphNode
        Public ReadOnly Property BlockTableRecordId As ObjectId
        Public Property IsNested As Boolean
        Friend Sub New(blockTableRecordId As ObjectId)
            Me.BlockTableRecordId = blockTableRecordId
        End Sub
    End Class

    Public Class XrefGraph
        Friend ReadOnly Nodes As New List(Of XrefGraphNode) From {New XrefGraphNode(ObjectId.Null)}
        Public ReadOnly Property RootNode As XrefGraphNode
            Get
                Return Nodes(0)
            End Get
        End Property
        Public ReadOnly Property NumNodes As Integer
            Get
                Return Nodes.Count
            End Get
        End Property
        Public Function GetXrefNode(index As Integer) As XrefGraphNode
            Return Nodes(index)
        End Function
    End Class
End Namespace
