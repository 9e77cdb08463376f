Imports AlviRio
Imports AlviRio.FilePathTool
Imports OfficeOpenXml
Imports JTBW_AutoCAD
Imports StringTables

Namespace App.Spreadsheets
Friend Class ExcelSourcePanel

    Public Request As LinkRecord
    Private _timer As Timer

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
    End Sub


    Private Sub ExcelSourcePanel_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Request must be assigned before the panel loads.
        FirstPublishEntryForEditing()
    End Sub


    Public Sub SaveSettings(sender As Object, e As EventArgs)
        Request.Workbook = txFilePath.Text
        Request.SheetName = txSheetName.Text
    End Sub


    Private Sub FirstPublishEntryForEditing()
        Dim defaultPath As String = IO.Path.GetDirectoryName(Commons1.ThisFileName(Nothing))
        'Set the member form field 
        If Request.BaseFolder = StringTable.GetString14() Then Request.BaseFolder = defaultPath
        txFilePath.Text = Request.Workbook
        ' Setting Checked can raise CheckedChanged, which rewrites txFilePath through the path
        ' conversion.
        chRelativePath.Checked = PathIsRelative(txFilePath.Text)
        txSheetName.Text = Request.SheetName
        ' -----------------------------------------------------------------------------------
        UpdateDescriptionLabel()                ' A general procedure just to make the code tidy 
        ' -----------------------------------------------------------------------------------
        lbCurrentExcelFile.Text = txFilePath.Text
        lbCurrentWorksheet.Text = txSheetName.Text
        ' This must follow UpdateDescriptionLabel so the top label shows the check result for the
        ' stored setting.
        lbDesc1.Text = lbDesc2.Text
    End Sub


    Private Sub cmdBrowse_Click(sender As Object, e As EventArgs) Handles cmdBrowse.Click
        Dim ofDlg As New OpenFileDialog

        With ofDlg
            .ValidateNames = False
            .Filter = StringTable.GetString68()
            .AddExtension = False
            If .ShowDialog = DialogResult.OK Then
                txFilePath.Text = .FileName
                'Show the new file path name
                chRelativePath_CheckedChanged(chRelativePath, Nothing)
                'Update the content of lbDesc2
                UpdateDescriptionLabel()
            End If
        End With
    End Sub
    Private Sub txSheet_Validated(sender As Object, e As EventArgs) Handles txSheetName.Validated,
                                                                            txSheetName.TextChanged
        ' Each edit or focus loss restarts the 200 ms countdown, so the sheet check runs only once
        ' typing pauses.
        If _timer Is Nothing Then _timer = New Timer
        _timer.Stop()
        _timer.Enabled = True
        _timer.Interval = 200
        _timer.Start()
        AddHandler _timer.Tick, AddressOf DoTimer
    End Sub


    Private Sub DoTimer(sender As Object, e As EventArgs)
        'Make sure that UpdateDescriptionLabel runs on the form thread
        If InvokeRequired Then
            Invoke(New MethodInvoker(AddressOf UpdateDescriptionLabel))
        Else
            UpdateDescriptionLabel()
        End If
    End Sub


    ''' <summary>
    ''' Disposing the timer here cancels any pending check; the next edit creates a fresh timer.
    ''' </summary>
    Private Sub UpdateDescriptionLabel()
        'Stoppe den Timer 
        Try
            If _timer IsNot Nothing Then
                _timer.Dispose()
                _timer = Nothing
            End If
        Catch ex As Exception

        End Try

        'Prepare some objects
        Dim TmpObj As New LinkRecord      'A Temp object for testing the data validity
        With TmpObj
            .BaseFolder = Request.BaseFolder
            .Workbook = txFilePath.Text
            .SheetName = txSheetName.Text
            .CellRef = StringTable.GetString49()
        End With
        'Hole dir für das Ermitteln der Werte das Excel Worksheet (ExcelRange)
        Dim TmpRng As ExcelRange = Nothing
        Dim strUserInfo As String = StringTable.GetString14()
        Try
            ' The check runs on a temporary copy, so Request stays unchanged until SaveSettings;
            ' any exception counts as not found, with its message shown.
            TmpRng = md_Commands.DataStore.GetRange(TmpObj, strUserInfo)
        Catch ex As Exception
            strUserInfo = ex.Message
        End Try
        'Das Ergebnis zuweisen ... erfolgreich oder Fehlermeldung
        If TmpRng IsNot Nothing Then
            lbDesc2.Text = StringTable.GetString14()
        Else                                            'Can't find the excel workbook and/or sheet
            If TmpObj.SheetName = StringTable.GetString14() Then strUserInfo = StringTable.GetString171()
            ' Whatever text strUserInfo holds after the lookup becomes the error shown.
            lbDesc2.Text = strUserInfo
        End If
    End Sub


    Private Sub chRelativePath_CheckedChanged(sender As Object, e As EventArgs) Handles chRelativePath.CheckedChanged
        ' Relative paths are resolved against the folder of Commons1.ThisFileName.
        Dim fPath As String = IO.Path.GetDirectoryName(Commons1.ThisFileName(Nothing))
        'Make absolute path name or convert to relative path name
        If chRelativePath.Checked Then
            txFilePath.Text = FixPath2Relative(txFilePath.Text, fPath, RelativePathFormat.Dot)
        Else
            txFilePath.Text = FixPath2Abs(txFilePath.Text, fPath)
        End If
    End Sub

End Class
End Namespace
