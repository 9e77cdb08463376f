Namespace App.Spreadsheets
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ExcelSourcePanel
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.chRelativePath = New System.Windows.Forms.CheckBox()
        Me.txSheetName = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txFilePath = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmdBrowse = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lbCurrentExcelFile = New System.Windows.Forms.Label()
        Me.lbCurrentWorksheet = New System.Windows.Forms.Label()
        Me.lbDesc2 = New System.Windows.Forms.Label()
        Me.lbDesc1 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lbRowNumber = New System.Windows.Forms.Label()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'chRelativePath
        '
        Me.chRelativePath.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chRelativePath.AutoSize = True
        Me.chRelativePath.Location = New System.Drawing.Point(46, 172)
        Me.chRelativePath.Name = "chRelativePath"
        Me.chRelativePath.Size = New System.Drawing.Size(90, 17)
        Me.chRelativePath.TabIndex = 17
        Me.chRelativePath.Text = "Relative path"
        Me.chRelativePath.UseVisualStyleBackColor = True
        '
        'txSheetName
        '
        Me.txSheetName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txSheetName.Location = New System.Drawing.Point(182, 207)
        Me.txSheetName.Name = "txSheetName"
        Me.txSheetName.Size = New System.Drawing.Size(265, 20)
        Me.txSheetName.TabIndex = 15
        Me.txSheetName.Text = "Sheet1"
        '
        'Label2
        '
        Me.Label2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(43, 210)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(88, 13)
        Me.Label2.TabIndex = 14
        Me.Label2.Text = "Sheet name or #"
        '
        'txFilePath
        '
        Me.txFilePath.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txFilePath.Location = New System.Drawing.Point(45, 110)
        Me.txFilePath.Multiline = True
        Me.txFilePath.Name = "txFilePath"
        Me.txFilePath.ReadOnly = True
        Me.txFilePath.Size = New System.Drawing.Size(402, 48)
        Me.txFilePath.TabIndex = 13
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(43, 92)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(115, 13)
        Me.Label1.TabIndex = 12
        Me.Label1.Text = "Excel file/workbook"
        '
        'cmdBrowse
        '
        Me.cmdBrowse.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdBrowse.Location = New System.Drawing.Point(328, 164)
        Me.cmdBrowse.Name = "cmdBrowse"
        Me.cmdBrowse.Size = New System.Drawing.Size(119, 30)
        Me.cmdBrowse.TabIndex = 11
        Me.cmdBrowse.Text = "Browse..."
        Me.cmdBrowse.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(42, 18)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(89, 13)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = "Current setting"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(43, 42)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(72, 13)
        Me.Label4.TabIndex = 14
        Me.Label4.Text = "Excel file/path"
        '
        'lbCurrentExcelFile
        '
        Me.lbCurrentExcelFile.AutoSize = True
        Me.lbCurrentExcelFile.Location = New System.Drawing.Point(143, 18)
        Me.lbCurrentExcelFile.Name = "lbCurrentExcelFile"
        Me.lbCurrentExcelFile.Size = New System.Drawing.Size(89, 13)
        Me.lbCurrentExcelFile.TabIndex = 12
        Me.lbCurrentExcelFile.Text = "Current setting"
        '
        'lbCurrentWorksheet
        '
        Me.lbCurrentWorksheet.AutoSize = True
        Me.lbCurrentWorksheet.Location = New System.Drawing.Point(144, 42)
        Me.lbCurrentWorksheet.Name = "lbCurrentWorksheet"
        Me.lbCurrentWorksheet.Size = New System.Drawing.Size(72, 13)
        Me.lbCurrentWorksheet.TabIndex = 14
        Me.lbCurrentWorksheet.Text = "Excel file/path"
        '
        'lbDesc2
        '
        Me.lbDesc2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbDesc2.AutoSize = True
        Me.lbDesc2.ForeColor = System.Drawing.Color.Red
        Me.lbDesc2.Location = New System.Drawing.Point(43, 236)
        Me.lbDesc2.Name = "lbDesc2"
        Me.lbDesc2.Size = New System.Drawing.Size(16, 13)
        Me.lbDesc2.TabIndex = 14
        Me.lbDesc2.Text = "---"
        '
        'lbDesc1
        '
        Me.lbDesc1.AutoSize = True
        Me.lbDesc1.ForeColor = System.Drawing.Color.Red
        Me.lbDesc1.Location = New System.Drawing.Point(144, 70)
        Me.lbDesc1.Name = "lbDesc1"
        Me.lbDesc1.Size = New System.Drawing.Size(16, 13)
        Me.lbDesc1.TabIndex = 14
        Me.lbDesc1.Text = "---"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.Panel1.Controls.Add(Me.lbRowNumber)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(36, 266)
        Me.Panel1.TabIndex = 18
        '
        'lbRowNumber
        '
        Me.lbRowNumber.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbRowNumber.Location = New System.Drawing.Point(0, 0)
        Me.lbRowNumber.Name = "lbRowNumber"
        Me.lbRowNumber.Size = New System.Drawing.Size(36, 266)
        Me.lbRowNumber.TabIndex = 0
        Me.lbRowNumber.Text = "2"
        Me.lbRowNumber.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ExcelSourcePanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.chRelativePath)
        Me.Controls.Add(Me.txSheetName)
        Me.Controls.Add(Me.lbCurrentWorksheet)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.lbDesc1)
        Me.Controls.Add(Me.lbDesc2)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lbCurrentExcelFile)
        Me.Controls.Add(Me.txFilePath)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmdBrowse)
        Me.MaximumSize = New System.Drawing.Size(0, 266)
        Me.MinimumSize = New System.Drawing.Size(450, 266)
        Me.Name = "ExcelSourcePanel"
        Me.Size = New System.Drawing.Size(450, 266)
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents chRelativePath As CheckBox
    Friend WithEvents txSheetName As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents txFilePath As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents cmdBrowse As Button
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents lbCurrentExcelFile As Label
    Friend WithEvents lbCurrentWorksheet As Label
    Friend WithEvents lbDesc2 As Label
    Friend WithEvents lbDesc1 As Label
    Friend WithEvents Panel1 As Panel
    Friend WithEvents lbRowNumber As Label
End Class
End Namespace
