' A dialog that collects an input folder, an output folder and report options, then hands a
' ConvertionSettings object to LauncherBulk to run a bulk conversion. IsAllowed is a shared gate
' that needs an active Excel workbook. On load the form localizes its captions, applies the skin
' and stores its window handle in LauncherBulk.handleId. WndProc listens for
' ConversionProgress.WM_STOP_BULK to cancel the shared LauncherBulk.cts token. The Activated
' handler reads LauncherBulk.tasks to decide whether the controls stay locked.
Imports System.Threading
Imports System.Windows.Forms
Imports DevExpress.LookAndFeel
Imports DevExpress.Skins
Imports DevExpress.Utils.Svg

Public Class BULKForm
	Dim settings As ConvertionSettings
	Public Shared productname As String = "ModelRisk"

	''' <summary>
	''' Returns True only when Globals.ExcelApplication has an active workbook; otherwise it shows a
	''' localized prompt that includes productname and returns False.
	''' </summary>
	Public Shared Function IsAllowed() As Boolean
		Dim allowed As Boolean
		Dim xlapp As Microsoft.Office.Interop.Excel.Application =
		Globals.ExcelApplication
		If xlapp.ActiveWorkbook Is Nothing Then
			MsgBox(Launcher.GetLocalization.Invoke("Open any existing Workbook to use " + productname + " Conversion Tools"))
			allowed = False
			Return allowed
		Else
			allowed = True
		End If
		Return allowed
	End Function

	Private Sub btnInput_Click(sender As Object, e As EventArgs) Handles btnInput.Click
		If BulkFolderDialog.ShowDialog() = DialogResult.OK Then
			tbInput.Text = BulkFolderDialog.SelectedPath
		End If
	End Sub

	Private Sub btnOutput_Click(sender As Object, e As EventArgs) Handles btnOutput.Click
		If BulkFolderDialog.ShowDialog() = DialogResult.OK Then
			tbOutput.Text = BulkFolderDialog.SelectedPath
		End If
	End Sub

	Private Sub convertBtn_Click(sender As Object, e As EventArgs) Handles convertBtn.Click
		' Both paths must be non-empty, and VB's And evaluates both sides. The controls are locked
		' before launching so that a second conversion cannot be started from this form.
		If tbOutput.Text <> "" And tbInput.Text <> "" Then
			convertBtn.Enabled = False
			btnInput.Enabled = False
			btnOutput.Enabled = False
			generateReportCheck.Enabled = False
			OutputReportToExcel.Enabled = False
			' A fresh settings object is built on every click, and all worksheets are always
			' converted whatever the checkboxes say.
			settings = New ConvertionSettings
			settings.setGenerateBulkReport(generateReportCheck.Checked)
			settings.setCreateWorkbook(OutputReportToExcel.Checked)
			settings.setReportName(Launcher.GetLocalization.Invoke("Conversion report"))
			settings.setConvertAllWorksheets(True)
			settings.setLogging(bulkConversionLogging.Checked)
			Dim bulkLauncher As LauncherBulk = New LauncherBulk(settings)
			' The raw text box paths are passed on unchecked; the change handlers below only
			' ensure they differ.
			bulkLauncher.LaunchConversion(tbInput.Text, tbOutput.Text)

		Else
			MessageBox.Show(Global.MRConv.Launcher.GetLocalization.Invoke("Please, Select folder paths"))
		End If
	End Sub

	Private Sub cancelBtn_Click(sender As Object, e As EventArgs) Handles cancelBtn.Click
		Me.Close()
	End Sub

	Private Sub BULKForm_Load(sender As Object, e As EventArgs) Handles Me.Load
		ChangeColorTheme()
		ConvertGroupBox.Text = Launcher.GetLocalization.Invoke("Convert")
		GroupBoxReport.Text = Launcher.GetLocalization.Invoke("Conversion report")
		InputLabel.Text = Launcher.GetLocalization.Invoke("Input directory:")
		OutputLabel.Text = Launcher.GetLocalization.Invoke("Output directory:")
		generateReportCheck.Text = Launcher.GetLocalization.Invoke("Show conversion report when finished")
		OutputReportToExcel.Text = Launcher.GetLocalization.Invoke("Output the conversion report to Excel")
		convertBtn.Text = Launcher.GetLocalization.Invoke("Convert")
		cancelBtn.Text = Launcher.GetLocalization.Invoke("Cancel")
		bulkConversionLogging.Text = Launcher.GetLocalization.Invoke("Diagnostic log")
		Me.Text = Launcher.GetLocalization.Invoke("@RISK Bulk Converter")
		If productname = "Archer Insight for Excel" Then
            Me.IconOptions.Image = My.Resources.LantarioReg_Archer
        Else
            Me.IconOptions.Image = My.Resources.modelriskW1
        End If
		' The handle is stored in shared state so that the conversion side can post WM_STOP_BULK
		' back to this window.
		LauncherBulk.handleId = Me.Handle
	End Sub

	Protected Overrides Sub WndProc(ByRef m As Message)
		Select Case m.Msg
			' A stop request cancels the shared token but re-enables only Convert; the folder
			' buttons and report checkboxes stay disabled. The message still goes on to the base
			' WndProc.
			Case ConversionProgress.WM_STOP_BULK
				LauncherBulk.cts.Cancel()
				convertBtn.Enabled = True
		End Select
		MyBase.WndProc(m)
	End Sub

    Sub ChangeColorTheme()
        UserLookAndFeel.Default.SetSkinStyle(SkinSvgPalette.Bezier.OfficeColorful)
		' Reads the colours of the default palette of the skin just applied.
		Dim colorsList As SvgColorNotifyList = CommonSkins.GetSkin(UserLookAndFeel.Default).SvgPalettes(Skin.DefaultSkinPaletteName).Colors
        Dim keypaintSvgColor As SvgColor = colorsList.FirstOrDefault(Function(x) x.Name = "Key Paint")
        ' Sets the "Key Paint" colour to RGB(43, 87, 154), then forces a look-and-feel change so
        ' existing controls repaint with it.
        keypaintSvgColor.Value = Color.FromArgb(43, 87, 154)
        LookAndFeelHelper.ForceDefaultLookAndFeelChanged()
    End Sub
    Private Sub BULKForm_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Only the first task is checked. If it ran to completion, the controls stay locked. If it
        ' is in any other state, the current enabled states are left as they are. If the list is
        ' empty, everything is unlocked.
        If LauncherBulk.tasks.Count > 0 Then
            If LauncherBulk.tasks(0).Status = TaskStatus.RanToCompletion Then
                convertBtn.Enabled = False
                btnInput.Enabled = False
                btnOutput.Enabled = False
                generateReportCheck.Enabled = False
                OutputReportToExcel.Enabled = False
            End If
        Else
            convertBtn.Enabled = True
            btnInput.Enabled = True
            btnOutput.Enabled = True
            generateReportCheck.Enabled = True
            OutputReportToExcel.Enabled = True
        End If
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As EventArgs) Handles btnHelp.Click
        Activate()
        Try
            Dim xlappHelp As Microsoft.Office.Interop.Excel.Application =
                Globals.ExcelApplication

            ' Runs a workbook macro with a relative help topic path, and any exception from the
            ' call shows the same "file not found" message.
            xlappHelp.Run("LantarioMRHelpLaunch", "Help_on_ModelRisk\AtRisk_Bulk_Conversion.htm")

        Catch ex As Exception
            MsgBox("Error: File not found")
        End Try
    End Sub


	Private Sub tbOutput_TextChanged(sender As Object, e As EventArgs) Handles tbOutput.TextChanged
		' When the two paths are equal and not empty, the field just edited is cleared.
		If tbInput.Text <> "" And tbInput.Text = tbOutput.Text Then
			MessageBox.Show("The source and output folder cannot be the same")
			tbOutput.Clear()
		End If
	End Sub

	Private Sub tbInput_TextChanged(sender As Object, e As EventArgs) Handles tbInput.TextChanged
		' This mirrors the output check, but here the input box is cleared. For example, choosing
		' the same folder for input as the existing output empties the input.
		If tbInput.Text <> "" And tbInput.Text = tbOutput.Text Then
			MessageBox.Show("The source and output folder cannot be the same")
			tbInput.Clear()
		End If
	End Sub


    End Class
