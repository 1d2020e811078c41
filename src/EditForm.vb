Imports System.IO

''' <summary>
''' The report editor window. txtEdit holds the report text, and StartUp.xrf holds the file name and
''' the changed marks. Every file command reads these and resets them, and New, Open and closing all
''' pass through AskSave first.
''' </summary>
Friend Class EditForm
	Inherits System.Windows.Forms.Form
	
	''' <summary>
	''' The one Find/Replace window. ShowFindForm creates it on demand and reuses it until it is
	''' disposed.
	''' </summary>
	Private frmFind As FindForm
	
	Private Sub EditForm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		UpdateTitle()
	End Sub
	
	Private Sub EditForm_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
		' Cancelling keeps the window open. This happens when the user cancels the prompt, or when
		' the save fails or is cancelled.
		If Not AskSave() Then eventArgs.Cancel = True
	End Sub
	
	Private Sub txtEdit_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtEdit.TextChanged
		' Any change to txtEdit, whether typed or made by code, sets the text mark that AskSave
		' reads.
		If StartUp.xrf IsNot Nothing Then StartUp.xrf.XrfTextChanged = True
	End Sub
	
	Private Sub mnuFileNew_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFileNew.Click
		If Not AskSave() Then Exit Sub
		' Clear raises TextChanged and sets the text mark, so Initialize must come after it.
		txtEdit.Clear()
		txtEdit.ClearUndo()
		StartUp.xrf.XrfFileName = ""
		' Initialize also clears XrfHeadChanged and XrfTextChanged.
		StartUp.xrf.Initialize()
		UpdateTitle()
	End Sub
	
	Private Sub mnuFileOpen_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFileOpen.Click
		If Not AskSave() Then Exit Sub
		dlgOpen.FileName = ""
		If dlgOpen.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then OpenReport(dlgOpen.FileName)
	End Sub
	
	Private Sub mnuFileSave_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFileSave.Click
		SaveReport(False)
	End Sub
	
	Private Sub mnuFileSaveAs_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFileSaveAs.Click
		SaveReport(True)
	End Sub
	
	Private Sub mnuFileExit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFileExit.Click
		' FormClosing asks about unsaved changes.
		Me.Close()
	End Sub
	
	Private Sub mnuEditFind_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEditFind.Click
		ShowFindForm(Global.XLReportGen.FindForm.FindAndReplaceMethods.Find)
	End Sub
	
	Private Sub mnuEditReplace_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEditReplace.Click
		ShowFindForm(Global.XLReportGen.FindForm.FindAndReplaceMethods.Replace)
	End Sub
	
	Private Sub mnuRun_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuRun.Click
		' RunForm takes its owner as the EditForm whose text it runs.
		StartUp.frmRun = New RunForm
		StartUp.frmRun.ShowDialog(Me)
		' A form shown with ShowDialog is not disposed when it closes, so it is disposed here.
		StartUp.frmRun.Dispose()
	End Sub
	
	' Reads a report file into StartUp.xrf and txtEdit; False when it is not read.
	Friend Function OpenReport(ByVal fileName As String) As Boolean
		Dim sr As StreamReader
		' Kept so it can be restored if the file is not a report.
		Dim oldVersion As String = StartUp.xrf.Version
		Dim ok As Boolean
		
		Try
			sr = New StreamReader(fileName)
		Catch ex As Exception
			MsgBox("Failed to open the file """ & fileName & """." & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, My.Application.Info.ProductName)
			Return False
		End Try
		Try
			If Not StartUp.xrf.ReadFlag(sr) Then
				' ReadFlag resets Version even when the file is not a report.
				StartUp.xrf.Version = oldVersion
				MsgBox("The file """ & fileName & """ is not a report file.", MsgBoxStyle.Exclamation, My.Application.Info.ProductName)
				Return False
			End If
			ok = StartUp.xrf.ReadHead(sr)
			' ReadText runs even when the header read failed, and ok stays True only if both reads
			' succeed.
			ok = StartUp.xrf.ReadText(sr, txtEdit) And ok
		Finally
			' The file closes even when a read throws. The exception then reaches the caller with
			' none of the state below updated.
			sr.Close()
		End Try
		StartUp.xrf.XrfFileName = fileName
		' The marks are reset after the reads, since any change the reads make to txtEdit sets the
		' text mark. A partly read report is also treated as unchanged.
		StartUp.xrf.XrfHeadChanged = False
		StartUp.xrf.XrfTextChanged = False
		txtEdit.Select(0, 0)
		UpdateTitle()
		If Not ok Then MsgBox("The file """ & fileName & """ is not read completely.", MsgBoxStyle.Exclamation, My.Application.Info.ProductName)
		Return ok
	End Function
	
	' Writes the report to its file, asking for a name when it has none or saveAs is set.
	Private Function SaveReport(ByVal saveAs As Boolean) As Boolean
		Dim fileName As String = StartUp.xrf.XrfFileName
		Dim ok As Boolean = False
		
		' Both Save As and a report without a name open the dialog, prefilled with the current
		' name.
		If saveAs Or fileName = "" Then
			dlgSave.FileName = fileName
			' A cancel returns False, and AskSave passes that on, which abandons the pending New,
			' Open or close.
			If dlgSave.ShowDialog(Me) <> System.Windows.Forms.DialogResult.OK Then Return False
			fileName = dlgSave.FileName
		End If
		' Any exception while creating or writing the file leaves ok False. It is then reported by
		' the message below instead of being thrown.
		Try
			Dim sw As New StreamWriter(fileName)
			Try
				ok = StartUp.xrf.WriteAll(sw, txtEdit)
			Finally
				sw.Close()
			End Try
		Catch ex As Exception
		End Try
		If Not ok Then
			MsgBox("Failed to save the file """ & fileName & """.", MsgBoxStyle.Exclamation, My.Application.Info.ProductName)
			Return False
		End If
		' The name and marks change only after a successful write, so a failed Save As keeps the
		' old name.
		StartUp.xrf.XrfFileName = fileName
		StartUp.xrf.XrfHeadChanged = False
		StartUp.xrf.XrfTextChanged = False
		UpdateTitle()
		Return True
	End Function
	
	' True when the caller may go on: nothing to save, saved, or not to be saved.
	Private Function AskSave() As Boolean
		If Not (StartUp.xrf.XrfTextChanged Or StartUp.xrf.XrfHeadChanged) Then Return True
		Select Case MsgBox("The report """ & ReportName() & """ has changed." & vbNewLine & "Do you want to save the changes?", MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel, My.Application.Info.ProductName)
			Case MsgBoxResult.Yes
				Return SaveReport(False)
			Case MsgBoxResult.No
				Return True
			Case Else
				' Cancel, or closing the prompt, stops the caller.
				Return False
		End Select
	End Function
	
	Private Function ReportName() As String
		If StartUp.xrf.XrfFileName = "" Then Return "Untitled"
		Return Path.GetFileName(StartUp.xrf.XrfFileName)
	End Function
	
	Private Sub UpdateTitle()
		Me.Text = ReportName() & " - " & My.Application.Info.ProductName
	End Sub
	
	Private Sub ShowFindForm(ByVal method As FindForm.FindAndReplaceMethods)
		' A closed Find window is disposed, so a new one is made.
		If frmFind Is Nothing OrElse frmFind.IsDisposed Then frmFind = New FindForm
		frmFind.FindReplaceMethod = method
		' Only a selection within one line seeds the find text.
		If txtEdit.SelectionLength > 0 AndAlso txtEdit.SelectedText.IndexOf(vbLf) < 0 Then frmFind.txtFindWhat.Text = txtEdit.SelectedText
		If frmFind.Visible Then
			frmFind.Activate()
		Else
			frmFind.Show(Me)
		End If
		' FindForm also picks its tab when activated, which a window system without a window
		' manager never reports; the tab index is the enum value less one.
		frmFind.tabFindReplace.SelectedIndex = CInt(method) - 1
	End Sub
	
	' Direction 0 searches down from the end of the selection, 1 up from its start.
	Friend Function FindString(ByVal findText As String, ByVal direction As Short, ByVal matchCase As Boolean, ByVal wholeWord As Boolean, ByVal wrap As Boolean) As Boolean
		Dim up As Boolean = (direction = 1)
		Dim pos As Integer
		
		If up Then
			' Up searches find a match ending at or before the selection start. With wrap set, the
			' search retries from the end of the text.
			pos = SearchText(findText, txtEdit.SelectionStart, True, matchCase, wholeWord)
			If pos < 0 And wrap Then pos = SearchText(findText, txtEdit.Text.Length, True, matchCase, wholeWord)
		Else
			' Down searches start just past the selection, which skips the current match. For a
			' selection at 5 of length 3, the search starts at 8; with wrap set, it retries from
			' 0.
			pos = SearchText(findText, txtEdit.SelectionStart + txtEdit.SelectionLength, False, matchCase, wholeWord)
			If pos < 0 And wrap Then pos = SearchText(findText, 0, False, matchCase, wholeWord)
		End If
		If pos < 0 Then Return False
		txtEdit.Select(pos, findText.Length)
		txtEdit.ScrollToCaret()
		Return True
	End Function
	
	' Replaces the selection when it is the text searched for, then finds the next one.
	Friend Function ReplaceString(ByVal findText As String, ByVal replaceText As String, ByVal direction As Short, ByVal matchCase As Boolean, ByVal wholeWord As Boolean, ByVal wrap As Boolean) As Boolean
		Dim start As Integer = txtEdit.SelectionStart
		
		' Only a selection equal to findText is replaced, and wholeWord is not checked here.
		If String.Equals(txtEdit.SelectedText, findText, CompareMode(matchCase)) Then
			txtEdit.SelectedText = replaceText
			' The search goes on from either end of the replacement, never inside it.
			If direction = 1 Then
				txtEdit.Select(start, 0)
			Else
				' Example: "ab" at 10 replaced by "xyz" resumes a down search at 13, or an up
				' search at 10.
				txtEdit.Select(start + replaceText.Length, 0)
			End If
		End If
		Return FindString(findText, direction, matchCase, wholeWord, wrap)
	End Function
	
	Friend Sub ReplaceAll(ByVal findText As String, ByVal replaceText As String, ByVal matchCase As Boolean, ByVal wholeWord As Boolean)
		Dim pos As Integer = SearchText(findText, 0, False, matchCase, wholeWord)
		
		Do While pos >= 0
			txtEdit.Select(pos, findText.Length)
			txtEdit.SelectedText = replaceText
			' Resuming after the inserted text stops a replacement that contains findText from
			' matching again. Replacing "a" with "aa" in "aXa" gives "aaXa", resumes at 2, finds
			' 3, and ends with "aaXaa".
			pos = SearchText(findText, pos + replaceText.Length, False, matchCase, wholeWord)
		Loop
	End Sub
	
	' Position of findText in txtEdit, -1 when none. Down: the first match at or after start;
	' up: the last match ending at or before start.
	Private Function SearchText(ByVal findText As String, ByVal start As Integer, ByVal up As Boolean, ByVal matchCase As Boolean, ByVal wholeWord As Boolean) As Integer
		Dim text As String = txtEdit.Text
		Dim pos As Integer
		
		' Without this, an empty findText would match at every start, and ReplaceAll would never
		' finish.
		If findText = "" Then Return -1
		Do
			If up Then
				' The start is clamped to the text length. An up search with fewer characters
				' before start than findText has cannot match.
				If start > text.Length Then start = text.Length
				If start < findText.Length Then Return -1
				pos = text.LastIndexOf(findText, start - 1, start, CompareMode(matchCase))
			Else
				If start < 0 Then start = 0
				If start > text.Length Then Return -1
				pos = text.IndexOf(findText, start, CompareMode(matchCase))
			End If
			If pos < 0 Or Not wholeWord Then Return pos
			' Positions outside the text count as boundaries. Example: "cat" in "scat cat" is
			' found at 1, rejected because "s" precedes it, and then found at 5.
			If IsWordBoundary(text, pos - 1) And IsWordBoundary(text, pos + findText.Length) Then Return pos
			If up Then
				' Up, the next search ends one character before the rejected match ends, so only
				' earlier starts remain. Down, it resumes one past the rejected start.
				start = pos + findText.Length - 1
			Else
				start = pos + 1
			End If
		Loop
	End Function
	
	Private Shared Function IsWordBoundary(ByVal text As String, ByVal index As Integer) As Boolean
		' Letters, digits and underscore are word characters.
		If index < 0 Or index >= text.Length Then Return True
		Return Not (Char.IsLetterOrDigit(text(index)) Or text(index) = "_"c)
	End Function
	
	Private Shared Function CompareMode(ByVal matchCase As Boolean) As StringComparison
		If matchCase Then Return StringComparison.Ordinal
		Return StringComparison.OrdinalIgnoreCase
	End Function
End Class
