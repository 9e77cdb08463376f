Namespace App.Spreadsheets
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PageOrderDialog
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PageOrderDialog))
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.pnUcs = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(732, 12)
        Me.cmdCancel.Name = StringTables.StringTable.GetString39()
        Me.cmdCancel.Size = New System.Drawing.Size(130, 30)
        Me.cmdCancel.TabIndex = 3
        Me.cmdCancel.Text = StringTables.StringTable.GetString40()
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(584, 12)
        Me.cmdOK.Name = StringTables.StringTable.GetString37()
        Me.cmdOK.Size = New System.Drawing.Size(130, 30)
        Me.cmdOK.TabIndex = 2
        Me.cmdOK.Text = StringTables.StringTable.GetString38()
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'pnUcs
        '
        Me.pnUcs.AutoScroll = True
        Me.pnUcs.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.pnUcs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnUcs.Location = New System.Drawing.Point(0, 0)
        Me.pnUcs.Name = StringTables.StringTable.GetString82()
        Me.pnUcs.Size = New System.Drawing.Size(874, 606)
        Me.pnUcs.TabIndex = 4
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.cmdCancel)
        Me.Panel2.Controls.Add(Me.cmdOK)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel2.Location = New System.Drawing.Point(0, 606)
        Me.Panel2.Name = StringTables.StringTable.GetString83()
        Me.Panel2.Size = New System.Drawing.Size(874, 55)
        Me.Panel2.TabIndex = 5
        '
        'PageOrderDialog
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(874, 661)
        Me.Controls.Add(Me.pnUcs)
        Me.Controls.Add(Me.Panel2)
        Me.Icon = CType(resources.GetObject(StringTables.StringTable.GetString61()), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(550, 700)
        Me.Name = StringTables.StringTable.GetString84()
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = StringTables.StringTable.GetString85()
        Me.Panel2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents pnUcs As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
End Class
End Namespace
