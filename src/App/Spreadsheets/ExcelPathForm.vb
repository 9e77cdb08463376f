' Lets the user choose a workbook path, sheet name and cell for the LinkRecord in _link, shows a
' live preview of that cell, and on OK writes the choices back to _link and to user settings. On
' Load, setdefault fills the boxes from _link and falls back to saved settings. Browsing, editing
' or leaving the sheet and cell boxes all lead to PreviewFunction, which reads the range through
' DataStore.GetRange. Typing is delayed through the shared timer tm.
Imports System.IO
Imports OfficeOpenXml
Imports StringTables

Namespace App.Spreadsheets
Friend Class ExcelPathForm

    ''' <summary>
    ''' The caller must set this before the form loads, because setdefault reads it. OK writes the
    ''' results back into the same object.
    ''' </summary>
    Public _link As LinkRecord

    Private Sub ExcelPathForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        setdefault()
    End Sub

    Private Sub setdefault()
        ' This folder is the fallback base folder and the place where the default workbook file
        ' name is built.
        Dim currentFileDirection = IO.Path.GetDirectoryName(JTBW_AutoCAD.Commons1.ThisFileName(Nothing))
        If _link.BaseFolder = "" Then
            _link.BaseFolder = currentFileDirection
        End If
        If My.Settings.defaultExcelFile = "" Then
            My.Settings.defaultExcelFile = Path.Combine(currentFileDirection, StringTable.GetString66())
        End If
        ' An empty Workbook marks a new link. The path comes from the saved default with one
        ' fragment removed, and the window title is adjusted.
        If _link.Workbook = "" Then
            PathBox.Text = My.Settings.defaultExcelFile.Replace(StringTable.GetString65(), "")
            Me.Text = Me.Text.Replace(StringTable.GetString68(), StringTable.GetString67())
        Else
            PathBox.Text = _link.Workbook
        End If

        ' If this changes the checkbox state, CheckedChanged fires and PathBox is converted again.
        RelativePathCheck.Checked = AlviRio.FilePathTool.PathIsRelative(PathBox.Text)

        CellBox.Text = _link.CellRef
        ' The sheet name comes from the link first. If the link has neither sheet nor cell, the
        ' last-used sheet is used. A cell with no sheet leaves the sheet name blank.
        If _link.SheetName <> "" Then
            SheetNameBox.Text = _link.SheetName
        ElseIf CellBox.Text = "" Then
            SheetNameBox.Text = My.Settings.defaultSheet
        Else
            SheetNameBox.Text = ""
        End If
        If CellBox.Text = "" Then
            CellBox.Text = My.Settings.defaultCell
        End If
    End Sub

    Private Sub cmdOpenExcel_Click(sender As Object, e As EventArgs) Handles BrowseButton.Click
        Dim openFile = New OpenFileDialog
        openFile.ValidateNames = False
        openFile.Filter = "Excel file|*.xl*;*.xls;*.xlsx;*.xlsm|All|*.*"
        openFile.AddExtension = False
        If openFile.ShowDialog() = DialogResult.OK Then
            'update to textbox
            PathBox.Text = openFile.FileName
            ' Assigning PathBox does not raise CheckedChanged, so the handler is called directly
            ' to apply the current relative or absolute mode to the full path from the dialog.
            chRelativePath_CheckedChanged(RelativePathCheck, Nothing)
            'run preview function
            PreviewFunction()
        End If
    End Sub

    ''' <summary>
    ''' The values are stored without checking, and they also become the defaults for the next new
    ''' link.
    ''' </summary>
    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles OkButton.Click
        'save to the link record
        _link.Workbook = PathBox.Text
        _link.SheetName = SheetNameBox.Text
        _link.CellRef = CellBox.Text

        'save to the settings
        My.Settings.defaultSheet = SheetNameBox.Text
        My.Settings.defaultCell = CellBox.Text
        My.Settings.defaultExcelFile = PathBox.Text
        My.Settings.Save()
    End Sub

    Private Sub cmdOpenFolder_Click(sender As Object, e As EventArgs) Handles OpenFolderButton.Click
        If PathBox.Text.Trim <> "" Then
            Try
                ' A relative path is resolved against the link's folder, as the preview does.
                Dim fullPath As String = AlviRio.FilePathTool.FixPath2Abs(PathBox.Text, _link.BaseFolder)
                If IO.Directory.Exists(IO.Path.GetDirectoryName(fullPath)) Then
                    ' The explorer /select option opens the folder with the file highlighted. If
                    ' the folder is missing, nothing happens.
                    Process.Start(New ProcessStartInfo With {.FileName = "explorer", .Arguments = "/select,""" & fullPath & """"})
                End If
            Catch ex As Exception
                AlviRio.md_Commands.MessageboxShow(StringTable.GetString72() & ex.Message)
            End Try
        Else
            AlviRio.md_Commands.MessageboxShow(StringTable.GetString71())
        End If
    End Sub

    ''' <summary>
    ''' The timer exists only between the first edit and the preview that follows it.
    ''' </summary>
    Dim tm As Timer
    Private Sub txSheetName_TextChanged(sender As Object, e As EventArgs) Handles SheetNameBox.TextChanged, CellBox.TextChanged
        ' Only the first edit creates the timer, and later keystrokes do not restart it. So the
        ' preview runs about 200 ms after the first keystroke, using whatever has been typed by
        ' then.
        If tm Is Nothing Then
            tm = New Timer
            tm.Enabled = True
            tm.Interval = 200
            tm.Start()
            AddHandler tm.Tick, AddressOf PreviewFunction
        End If
    End Sub

    ''' <summary>
    ''' This is the Tick handler. It marshals to the UI thread if it is raised on another thread.
    ''' </summary>
    Private Sub PreviewFunction(sender As Object, e As EventArgs)
        If Me.InvokeRequired Then
            Me.Invoke(Sub()
                          PreviewFunction()
                      End Sub)
        Else
            PreviewFunction()
        End If
    End Sub
    Private Sub txCell_Validated(sender As Object, e As EventArgs) Handles SheetNameBox.Validated, CellBox.Validated
        PreviewFunction()
    End Sub

    ''' <summary>
    ''' Disposing the timer makes each delay fire once, and the next edit creates a new one.
    ''' </summary>
    Private Sub PreviewFunction()
        Try
            If tm IsNot Nothing Then
                tm.Dispose()
                tm = Nothing
            End If
        Catch
        End Try
        Dim result As String = ""
        ' A separate record keeps the preview from changing _link before OK.
        Dim getcell = New LinkRecord
        Dim Formula As String = ""

        getcell.BaseFolder = _link.BaseFolder
        getcell.Workbook = PathBox.Text
        getcell.SheetName = SheetNameBox.Text
        getcell.CellRef = CellBox.Text


        Dim rng As OfficeOpenXml.ExcelRange = Nothing
        Dim errMessage As String = ""
        Try
            ' GetRange reports problems through errMessage. Exceptions are swallowed, so a failure
            ' shows errMessage, which may be empty.
            rng = AlviRio.md_Commands.DataStore.GetRange(getcell, errMessage)
        Catch
        End Try
        If rng IsNot Nothing Then
            result = rng.Text
            Try
                Formula = rng.Formula
                ' A matching prefix is removed by dropping the first six characters.
                If Formula.StartsWith(StringTable.GetString74()) Then
                    Formula = Formula.Substring(6)
                End If
            Catch

            End Try
        Else
            result = errMessage
        End If

        PreviewLabel.Text = StringTable.GetString75()
        Tips.SetToolTip(PreviewLabel, "")


        CellValueBox.Text = result

        If Formula <> "" Then
            Dim fullFunc As String = Formula
            ' The formula is cut before the first separator. The first separator string is
            ' searched before the second.
            If Formula.Contains(StringTable.GetString76()) Or Formula.Contains(StringTable.GetString77()) Then
                Dim sep As Integer = Formula.IndexOf(StringTable.GetString76())
                If sep < 0 Then
                    sep = Formula.IndexOf(StringTable.GetString77())
                End If
                Formula = Formula.Substring(0, sep)
            End If
            ' For example, a 60-character formula is shown as its first 45 characters plus a
            ' suffix.
            If Formula.Length > 50 Then
                Formula = Formula.Substring(0, 45) & StringTable.GetString78()
            End If
            Formula = Formula.Replace(StringTable.GetString79(), StringTable.GetString80())

            PreviewLabel.Text &= StringTable.GetString81() & Formula
            ' The tooltip shows the full formula only when the label shows a changed version.
            If Formula <> fullFunc Then
                Tips.SetToolTip(PreviewLabel, fullFunc)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Relative paths are made against the folder of ThisFileName. The folder button resolves
    ''' against _link.BaseFolder, which matches this folder only if BaseFolder was empty at load.
    ''' </summary>
    Private Sub chRelativePath_CheckedChanged(sender As Object, e As EventArgs) Handles RelativePathCheck.CheckedChanged
        Dim refdb = JTBW_AutoCAD.Commons1.ThisFileName(Nothing)
        Dim refFile = IO.Path.GetDirectoryName(refdb)

        If RelativePathCheck.Checked Then
            ' current path should be relative
            PathBox.Text = AlviRio.FilePathTool.FixPath2Relative(PathBox.Text, refFile, AlviRio.FilePathTool.RelativePathFormat.Dot)
        Else
            'current Path should be full
            PathBox.Text = AlviRio.FilePathTool.FixPath2Abs(PathBox.Text, refFile)
        End If
    End Sub
End Class

End Namespace
