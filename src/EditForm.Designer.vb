<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EditForm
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
	Friend WithEvents txtEdit As System.Windows.Forms.RichTextBox
	Friend WithEvents mnuMain As System.Windows.Forms.MenuStrip
	Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuFileNew As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuFileOpen As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuFileSave As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuFileSaveAs As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuFileSep As System.Windows.Forms.ToolStripSeparator
	Friend WithEvents mnuFileExit As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuEdit As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuEditFind As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuEditReplace As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuRun As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents dlgOpen As System.Windows.Forms.OpenFileDialog
	Friend WithEvents dlgSave As System.Windows.Forms.SaveFileDialog
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.txtEdit = New System.Windows.Forms.RichTextBox()
        Me.mnuMain = New System.Windows.Forms.MenuStrip()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileSave = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileSaveAs = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileSep = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFileExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEditFind = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEditReplace = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRun = New System.Windows.Forms.ToolStripMenuItem()
        Me.dlgOpen = New System.Windows.Forms.OpenFileDialog()
        Me.dlgSave = New System.Windows.Forms.SaveFileDialog()
        Me.mnuMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtEdit
        '
        Me.txtEdit.AcceptsTab = True
        Me.txtEdit.DetectUrls = False
        Me.txtEdit.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtEdit.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtEdit.HideSelection = False
        Me.txtEdit.Location = New System.Drawing.Point(0, 24)
        Me.txtEdit.Name = "txtEdit"
        Me.txtEdit.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Both
        Me.txtEdit.Size = New System.Drawing.Size(784, 537)
        Me.txtEdit.TabIndex = 0
        Me.txtEdit.WordWrap = False
        '
        'mnuMain
        '
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuEdit, Me.mnuRun})
        Me.mnuMain.Location = New System.Drawing.Point(0, 0)
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.Size = New System.Drawing.Size(784, 24)
        Me.mnuMain.TabIndex = 1
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFileNew, Me.mnuFileOpen, Me.mnuFileSave, Me.mnuFileSaveAs, Me.mnuFileSep, Me.mnuFileExit})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Text = "&File"
        '
        'mnuFileNew
        '
        Me.mnuFileNew.Name = "mnuFileNew"
        Me.mnuFileNew.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.N), System.Windows.Forms.Keys)
        Me.mnuFileNew.Text = "&New"
        '
        'mnuFileOpen
        '
        Me.mnuFileOpen.Name = "mnuFileOpen"
        Me.mnuFileOpen.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
        Me.mnuFileOpen.Text = "&Open..."
        '
        'mnuFileSave
        '
        Me.mnuFileSave.Name = "mnuFileSave"
        Me.mnuFileSave.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.S), System.Windows.Forms.Keys)
        Me.mnuFileSave.Text = "&Save"
        '
        'mnuFileSaveAs
        '
        Me.mnuFileSaveAs.Name = "mnuFileSaveAs"
        Me.mnuFileSaveAs.Text = "Save &As..."
        '
        'mnuFileSep
        '
        Me.mnuFileSep.Name = "mnuFileSep"
        '
        'mnuFileExit
        '
        Me.mnuFileExit.Name = "mnuFileExit"
        Me.mnuFileExit.Text = "E&xit"
        '
        'mnuEdit
        '
        Me.mnuEdit.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEditFind, Me.mnuEditReplace})
        Me.mnuEdit.Name = "mnuEdit"
        Me.mnuEdit.Text = "&Edit"
        '
        'mnuEditFind
        '
        Me.mnuEditFind.Name = "mnuEditFind"
        Me.mnuEditFind.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.F), System.Windows.Forms.Keys)
        Me.mnuEditFind.Text = "&Find..."
        '
        'mnuEditReplace
        '
        Me.mnuEditReplace.Name = "mnuEditReplace"
        Me.mnuEditReplace.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.H), System.Windows.Forms.Keys)
        Me.mnuEditReplace.Text = "&Replace..."
        '
        'mnuRun
        '
        Me.mnuRun.Name = "mnuRun"
        Me.mnuRun.ShortcutKeys = System.Windows.Forms.Keys.F5
        Me.mnuRun.Text = "&Run"
        '
        'dlgOpen
        '
        Me.dlgOpen.DefaultExt = "xrf"
        Me.dlgOpen.Filter = "Report Files (*.xrf)|*.xrf|All Files (*.*)|*.*"
        Me.dlgOpen.Title = "Open Report"
        '
        'dlgSave
        '
        Me.dlgSave.DefaultExt = "xrf"
        Me.dlgSave.Filter = "Report Files (*.xrf)|*.xrf|All Files (*.*)|*.*"
        Me.dlgSave.Title = "Save Report As"
        '
        'EditForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 561)
        Me.Controls.Add(Me.txtEdit)
        Me.Controls.Add(Me.mnuMain)
        Me.MainMenuStrip = Me.mnuMain
        Me.Name = "EditForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.WindowsDefaultLocation
        Me.Text = "XLReportGen"
        Me.mnuMain.ResumeLayout(False)
        Me.mnuMain.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region 
End Class
