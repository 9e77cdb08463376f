Namespace App.Spreadsheets
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ExcelPathForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ExcelPathForm))
        Me.OkButton = New System.Windows.Forms.Button()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.PathLabel = New System.Windows.Forms.Label()
        Me.PathBox = New System.Windows.Forms.TextBox()
        Me.SheetNameBox = New System.Windows.Forms.TextBox()
        Me.SheetLabel = New System.Windows.Forms.Label()
        Me.CellBox = New System.Windows.Forms.TextBox()
        Me.CellLabel = New System.Windows.Forms.Label()
        Me.BrowseButton = New System.Windows.Forms.Button()
        Me.OpenFolderButton = New System.Windows.Forms.Button()
        Me.PreviewLabel = New System.Windows.Forms.Label()
        Me.CellValueBox = New System.Windows.Forms.TextBox()
        Me.Tips = New System.Windows.Forms.ToolTip(Me.components)
        Me.RelativePathCheck = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'OkButton
        '
        Me.OkButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OkButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OkButton.Location = New System.Drawing.Point(241, 359)
        Me.OkButton.Name = "cmdOK"
        Me.OkButton.Size = New System.Drawing.Size(130, 30)
        Me.OkButton.TabIndex = 0
        Me.OkButton.Text = "Select && OK"
        Me.OkButton.UseVisualStyleBackColor = True
        '
        'CancelButton
        '
        Me.CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton.Location = New System.Drawing.Point(389, 359)
        Me.CancelButton.Name = "cmdCancel"
        Me.CancelButton.Size = New System.Drawing.Size(130, 30)
        Me.CancelButton.TabIndex = 1
        Me.CancelButton.Text = "Cancel"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'PathLabel
        '
        Me.PathLabel.AutoSize = True
        Me.PathLabel.Location = New System.Drawing.Point(17, 15)
        Me.PathLabel.Name = "Label1"
        Me.PathLabel.Size = New System.Drawing.Size(106, 13)
        Me.PathLabel.TabIndex = 2
        Me.PathLabel.Text = "Excel file path in CAD:"
        '
        'PathBox
        '
        Me.PathBox.Location = New System.Drawing.Point(19, 36)
        Me.PathBox.Multiline = True
        Me.PathBox.Name = "txFilePath"
        Me.PathBox.ReadOnly = True
        Me.PathBox.Size = New System.Drawing.Size(500, 47)
        Me.PathBox.TabIndex = 3
        '
        'SheetNameBox
        '
        Me.SheetNameBox.Location = New System.Drawing.Point(20, 153)
        Me.SheetNameBox.Name = "txSheetName"
        Me.SheetNameBox.Size = New System.Drawing.Size(500, 20)
        Me.SheetNameBox.TabIndex = 5
        Me.SheetNameBox.Text = "1"
        '
        'SheetLabel
        '
        Me.SheetLabel.AutoSize = True
        Me.SheetLabel.Location = New System.Drawing.Point(17, 135)
        Me.SheetLabel.Name = "Label2"
        Me.SheetLabel.Size = New System.Drawing.Size(128, 13)
        Me.SheetLabel.TabIndex = 4
        Me.SheetLabel.Text = "Sheet name (case-sensitve):"
        '
        'CellBox
        '
        Me.CellBox.Location = New System.Drawing.Point(19, 230)
        Me.CellBox.Name = "txCell"
        Me.CellBox.Size = New System.Drawing.Size(500, 20)
        Me.CellBox.TabIndex = 7
        Me.CellBox.Text = "C14"
        '
        'CellLabel
        '
        Me.CellLabel.AutoSize = True
        Me.CellLabel.Location = New System.Drawing.Point(17, 212)
        Me.CellLabel.Name = "Label3"
        Me.CellLabel.Size = New System.Drawing.Size(103, 13)
        Me.CellLabel.TabIndex = 6
        Me.CellLabel.Text = "Cell (example, D3 or c4)"
        '
        'BrowseButton
        '
        Me.BrowseButton.Location = New System.Drawing.Point(389, 89)
        Me.BrowseButton.Name = "cmdBrowse"
        Me.BrowseButton.Size = New System.Drawing.Size(130, 30)
        Me.BrowseButton.TabIndex = 0
        Me.BrowseButton.Text = "Browse"
        Me.BrowseButton.UseVisualStyleBackColor = True
        '
        'OpenFolderButton
        '
        Me.OpenFolderButton.Location = New System.Drawing.Point(157, 89)
        Me.OpenFolderButton.Name = "cmdOpenFolder"
        Me.OpenFolderButton.Size = New System.Drawing.Size(214, 30)
        Me.OpenFolderButton.TabIndex = 8
        Me.OpenFolderButton.Text = "Open File Location"
        Me.OpenFolderButton.UseVisualStyleBackColor = True
        '
        'PreviewLabel
        '
        Me.PreviewLabel.AutoSize = True
        Me.PreviewLabel.Location = New System.Drawing.Point(17, 264)
        Me.PreviewLabel.Name = "lbPreview"
        Me.PreviewLabel.Size = New System.Drawing.Size(63, 13)
        Me.PreviewLabel.TabIndex = 6
        Me.PreviewLabel.Text = "Preview >>"
        '
        'CellValueBox
        '
        Me.CellValueBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CellValueBox.Location = New System.Drawing.Point(19, 282)
        Me.CellValueBox.Multiline = True
        Me.CellValueBox.Name = "txCellValue"
        Me.CellValueBox.ReadOnly = True
        Me.CellValueBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.CellValueBox.Size = New System.Drawing.Size(500, 68)
        Me.CellValueBox.TabIndex = 9
        '
        'RelativePathCheck
        '
        Me.RelativePathCheck.AutoSize = True
        Me.RelativePathCheck.Location = New System.Drawing.Point(20, 97)
        Me.RelativePathCheck.Name = "chRelativePath"
        Me.RelativePathCheck.Size = New System.Drawing.Size(90, 17)
        Me.RelativePathCheck.TabIndex = 10
        Me.RelativePathCheck.Text = "Relative Path"
        Me.RelativePathCheck.UseVisualStyleBackColor = True
        '
        'ExcelPathForm
        '
        Me.AcceptButton = Me.OkButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        MyBase.CancelButton = Me.CancelButton
        Me.ClientSize = New System.Drawing.Size(532, 401)
        Me.Controls.Add(Me.RelativePathCheck)
        Me.Controls.Add(Me.CellValueBox)
        Me.Controls.Add(Me.OpenFolderButton)
        Me.Controls.Add(Me.CellBox)
        Me.Controls.Add(Me.PreviewLabel)
        Me.Controls.Add(Me.CellLabel)
        Me.Controls.Add(Me.SheetNameBox)
        Me.Controls.Add(Me.SheetLabel)
        Me.Controls.Add(Me.PathBox)
        Me.Controls.Add(Me.PathLabel)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.BrowseButton)
        Me.Controls.Add(Me.OkButton)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(548, 800)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(548, 440)
        Me.Name = "ExcelPathForm"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.Text = "Select Excel file and Cell reference"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend Shadows WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents PathLabel As System.Windows.Forms.Label
    Friend WithEvents PathBox As System.Windows.Forms.TextBox
    Friend WithEvents SheetNameBox As System.Windows.Forms.TextBox
    Friend WithEvents SheetLabel As System.Windows.Forms.Label
    Friend WithEvents CellBox As System.Windows.Forms.TextBox
    Friend WithEvents CellLabel As System.Windows.Forms.Label
    Friend WithEvents BrowseButton As System.Windows.Forms.Button
    Friend WithEvents OpenFolderButton As System.Windows.Forms.Button
    Friend WithEvents PreviewLabel As System.Windows.Forms.Label
    Friend WithEvents CellValueBox As System.Windows.Forms.TextBox
    Friend WithEvents Tips As ToolTip
    Friend WithEvents RelativePathCheck As CheckBox
End Class
End Namespace
