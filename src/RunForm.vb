''' <summary>
''' Drives one run of the report held in StartUp.xrf. Loading prepares the report and shows its
''' counters. Start may first collect input parameters, then runs the report against the owning
''' editor's text box. End asks for confirmation and then sets a cancel flag on the same shared
''' object. Closing may end the whole program. Buttons are enabled or disabled so that only the
''' actions valid in the current phase can be clicked.
''' </summary>
Friend Class RunForm
	Inherits System.Windows.Forms.Form
	
	Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
		Me.Close()
	End Sub
	
	Private Sub cmdEnd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdEnd.Click
		Dim result As Short
		
		' The second button (No) is the default, so pressing Enter keeps the report running; only
		' Yes sets IsCanceled.
		result = MsgBox("The report is not complete. Do you really want to stop running it?" & vbNewLine & "To stop running the report, click Yes. To continue running report, click No.", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Stop Running Report")
		If result = MsgBoxResult.Yes Then
			StartUp.xrf.IsCanceled = True
		End If
	End Sub
	
	Private Sub cmdStart_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdStart.Click
        Dim isCanceled As Boolean = False	'used to check return value from input parameters form
        ' The parameter dialog is shown only when the report has parameters; cancelling it skips
        ' the run and leaves the buttons unchanged.
        If StartUp.xrf.Parameters.Count() > 0 Then
            Dim inputForm As InputParametersForm = New InputParametersForm()
            If inputForm.ShowDialog() = System.Windows.Forms.DialogResult.Cancel Then
                isCanceled = True
            End If
        End If

        If Not isCanceled Then

            ' During the run only End is enabled, so the run cannot be restarted and the form
            ' cannot be closed from its buttons.
            cmdStart.Enabled = False
            cmdEnd.Enabled = True
            cmdClose.Enabled = False

            'Runs the selected report.
            StartUp.isVisibleReport = chkDispReport.Checked
            Dim expiration As Boolean = StartUp.isExpired
            ' With no owner form the run is skipped, but the status still becomes Done.
            Dim editor As EditForm = Me.Owner
            If Not editor Is Nothing Then
                StartUp.xrf.Run(Nothing, editor.txtEdit)
            End If
            '*****************************

            lblStatus.Text = "Done"

            ' Start stays disabled, so each showing of the form allows a single run; Enter now
            ' closes it.
            cmdEnd.Enabled = False
            cmdClose.Enabled = True
            Me.AcceptButton = cmdClose
        End If
	End Sub
	
	Private Sub frmRun_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        cmdStart.Enabled = True
        cmdEnd.Enabled = False

        ' The checkbox mirrors the shared flag, and Start writes the flag back.
        chkDispReport.Checked = StartUp.isVisibleReport

        '******************************
        StartUp.xrf.ReadyToRun()

        'Populates the run time information.
        lblStatus.Text = "Ready"
        ' "#,##0" groups thousands, so 12345 shows as 12,345.
        lblSQLsCount.Text = StartUp.xrf.SQLsCount.ToString("#,##0")
        lblErrorsCount.Text = StartUp.xrf.ErrorsCount.ToString("#,##0")
        lblFunctionNo.Text = ""
        lblRecordCnt.Text = 0
        '******************************
	End Sub
	
	Private Sub frmRun_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
		' When expired, closing writes the settings, shows the message, and End terminates the
		' application immediately.
		If StartUp.isExpired Then
			'Exits the expired version of the program.
			RegKey.SaveSettingValue(&H80000001, "SOFTWARE\VelneFen\" & My.Application.Info.ProductName & "\Install", "Date", Format(DateAdd(DateInterval.Day, -30, Now), "yyyy-MM-dd"))
			RegKey.SaveSettingValue(&H80000001, "SOFTWARE\VelneFen\" & My.Application.Info.ProductName & "\Options", "WindowState", 1)
			RegKey.SaveSettingValue(&H80000001, "SOFTWARE\VelneFen\" & My.Application.Info.ProductName & "\Options", "ShowTips", 1)
			MsgBox("The evaluation version of " & My.Application.Info.ProductName & " has expired. To continue using the software, you must purchase " & My.Application.Info.ProductName & ".", MsgBoxStyle.Information, My.Application.Info.ProductName)
			End
		End If
	End Sub
End Class
