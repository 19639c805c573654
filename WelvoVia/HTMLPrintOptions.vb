' Dialog for editing the style options of a `PrintOptions` with a live HTML preview. On load, the
' combo is bound to `PrintOptions.Styles` and the preview is drawn. Choosing a style shows its
' colours and font. Clicking a colour panel or the font button opens a dialog, writes the choice
' into the selected `StyleOption` and redraws the preview.
Imports Infragistics.Win.UltraWinGrid

Public Class HTMLPrintOptions

	Dim PrintOptions As PrintOptions

	Public Sub New(ByVal PrintOptions As PrintOptions)

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		Me.PrintOptions = PrintOptions

		btnCancel.Visible = False

	End Sub

	Private Sub HTMLPrintOptions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

		Me.cboStyles.DataSource = Me.PrintOptions.Styles
		RefreshBrowser()

	End Sub

	Private Sub cboStyles_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboStyles.SelectedIndexChanged
		' Only displays the selected style's values; nothing is changed here.
		pnlBackColor.BackColor = CType(cboStyles.SelectedItem, StyleOption).BackColor
		pnlTextColor.BackColor = CType(cboStyles.SelectedItem, StyleOption).TextColor
		btnFont.Font = CType(cboStyles.SelectedItem, StyleOption).Font
	End Sub

	Private Sub pnlBackColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pnlBackColor.Click
		' The dialog opens on the current colour; cancelling leaves the style untouched.
		ColorDialog1.Color = CType(cboStyles.SelectedItem, StyleOption).BackColor

		If ColorDialog1.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
			' The change is written straight into the `StyleOption` held by `PrintOptions.Styles`,
			' so it takes effect with no separate apply step.
			CType(cboStyles.SelectedItem, StyleOption).BackColor = ColorDialog1.Color
			pnlBackColor.BackColor = ColorDialog1.Color
			RefreshBrowser()
		End If
	End Sub

	Private Sub pnlTextColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pnlTextColor.Click
		ColorDialog1.Color = CType(cboStyles.SelectedItem, StyleOption).TextColor

		If ColorDialog1.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
			CType(cboStyles.SelectedItem, StyleOption).TextColor = ColorDialog1.Color
			pnlTextColor.BackColor = ColorDialog1.Color
			RefreshBrowser()
		End If
	End Sub

	Private Sub btnFont_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFont.Click
		FontDialog1.Font = CType(cboStyles.SelectedItem, StyleOption).Font

		If FontDialog1.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
			' The button shows the chosen font as a preview of it.
			btnFont.Font = FontDialog1.Font
			CType(cboStyles.SelectedItem, StyleOption).Font = FontDialog1.Font

			RefreshBrowser()
		End If
	End Sub

	Private Sub RefreshBrowser()
		' Every style's definition goes into the preview, not just the selected one's.
		Dim Styles As New System.Text.StringBuilder

		For Each Style As StyleOption In Me.PrintOptions.Styles
			Styles.AppendLine(Style.GetStyleDefinition)
		Next

		Dim html = My.Resources.HTMLSample
		' Every "{Style}" marker in the sample resource is replaced with the joined definitions.
		html = html.Replace("{Style}", Styles.ToString)

		' Assigning `DocumentText` reloads the browser with the new markup.
		WebBrowser.DocumentText = html
	End Sub

End Class
