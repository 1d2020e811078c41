''' <summary>
''' Builds a label and a text box at load for each parameter in StartUp.xrf.Parameters that has a
''' name. The rows are spaced RowHeight apart inside pnlParameters, and the window is sized to fit
''' them. The OK click writes each box's text back as the DefaultValue of its parameter, found
''' through the index kept in Tag. The parameters must therefore be filled before the form loads.
''' </summary>
Friend Class InputParametersForm
	Inherits System.Windows.Forms.Form
	
	Private Const RowHeight As Integer = 30
	
	Private Sub InputParametersForm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		Dim row As Integer = 0
		Dim lbl As System.Windows.Forms.Label
		Dim txt As System.Windows.Forms.TextBox
		
		' Entries with no name are unused; each textbox keeps its parameter index in Tag.
		For intIdx As Integer = 0 To StartUp.xrf.Parameters.Length - 1
			If StartUp.xrf.Parameters(intIdx).Name <> "" Then
				lbl = New System.Windows.Forms.Label
				lbl.AutoEllipsis = True
				' Labels sit 3 pixels below their boxes. Row 2 has its label at y 75 and its box
				' at y 72.
				lbl.Location = New System.Drawing.Point(12, 15 + row * RowHeight)
				lbl.Size = New System.Drawing.Size(150, 20)
				lbl.Text = If(StartUp.xrf.Parameters(intIdx).Title = "", StartUp.xrf.Parameters(intIdx).Name, StartUp.xrf.Parameters(intIdx).Title)
				txt = New System.Windows.Forms.TextBox
				txt.Location = New System.Drawing.Point(168, 12 + row * RowHeight)
				txt.Size = New System.Drawing.Size(224, 20)
				txt.Text = StartUp.xrf.Parameters(intIdx).DefaultValue
				txt.Tag = intIdx
				' Tab order follows the rows from top to bottom.
				txt.TabIndex = row
				pnlParameters.Controls.Add(lbl)
				pnlParameters.Controls.Add(txt)
				row = row + 1
			End If
		Next
		' The panel is docked at the top and the buttons anchored at the bottom, so they follow the height.
		pnlParameters.Height = 12 + row * RowHeight
		' Three rows give a panel 102 high and a client height of 147.
		Me.ClientSize = New System.Drawing.Size(Me.ClientSize.Width, pnlParameters.Height + 45)
	End Sub
	
	Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
		For Each ctl As System.Windows.Forms.Control In pnlParameters.Controls
			' Labels are skipped, and Tag gives back the Integer index.
			If TypeOf ctl Is System.Windows.Forms.TextBox Then StartUp.xrf.Parameters(CInt(ctl.Tag)).DefaultValue = ctl.Text
		Next
	End Sub
End Class
