Imports OfficeOpenXml
Imports StringTables

Namespace App.Spreadsheets
    ''' <summary>
    ''' One link to a workbook cell: workbook path, sheet, cell (an address or a defined name) and
    ''' the folder a relative workbook path is resolved against.
    ''' </summary>
    Friend Structure LinkRecord
        Public Workbook As String
        Public SheetName As String
        Public CellRef As String
        Public BaseFolder As String

        ''' <summary>
        ''' Workbook and sheet joined by StringTable.GetString23; the setter splits at its last
        ''' occurrence.
        ''' </summary>
        Public Property TableName() As String
            Get
                If Workbook = "" Then Return ""
                Return Workbook & StringTable.GetString23 & SheetName
            End Get
            Set(value As String)
                Dim i As Integer = InStrRev(value, StringTable.GetString23)
                If i = 0 Then
                    Workbook = value
                    SheetName = ""
                Else
                    Workbook = Left(value, i - 1)
                    SheetName = Mid(value, i + Len(StringTable.GetString23))
                End If
            End Set
        End Property

        ''' <summary>
        ''' StringTable.GetString12 (none) when CellRef is a cell address, otherwise CellRef.
        ''' </summary>
        Public ReadOnly Property DefinedName() As String
            Get
                If CellRef <> "" AndAlso ExcelCellBase.IsValidCellAddress(CellRef) Then Return StringTable.GetString12
                Return CellRef
            End Get
        End Property

        Public Function FullPath() As String
            If BaseFolder = "" Then Return Workbook
            Return AlviRio.FilePathTool.FixPath2Abs(Workbook, BaseFolder)
        End Function

        Public Function ExRangeRow() As Integer
            Return New ExcelAddress(CellRef).Start.Row
        End Function

        Public Function ExRangeCol() As Integer
            Return New ExcelAddress(CellRef).Start.Column
        End Function

        ''' <summary>
        ''' The text WorkbookCache.ParseReference reads back.
        ''' </summary>
        Public Function GetReference() As String
            Return TableName & StringTable.GetString24 & CellRef
        End Function

        Public Function getString() As String
            If Workbook = "" Then Return ""
            Return GetReference()
        End Function
    End Structure
End Namespace
