<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class FindForm
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public WithEvents chkWrap As System.Windows.Forms.CheckBox
	Public WithEvents cboDirection As System.Windows.Forms.ComboBox
	Public WithEvents chkWholeWord As System.Windows.Forms.CheckBox
	Public WithEvents txtReplaceWith As System.Windows.Forms.TextBox
	Public WithEvents chkMatchCase As System.Windows.Forms.CheckBox
	Public WithEvents txtFindWhat As System.Windows.Forms.TextBox
	Public WithEvents lblDirection As System.Windows.Forms.Label
	Public WithEvents lblReplaceWith As System.Windows.Forms.Label
	Public WithEvents lblFindWhat As System.Windows.Forms.Label
	Public WithEvents pnlFindReplace As System.Windows.Forms.Panel
	Public WithEvents cmdReplaceAll As System.Windows.Forms.Button
	Public WithEvents cmdReplace As System.Windows.Forms.Button
	Public WithEvents cmdFind As System.Windows.Forms.Button
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.pnlFindReplace = New System.Windows.Forms.Panel()
        Me.cboDirection = New System.Windows.Forms.ComboBox()
        Me.chkWrap = New System.Windows.Forms.CheckBox()
        Me.chkWholeWord = New System.Windows.Forms.CheckBox()
        Me.txtReplaceWith = New System.Windows.Forms.TextBox()
        Me.chkMatchCase = New System.Windows.Forms.CheckBox()
        Me.txtFindWhat = New System.Windows.Forms.TextBox()
        Me.lblDirection = New System.Windows.Forms.Label()
        Me.lblReplaceWith = New System.Windows.Forms.Label()
        Me.lblFindWhat = New System.Windows.Forms.Label()
        Me.cmdReplaceAll = New System.Windows.Forms.Button()
        Me.cmdReplace = New System.Windows.Forms.Button()
        Me.cmdFind = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.tabFindReplace = New System.Windows.Forms.TabControl()
        Me.tabFind = New System.Windows.Forms.TabPage()
        Me.tabReplace = New System.Windows.Forms.TabPage()
        Me.pnlFindReplace.SuspendLayout()
        Me.tabFindReplace.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlFindReplace
        '
        Me.pnlFindReplace.BackColor = System.Drawing.SystemColors.Control
        Me.pnlFindReplace.Controls.Add(Me.cboDirection)
        Me.pnlFindReplace.Controls.Add(Me.chkWrap)
        Me.pnlFindReplace.Controls.Add(Me.chkWholeWord)
        Me.pnlFindReplace.Controls.Add(Me.txtReplaceWith)
        Me.pnlFindReplace.Controls.Add(Me.chkMatchCase)
        Me.pnlFindReplace.Controls.Add(Me.txtFindWhat)
        Me.pnlFindReplace.Controls.Add(Me.lblDirection)
        Me.pnlFindReplace.Controls.Add(Me.lblReplaceWith)
        Me.pnlFindReplace.Controls.Add(Me.lblFindWhat)
        Me.pnlFindReplace.Cursor = System.Windows.Forms.Cursors.Default
        Me.pnlFindReplace.ForeColor = System.Drawing.SystemColors.ControlText
        Me.pnlFindReplace.Location = New System.Drawing.Point(16, 35)
        Me.pnlFindReplace.Name = "pnlFindReplace"
        Me.pnlFindReplace.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.pnlFindReplace.Size = New System.Drawing.Size(393, 131)
        Me.pnlFindReplace.TabIndex = 1
        '
        'cboDirection
        '
        Me.cboDirection.BackColor = System.Drawing.SystemColors.Window
        Me.cboDirection.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboDirection.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDirection.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboDirection.Items.AddRange(New Object() {"Down", "Up"})
        Me.cboDirection.Location = New System.Drawing.Point(240, 78)
        Me.cboDirection.Name = "cboDirection"
        Me.cboDirection.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboDirection.Size = New System.Drawing.Size(105, 21)
        Me.cboDirection.TabIndex = 9
        '
        'chkWrap
        '
        Me.chkWrap.BackColor = System.Drawing.SystemColors.Control
        Me.chkWrap.Checked = True
        Me.chkWrap.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkWrap.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkWrap.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkWrap.Location = New System.Drawing.Point(176, 104)
        Me.chkWrap.Name = "chkWrap"
        Me.chkWrap.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkWrap.Size = New System.Drawing.Size(175, 17)
        Me.chkWrap.TabIndex = 10
        Me.chkWrap.Text = "Wrap at the &end of file"
        Me.chkWrap.UseVisualStyleBackColor = False
        '
        'chkWholeWord
        '
        Me.chkWholeWord.BackColor = System.Drawing.SystemColors.Control
        Me.chkWholeWord.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkWholeWord.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkWholeWord.Location = New System.Drawing.Point(16, 104)
        Me.chkWholeWord.Name = "chkWholeWord"
        Me.chkWholeWord.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkWholeWord.Size = New System.Drawing.Size(89, 18)
        Me.chkWholeWord.TabIndex = 7
        Me.chkWholeWord.Text = "Whole &Word"
        Me.chkWholeWord.UseVisualStyleBackColor = False
        '
        'txtReplaceWith
        '
        Me.txtReplaceWith.AcceptsReturn = True
        Me.txtReplaceWith.BackColor = System.Drawing.SystemColors.Window
        Me.txtReplaceWith.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtReplaceWith.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtReplaceWith.Location = New System.Drawing.Point(93, 43)
        Me.txtReplaceWith.MaxLength = 0
        Me.txtReplaceWith.Name = "txtReplaceWith"
        Me.txtReplaceWith.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtReplaceWith.Size = New System.Drawing.Size(284, 20)
        Me.txtReplaceWith.TabIndex = 5
        '
        'chkMatchCase
        '
        Me.chkMatchCase.BackColor = System.Drawing.SystemColors.Control
        Me.chkMatchCase.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkMatchCase.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkMatchCase.Location = New System.Drawing.Point(16, 78)
        Me.chkMatchCase.Name = "chkMatchCase"
        Me.chkMatchCase.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkMatchCase.Size = New System.Drawing.Size(89, 18)
        Me.chkMatchCase.TabIndex = 6
        Me.chkMatchCase.Text = "&Match Case"
        Me.chkMatchCase.UseVisualStyleBackColor = False
        '
        'txtFindWhat
        '
        Me.txtFindWhat.AcceptsReturn = True
        Me.txtFindWhat.BackColor = System.Drawing.SystemColors.Window
        Me.txtFindWhat.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtFindWhat.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtFindWhat.Location = New System.Drawing.Point(93, 9)
        Me.txtFindWhat.MaxLength = 0
        Me.txtFindWhat.Name = "txtFindWhat"
        Me.txtFindWhat.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtFindWhat.Size = New System.Drawing.Size(284, 20)
        Me.txtFindWhat.TabIndex = 3
        '
        'lblDirection
        '
        Me.lblDirection.BackColor = System.Drawing.Color.Transparent
        Me.lblDirection.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDirection.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDirection.Location = New System.Drawing.Point(176, 78)
        Me.lblDirection.Name = "lblDirection"
        Me.lblDirection.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblDirection.Size = New System.Drawing.Size(65, 27)
        Me.lblDirection.TabIndex = 8
        Me.lblDirection.Text = "&Direction:"
        '
        'lblReplaceWith
        '
        Me.lblReplaceWith.BackColor = System.Drawing.Color.Transparent
        Me.lblReplaceWith.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblReplaceWith.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblReplaceWith.Location = New System.Drawing.Point(8, 43)
        Me.lblReplaceWith.Name = "lblReplaceWith"
        Me.lblReplaceWith.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblReplaceWith.Size = New System.Drawing.Size(84, 27)
        Me.lblReplaceWith.TabIndex = 4
        Me.lblReplaceWith.Text = "Replace Wit&h:"
        '
        'lblFindWhat
        '
        Me.lblFindWhat.BackColor = System.Drawing.Color.Transparent
        Me.lblFindWhat.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblFindWhat.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblFindWhat.Location = New System.Drawing.Point(8, 9)
        Me.lblFindWhat.Name = "lblFindWhat"
        Me.lblFindWhat.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblFindWhat.Size = New System.Drawing.Size(84, 27)
        Me.lblFindWhat.TabIndex = 2
        Me.lblFindWhat.Text = "Fi&nd What:"
        '
        'cmdReplaceAll
        '
        Me.cmdReplaceAll.BackColor = System.Drawing.SystemColors.Control
        Me.cmdReplaceAll.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdReplaceAll.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdReplaceAll.Location = New System.Drawing.Point(424, 130)
        Me.cmdReplaceAll.Name = "cmdReplaceAll"
        Me.cmdReplaceAll.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdReplaceAll.Size = New System.Drawing.Size(81, 27)
        Me.cmdReplaceAll.TabIndex = 14
        Me.cmdReplaceAll.Text = "Replace &All"
        Me.cmdReplaceAll.UseVisualStyleBackColor = False
        '
        'cmdReplace
        '
        Me.cmdReplace.BackColor = System.Drawing.SystemColors.Control
        Me.cmdReplace.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdReplace.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdReplace.Location = New System.Drawing.Point(424, 95)
        Me.cmdReplace.Name = "cmdReplace"
        Me.cmdReplace.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdReplace.Size = New System.Drawing.Size(81, 27)
        Me.cmdReplace.TabIndex = 13
        Me.cmdReplace.Text = "&Replace"
        Me.cmdReplace.UseVisualStyleBackColor = False
        '
        'cmdFind
        '
        Me.cmdFind.BackColor = System.Drawing.SystemColors.Control
        Me.cmdFind.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdFind.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdFind.Location = New System.Drawing.Point(424, 26)
        Me.cmdFind.Name = "cmdFind"
        Me.cmdFind.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdFind.Size = New System.Drawing.Size(81, 27)
        Me.cmdFind.TabIndex = 11
        Me.cmdFind.Text = "&Find Next"
        Me.cmdFind.UseVisualStyleBackColor = False
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(424, 61)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(81, 27)
        Me.cmdCancel.TabIndex = 12
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'tabFindReplace
        '
        Me.tabFindReplace.Controls.Add(Me.tabFind)
        Me.tabFindReplace.Controls.Add(Me.tabReplace)
        Me.tabFindReplace.Location = New System.Drawing.Point(8, 9)
        Me.tabFindReplace.Name = "tabFindReplace"
        Me.tabFindReplace.Padding = New System.Drawing.Point(0, 0)
        Me.tabFindReplace.SelectedIndex = 0
        Me.tabFindReplace.Size = New System.Drawing.Size(409, 166)
        Me.tabFindReplace.TabIndex = 0
        '
        'tabFind
        '
        Me.tabFind.Location = New System.Drawing.Point(4, 22)
        Me.tabFind.Name = "tabFind"
        Me.tabFind.Padding = New System.Windows.Forms.Padding(3)
        Me.tabFind.Size = New System.Drawing.Size(401, 140)
        Me.tabFind.TabIndex = 0
        Me.tabFind.Text = "Find"
        Me.tabFind.UseVisualStyleBackColor = True
        '
        'tabReplace
        '
        Me.tabReplace.Location = New System.Drawing.Point(4, 22)
        Me.tabReplace.Name = "tabReplace"
        Me.tabReplace.Padding = New System.Windows.Forms.Padding(3)
        Me.tabReplace.Size = New System.Drawing.Size(401, 140)
        Me.tabReplace.TabIndex = 1
        Me.tabReplace.Text = "Replace"
        Me.tabReplace.UseVisualStyleBackColor = True
        '
        'FindForm
        '
        Me.AcceptButton = Me.cmdFind
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(514, 183)
        Me.Controls.Add(Me.pnlFindReplace)
        Me.Controls.Add(Me.cmdReplaceAll)
        Me.Controls.Add(Me.cmdReplace)
        Me.Controls.Add(Me.cmdFind)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.tabFindReplace)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Location = New System.Drawing.Point(3, 29)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FindForm"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Find and Replace"
        Me.TopMost = True
        Me.pnlFindReplace.ResumeLayout(False)
        Me.pnlFindReplace.PerformLayout()
        Me.tabFindReplace.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tabFindReplace As System.Windows.Forms.TabControl
    Friend WithEvents tabFind As System.Windows.Forms.TabPage
    Friend WithEvents tabReplace As System.Windows.Forms.TabPage
#End Region 
End Class
