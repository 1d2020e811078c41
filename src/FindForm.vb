''' <summary>
''' A find-and-replace dialog that passes each search to the EditForm that owns it. Each button
''' reads the search text and option controls, casts Owner to EditForm, and calls FindString,
''' ReplaceString or ReplaceAll on it. Find and Replace show a message when the call returns False.
''' FindReplaceMethod decides which tab is selected and whether the replace controls are visible.
''' Load and Activated apply it, and switching tabs updates it.
''' </summary>
Friend Class FindForm
	Inherits System.Windows.Forms.Form
	
	''' <summary>
	''' Defaults to Find, so the replace controls stay hidden unless this is set to Replace before
	''' the form loads or activates.
	''' </summary>
	Friend FindReplaceMethod As FindAndReplaceMethods = FindAndReplaceMethods.Find
	
	Friend Enum FindAndReplaceMethods
		Find = 1
		Replace = 2
	End Enum
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		Me.Hide()
	End Sub
	
	Private Sub cmdFind_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdFind.Click
		' An empty search string does nothing and shows no message.
		If txtFindWhat.Text = "" Then Exit Sub
		
		' A missing owner gives Nothing and the click does nothing, but an owner of another form
		' type makes CType throw.
		Dim editor As EditForm = CType(Me.Owner, EditForm)
		If editor IsNot Nothing Then
			' The direction is the combo's selected index as a Short, so the first item, selected
			' on load, is sent as 0.
			If Not editor.FindString(txtFindWhat.Text, CShort(cboDirection.SelectedIndex), chkMatchCase.Checked, chkWholeWord.Checked, chkWrap.Checked) Then MsgBox("Search text is not found.", MsgBoxStyle.Information, My.Application.Info.ProductName)
		End If
	End Sub
	
	Private Sub cmdReplace_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdReplace.Click
		If txtFindWhat.Text = "" Then Exit Sub
		
		Dim editor As EditForm = CType(Me.Owner, EditForm)
		If editor IsNot Nothing Then
			If Not editor.ReplaceString(txtFindWhat.Text, txtReplaceWith.Text, CShort(cboDirection.SelectedIndex), chkMatchCase.Checked, chkWholeWord.Checked, chkWrap.Checked) Then MsgBox("Search text is not found.", MsgBoxStyle.Information, My.Application.Info.ProductName)
		End If
	End Sub
	
	Private Sub cmdReplaceAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdReplaceAll.Click
		If txtFindWhat.Text = "" Then Exit Sub
		
		Dim editor As EditForm = CType(Me.Owner, EditForm)
		If editor IsNot Nothing Then
			' Replace All takes no direction or wrap setting, and nothing is shown whatever it
			' returns.
			editor.ReplaceAll(txtFindWhat.Text, txtReplaceWith.Text, chkMatchCase.Checked, chkWholeWord.Checked)
		End If
	End Sub
	
	''' <summary>
	''' Runs on every activation, so the tab and the replace controls are reset to FindReplaceMethod
	''' each time the dialog regains focus.
	''' </summary>
	Private Sub FindForm_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
		If FindReplaceMethod = FindAndReplaceMethods.Find Then
			tabFindReplace.SelectedIndex = 0
			lblReplaceWith.Visible = False
			txtReplaceWith.Visible = False
			cmdReplace.Visible = False
			cmdReplaceAll.Visible = False
		Else
			tabFindReplace.SelectedIndex = 1
			lblReplaceWith.Visible = True
			txtReplaceWith.Visible = True
			cmdReplace.Visible = True
			cmdReplaceAll.Visible = True
		End If
		txtFindWhat.Focus()
	End Sub
	
	Private Sub FindForm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		cboDirection.SelectedIndex = 0
		' Picks the tab and its buttons now, since a display with no window manager never activates the form.
		FindForm_Activated(Me, eventArgs)
	End Sub
	
    ''' <summary>
    ''' Any tab other than tabFind counts as Replace. Storing the method here lets the next
    ''' activation restore the same tab.
    ''' </summary>
    Private Sub tabFindReplace_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tabFindReplace.SelectedIndexChanged
        If tabFindReplace.SelectedTab Is tabFind Then
            lblReplaceWith.Visible = False
            txtReplaceWith.Visible = False
            cmdReplace.Visible = False
            cmdReplaceAll.Visible = False
            FindReplaceMethod = FindAndReplaceMethods.Find
        Else
            lblReplaceWith.Visible = True
            txtReplaceWith.Visible = True
            cmdReplace.Visible = True
            cmdReplaceAll.Visible = True
            FindReplaceMethod = FindAndReplaceMethods.Replace
        End If
    End Sub

    ''' <summary>
    ''' Focus is set again here because a call to Focus made before the form is visible may not take
    ''' effect.
    ''' </summary>
    Private Sub FindForm_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
        txtFindWhat.Focus()
    End Sub
End Class
