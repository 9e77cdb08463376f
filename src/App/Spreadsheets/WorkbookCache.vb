' Resolves spreadsheet links naming a workbook, a sheet and a cell or defined name into
' OfficeOpenXml cells, and reads their text or value. ParseReference splits an address into a
' LinkRecord and resolves the workbook file. GetRange turns that record into an ExcelRange through
' the worksheet, a sheet-scoped name or a workbook-scoped name, and GetCellValue or GetValue
' return its contents or throw with the collected message. OpenPackage opens each workbook once
' from a temporary copy and caches it by upper-cased path, so repeated lookups share one package.
' Packages, their streams and the temp copies stay alive until Dispose, after which the cache
' dictionary is gone and OpenPackage fails.
Imports OfficeOpenXml
Imports System.IO
Imports StringTables

Namespace App.Spreadsheets
    ''' <summary>
    ''' Owns every package, stream and temp file it creates, so callers must Dispose it to release
    ''' the streams and delete the copies.
    ''' </summary>
    Friend Class WorkbookCache
        Implements System.IDisposable
        'translate excel cell/range reference to path, worksheet, and range
        Dim _basePath As String
        ''' <summary>
        ''' Keyed by the upper-cased source path; ParseReference also searches these keys by file
        ''' name when no base folder is known.
        ''' </summary>
        Private WBs As New Dictionary(Of String, ExcelPackage)
        ''' <summary>
        ''' Temp copies made by OpenPackage, deleted in Dispose.
        ''' </summary>
        Private TempFiles As New List(Of String)
        ''' <summary>
        ''' Streams stay open for the life of the packages that read from them and are disposed only
        ''' in Dispose.
        ''' </summary>
        Private Streams As New List(Of FileStream)
        Dim disposedValue As Boolean

        ''' <summary>
        ''' Used by ParseReference to anchor workbook names without a directory when no base path is
        ''' passed.
        ''' </summary>
        Public Property DefaultDirectory() As String
            Get
                Return _basePath
            End Get
            Set(value As String)
                _basePath = value
            End Set
        End Property

        ''' <summary>
        ''' Keeps only the directory of the given path and tries names built from the StringTable
        ''' prefix and a counter formatted with StringTable.GetString26, starting at 0. It returns
        ''' the first one that does not exist yet.
        ''' </summary>
        Public Function CreateUniqueFilePath(path As String) As String
            If path = StringTable.GetString12 Then Return System.IO.Path.GetTempFileName
            Dim i As Integer
            Dim dir As String = IO.Path.GetDirectoryName(path)
            While True
                path = StringTable.GetString25 & i.ToString(StringTable.GetString26)
                path = IO.Path.Combine(dir, path)
                If Not IO.File.Exists(path) Then
                    Return path
                End If
                i += 1
            End While
        End Function 'CreateUniqueFilePath
        ''' <summary>
        ''' Returns Nothing when the file is missing or the copy or open fails; nothing is cached
        ''' then, so a later call retries.
        ''' </summary>
        Public Function OpenPackage(path As String) As ExcelPackage
            ' The upper-cased path is the cache key, so differently cased paths share one package;
            ' the file is opened by its own path.
            Dim key As String = path.ToUpper
            If Not WBs.ContainsKey(key) Then
                Dim fi As New FileInfo(path)
                Dim fs As FileStream = Nothing
                Try
                    If File.Exists(path) Then
                        ' The package reads a copy, so the source file is not held open by this
                        ' class and can keep changing on disk; later calls still see the cached
                        ' snapshot.
                        Dim tempFi As String = IO.Path.GetTempFileName
                        ' Recorded before the copy so the temp file is deleted in Dispose even if
                        ' the copy or open throws.
                        TempFiles.Add(tempFi)
                        File.Copy(path, tempFi, True)
                        fi = New FileInfo(tempFi)
                        fs = fi.Open(FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        Streams.Add(fs)
                    End If
                Catch
                End Try
                If fs Is Nothing Then Return Nothing
                Dim Pk = New ExcelPackage(fs)
                WBs.Add(key, Pk)
            End If
            Return WBs(key)
        End Function 'OpenPackage
#Region "Workbooks"
        Public Function GetWorkbook(path As String) As ExcelWorkbook
            Dim Pk As ExcelPackage = OpenPackage(path)
            If Pk Is Nothing Then Return Nothing
            Return Pk.Workbook
        End Function 'GetWorkbook
#End Region
#Region "Worksheets"
        Public Function GetWorksheet(path As String, sheetName As String) As ExcelWorksheet
            Dim WB As ExcelWorkbook = GetWorkbook(path)
            If WB Is Nothing Then Return Nothing
            Return WB.Worksheets(sheetName)
        End Function 'GetWorksheet
#End Region
#Region "Ranges"
        ''' <summary>
        ''' The address is split at the first StringTable.GetString24 separator into a
        ''' workbook-and-sheet part and a range part, and the first part is split again at
        ''' StringTable.GetString23. Without either separator, s(1) throws IndexOutOfRangeException.
        ''' </summary>
        Public Function ParseReference(address As String, Optional basePath As String = Nothing) As LinkRecord
            Dim ra As New LinkRecord
            ra.BaseFolder = basePath
            Dim s() As String = address.Split({StringTable.GetString24}, StringSplitOptions.None)
            ra.Workbook = s(0)
            Dim rangeAddress As String = s(1)
            s = ra.Workbook.Split({StringTable.GetString23}, StringSplitOptions.None)
            ra.Workbook = s(0)
            ' Quotes and a bracket are trimmed in turn, so quoting around the bracket and around
            ' the name are both removed.
            ra.Workbook = ra.Workbook.Trim("'"c)
            ra.Workbook = ra.Workbook.Trim("["c)
            ra.Workbook = ra.Workbook.Trim("'"c)
            ra.SheetName = s(1)
            ra.SheetName = ra.SheetName.Trim("'"c)
            ra.CellRef = rangeAddress
            ' BaseFolder already received the caller's value, so this default only affects the
            ' path combining below.
            If basePath Is Nothing Then basePath = Me.DefaultDirectory

            ' A name without one of the three known extensions gets the first extension for which
            ' a file exists. File.Exists resolves a name without a directory against the process
            ' current directory. If none matches, the name stays unchanged.
            If Not ra.Workbook.ToLower.EndsWith(StringTable.GetString27) AndAlso
               Not ra.Workbook.ToLower.EndsWith(StringTable.GetString28) AndAlso
               Not ra.Workbook.ToLower.EndsWith(StringTable.GetString29) Then
                If IO.File.Exists(ra.Workbook & StringTable.GetString27) Then
                    ra.Workbook &= StringTable.GetString27
                ElseIf IO.File.Exists(ra.Workbook & StringTable.GetString28) Then
                    ra.Workbook &= StringTable.GetString28
                ElseIf IO.File.Exists(ra.Workbook & StringTable.GetString29) Then
                    ra.Workbook &= StringTable.GetString29
                End If
            End If
            If Not ra.Workbook.Contains(Path.DirectorySeparatorChar) Then
                ' With neither a base path nor a DefaultDirectory, a bare file name is matched
                ' case-insensitively against cached packages. A match replaces it with the
                ' upper-cased cache key.
                If basePath Is Nothing Then
                    For Each wb In WBs.Keys
                        If IO.Path.GetFileName(wb).ToUpper = ra.Workbook.ToUpper Then
                            ra.Workbook = wb
                            Exit For
                        End If
                    Next
                Else
                    ra.Workbook = IO.Path.Combine(basePath, ra.Workbook)
                End If
            End If
            Return ra
        End Function 'ParseReference
        Public Function GetValue(address As String, Optional basePath As String = Nothing, Optional isText As Boolean = True) As Object
            Dim em As LinkRecord = ParseReference(address, basePath)
            Return GetCellValue(em, isText)
        End Function 'GetValue
        ''' <summary>
        ''' GetRange reports failure through err, and that text becomes the exception message.
        ''' isText chooses the formatted display text over the raw cell value.
        ''' </summary>
        Public Function GetCellValue(excelReference As LinkRecord, Optional isText As Boolean = True) As Object
            Dim err As String = StringTable.GetString12
            Dim rng As ExcelRange = GetRange(excelReference, err)
            If rng Is Nothing Then
                Throw New Exception(err)
            Else
                If isText Then
                    Return rng.Text
                Else
                    Return rng.Value
                End If
            End If
        End Function 'GetCellValue
        ''' <summary>
        ''' A record whose sheet name equals StringTable.GetString12 has no sheet, so Nothing is
        ''' returned without opening the workbook.
        ''' </summary>
        Public Function GetWorksheet(ByVal excelReference As LinkRecord) As ExcelWorksheet
            If excelReference.SheetName = StringTable.GetString12 Then
                Return Nothing
            Else
                Return GetWorksheet(excelReference.Workbook, excelReference.SheetName)
            End If
        End Function
        ''' <summary>
        ''' Tries, in order: a sheet-scoped defined name, then the row and column from the record,
        ''' then a workbook-scoped defined name. The last is used when the record has no sheet or
        ''' the sheet-scoped name lookup throws. err holds the message for the last failure, and
        ''' Nothing is returned with it.
        ''' </summary>
        Public Function GetRange(ByVal excelReference As LinkRecord, ByRef err As String) As ExcelRange
            err = Nothing
            If Not File.Exists(excelReference.FullPath()) Then
                err = StringTable.GetString33
                Return Nothing
            End If
            Dim useWorkbookName As Boolean = False
            If excelReference.SheetName = StringTable.GetString12 Then
                If excelReference.DefinedName = StringTable.GetString12 Then
                    err = StringTable.GetString30
                    Return Nothing
                End If
                useWorkbookName = True
            Else
                Try
                    Dim WS As ExcelWorksheet = Me.GetWorksheet(excelReference.FullPath(), excelReference.SheetName)
                    If WS IsNot Nothing Then
                        ' A failing sheet-scoped name falls through to the workbook-scoped lookup
                        ' below instead of to the cell coordinates.
                        If excelReference.DefinedName <> StringTable.GetString12 Then
                            Try
                                Return GetRangeByAddress(WS.Names(excelReference.DefinedName).FullAddress, WS.Workbook)
                            Catch
                                useWorkbookName = True
                            End Try
                        End If
                        If Not useWorkbookName Then
                            Try
                                Return WS.Cells(excelReference.ExRangeRow(), excelReference.ExRangeCol())
                            Catch
                                err = AlviRio.md_Commands.mNotFoundText
                            End Try
                        End If
                    Else
                        err = StringTable.GetString32
                    End If
                Catch
                    err = StringTable.GetString32
                End Try
                ' Only a failed sheet-scoped name continues; a missing sheet or a bad cell ends
                ' here with err already set.
                If Not useWorkbookName Then Return Nothing
            End If

            Try
                Dim w = GetWorkbook(excelReference.FullPath())
                ' Any exception here, including a missing name or a Nothing workbook, becomes the
                ' formatted not-found message for the defined name.
                Return GetRangeByAddress(w.Names(excelReference.DefinedName).FullAddress, w)
            Catch ex As Exception
                err = String.Format(StringTable.GetString31, excelReference.DefinedName)
                Return Nothing
            End Try
        End Function 'GetRange
        ''' <summary>
        ''' The sheet part before the first separator is unquoted, and the rest goes to
        ''' SplitCellAddress. If that finds no valid cell address, the rest is treated as a
        ''' sheet-scoped name and its FullAddress is resolved again recursively. Val stops at the
        ''' first non-digit, so for a range only the top-left cell is returned. Without a separator,
        ''' Substring(0, -1) throws.
        ''' </summary>
        Public Shared Function GetRangeByAddress(ByVal address As String, ByVal wb As ExcelWorkbook) As ExcelRange
            Dim l As Integer = address.IndexOf(StringTable.GetString24)
            Dim ws As String = address.Substring(0, l)
            ws = ws.Trim("'"c)
            address = address.Substring(l + 1)
            Dim col As Integer
            Dim row As Integer
            Dim defined As String = StringTable.GetString12
            SplitCellAddress(address, col, row, defined)
            Dim sheet As ExcelWorksheet = wb.Worksheets(ws)
            If defined = StringTable.GetString12 Then
                address = sheet.Names(address).FullAddress
                Return GetRangeByAddress(address, sheet.Workbook)
            Else
                Return sheet.Cells(row, col)
            End If
        End Function 'GetRangeByAddress
        ''' <summary>
        ''' Handles up to three letters. Example: 28 becomes 27, so hund = (1 - 1) \ 26 = 0, ten = 1
        ''' and one = Chr(1 + 65) = "B", giving "AB". Example 703: col 702 gives hund = (27 - 1) \
        ''' 26 = 1, col 26, ten 1 and one "A", giving "AAA".
        ''' </summary>
        Public Shared Function ToColumnLetters(col As Integer) As String
            'assume 1 based
            col = col - 1
            Dim hund As Integer = (col \ 26 - 1) \ 26
            col = col - hund * 26 * 26
            Dim ten As Integer = col \ 26
            Dim one As Char = Chr(col - ten * 26 + 65)
            If hund > 0 Then Return Chr(hund + 64) & Chr(ten + 64) & one
            If ten > 0 Then
                Return Chr(ten + 64) & one
            Else
                Return one
            End If
        End Function 'ToColumnLetters
        ''' <summary>
        ''' A single character maps A or a to 1 through Z or z to 26, and anything else gives 0.
        ''' Longer strings accumulate answer * radix + value per character, with radix being the
        ''' column number of StringTable.GetString34. Any invalid character makes the whole result
        ''' 0, and an empty string also yields 0.
        ''' </summary>
        Public Shared Function ToColumnNumber(colLetter As String) As Integer
            If colLetter.Length = 1 Then
                Dim minCol As Integer = 1
                Dim maxCol As Integer = 26
                Dim col As Integer = Asc(colLetter.ToUpper) - 65 + 1
                If col <= maxCol AndAlso col >= minCol Then
                    Return col
                Else
                    Return 0
                End If

            Else
                Dim answer As Integer
                Dim radix As Integer = ToColumnNumber(StringTable.GetString34)
                Dim value As Integer = ToColumnNumber(StringTable.GetString35)
                For Each i In colLetter
                    value = ToColumnNumber(i)
                    If value = 0 Then
                        Return 0
                    End If
                    answer = answer * radix + value
                Next
                Return answer
            End If
        End Function 'ToColumnNumber

        ''' <summary>
        ''' Scans for the first digit after removing StringTable.GetString36. The letters before it
        ''' become definedName and col, and the leading digits from there become row. Example
        ''' "AB12": i = 2, row 12, definedName "AB". Letters that are no valid column, or no letters
        ''' at all, reset row and definedName, as does finding no digit.
        ''' </summary>
        Public Shared Sub SplitCellAddress(ByVal address As String, ByRef col As Integer, ByRef row As Integer, ByRef definedName As String)
            address = address.Replace(StringTable.GetString36, StringTable.GetString12)
            For i As Integer = 0 To address.Length - 1
                If IsNumeric(address.Substring(i, 1)) Then
                    row = CInt(Val(address.Substring(i)))
                    definedName = address.Substring(0, i)
                    col = ToColumnNumber(definedName)
                    If col = 0 Then
                        definedName = StringTable.GetString12
                        row = 0
                        Exit Sub
                    End If
                    Exit Sub
                End If
            Next
            row = 0
            col = 0
            definedName = StringTable.GetString12
        End Sub 'SplitCellAddress
#End Region

        ''' <summary>
        ''' Packages are disposed before the streams they read from; after that the temp copies can
        ''' be deleted. Delete errors are ignored, so a copy still in use is left behind. Setting
        ''' WBs to Nothing makes later use of the cache throw.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    For Each wb In WBs.Values
                        wb.Dispose()
                    Next
                    WBs = Nothing
                    For Each stream In Streams
                        stream.Dispose()
                    Next
                    For Each tempfile In TempFiles
                        Try
                            File.Delete(tempfile)
                        Catch
                        End Try
                    Next
                End If
            End If
            ' Set even when disposing is False, so a second call does nothing.
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
        End Sub
    End Class
End Namespace
