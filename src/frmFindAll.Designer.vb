<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFindAll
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFindAll))
        Me.lstItems = New System.Windows.Forms.ListBox()
        Me.cmdAdd = New System.Windows.Forms.Button()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.cmdClear = New System.Windows.Forms.Button()
        Me.cmdFind = New System.Windows.Forms.Button()
        Me.ColorDialog1 = New System.Windows.Forms.ColorDialog()
        Me.cmdColor = New System.Windows.Forms.Button()
        Me.lstFound = New System.Windows.Forms.ListBox()
        Me.cmdUndo = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btnMatch = New System.Windows.Forms.CheckBox()
        Me.btnCase = New System.Windows.Forms.CheckBox()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.SuspendLayout()
        '
        'lstItems
        '
        Me.lstItems.FormattingEnabled = True
        Me.lstItems.Location = New System.Drawing.Point(16, 26)
        Me.lstItems.Name = "lstItems"
        Me.lstItems.Size = New System.Drawing.Size(205, 277)
        Me.lstItems.TabIndex = 0
        '
        'cmdAdd
        '
        Me.cmdAdd.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdAdd.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAdd.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAdd.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdAdd.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAdd.ImageIndex = 9
        Me.cmdAdd.ImageList = Me.ImageList1
        Me.cmdAdd.Location = New System.Drawing.Point(322, 165)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.Size = New System.Drawing.Size(38, 38)
        Me.cmdAdd.TabIndex = 1
        Me.cmdAdd.UseVisualStyleBackColor = True
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "colors.png")
        Me.ImageList1.Images.SetKeyName(1, "undo.png")
        Me.ImageList1.Images.SetKeyName(2, "ok_button.png")
        Me.ImageList1.Images.SetKeyName(3, "application-find.png")
        Me.ImageList1.Images.SetKeyName(4, "close.png")
        Me.ImageList1.Images.SetKeyName(5, "remove_button.png")
        Me.ImageList1.Images.SetKeyName(6, "add_button.png")
        Me.ImageList1.Images.SetKeyName(7, "cancel.png")
        Me.ImageList1.Images.SetKeyName(8, "list-remove.png")
        Me.ImageList1.Images.SetKeyName(9, "list-add.png")
        Me.ImageList1.Images.SetKeyName(10, "stop.png")
        '
        'cmdClear
        '
        Me.cmdClear.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdClear.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdClear.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdClear.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdClear.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdClear.ImageIndex = 8
        Me.cmdClear.ImageList = Me.ImageList1
        Me.cmdClear.Location = New System.Drawing.Point(322, 114)
        Me.cmdClear.Name = "cmdClear"
        Me.cmdClear.Size = New System.Drawing.Size(38, 38)
        Me.cmdClear.TabIndex = 2
        Me.cmdClear.UseVisualStyleBackColor = True
        '
        'cmdFind
        '
        Me.cmdFind.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdFind.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdFind.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdFind.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdFind.ImageIndex = 3
        Me.cmdFind.ImageList = Me.ImageList1
        Me.cmdFind.Location = New System.Drawing.Point(322, 267)
        Me.cmdFind.Name = "cmdFind"
        Me.cmdFind.Size = New System.Drawing.Size(38, 38)
        Me.cmdFind.TabIndex = 3
        Me.cmdFind.UseVisualStyleBackColor = True
        '
        'cmdColor
        '
        Me.cmdColor.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdColor.FlatAppearance.BorderSize = 0
        Me.cmdColor.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdColor.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdColor.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdColor.ImageIndex = 0
        Me.cmdColor.ImageList = Me.ImageList1
        Me.cmdColor.Location = New System.Drawing.Point(322, 216)
        Me.cmdColor.Name = "cmdColor"
        Me.cmdColor.Size = New System.Drawing.Size(38, 38)
        Me.cmdColor.TabIndex = 1
        Me.cmdColor.UseVisualStyleBackColor = True
        '
        'lstFound
        '
        Me.lstFound.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstFound.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lstFound.FormattingEnabled = True
        Me.lstFound.Location = New System.Drawing.Point(227, 26)
        Me.lstFound.Name = "lstFound"
        Me.lstFound.Size = New System.Drawing.Size(89, 277)
        Me.lstFound.TabIndex = 0
        '
        'cmdUndo
        '
        Me.cmdUndo.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdUndo.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdUndo.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdUndo.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdUndo.ImageIndex = 1
        Me.cmdUndo.ImageList = Me.ImageList1
        Me.cmdUndo.Location = New System.Drawing.Point(322, 63)
        Me.cmdUndo.Name = "cmdUndo"
        Me.cmdUndo.Size = New System.Drawing.Size(38, 38)
        Me.cmdUndo.TabIndex = 1
        Me.cmdUndo.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdCancel.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLightLight
        Me.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdCancel.ImageIndex = 10
        Me.cmdCancel.ImageList = Me.ImageList1
        Me.cmdCancel.Location = New System.Drawing.Point(322, 12)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(38, 38)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(72, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Search Items:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(224, 9)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(68, 13)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Cell Address:"
        '
        'btnMatch
        '
        Me.btnMatch.AutoSize = True
        Me.btnMatch.Location = New System.Drawing.Point(131, 309)
        Me.btnMatch.Name = "btnMatch"
        Me.btnMatch.Size = New System.Drawing.Size(90, 17)
        Me.btnMatch.TabIndex = 7
        Me.btnMatch.Text = "Fuzzy Search"
        Me.btnMatch.UseVisualStyleBackColor = True
        '
        'btnCase
        '
        Me.btnCase.AutoSize = True
        Me.btnCase.Location = New System.Drawing.Point(16, 309)
        Me.btnCase.Name = "btnCase"
        Me.btnCase.Size = New System.Drawing.Size(96, 17)
        Me.btnCase.TabIndex = 7
        Me.btnCase.Text = "Case Sensitive"
        Me.btnCase.UseVisualStyleBackColor = True
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(16, 332)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(300, 14)
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.ProgressBar1.TabIndex = 8
        Me.ProgressBar1.Value = 1
        '
        'frmFindAll
        '
        Me.AcceptButton = Me.cmdFind
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(379, 358)
        Me.ControlBox = False
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.btnCase)
        Me.Controls.Add(Me.btnMatch)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmdFind)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdClear)
        Me.Controls.Add(Me.cmdColor)
        Me.Controls.Add(Me.cmdUndo)
        Me.Controls.Add(Me.cmdAdd)
        Me.Controls.Add(Me.lstFound)
        Me.Controls.Add(Me.lstItems)
        Me.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmFindAll"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.WindowsDefaultBounds
        Me.Text = "Find and Color..."
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lstItems As System.Windows.Forms.ListBox
    Friend WithEvents cmdAdd As System.Windows.Forms.Button
    Friend WithEvents cmdClear As System.Windows.Forms.Button
    Friend WithEvents cmdFind As System.Windows.Forms.Button
    Friend WithEvents ColorDialog1 As System.Windows.Forms.ColorDialog
    Friend WithEvents cmdColor As System.Windows.Forms.Button
    Friend WithEvents lstFound As System.Windows.Forms.ListBox
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents cmdUndo As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents btnMatch As System.Windows.Forms.CheckBox
    Friend WithEvents btnCase As System.Windows.Forms.CheckBox
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
End Class
