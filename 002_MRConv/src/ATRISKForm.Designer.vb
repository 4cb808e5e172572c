<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ATRISKForm
    Inherits DevExpress.XtraEditors.XtraForm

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ATRISKForm))
        Me.cancelBtn = New System.Windows.Forms.Button()
        Me.convertBtn = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.GroupBox3 = New DevExpress.XtraEditors.GroupControl()
        Me.CBLabel = New System.Windows.Forms.Label()
        Me.AtRiskLabel = New System.Windows.Forms.Label()
        Me.AtRiskGroupBox = New DevExpress.XtraEditors.GroupControl()
        Me.allSheetsRadio = New System.Windows.Forms.RadioButton()
        Me.activeSheetRadio = New System.Windows.Forms.RadioButton()
        Me.CBGroupBox = New DevExpress.XtraEditors.GroupControl()
        Me.decisionVariablesCheck = New System.Windows.Forms.CheckBox()
        Me.forecastCheck = New System.Windows.Forms.CheckBox()
        Me.assumCheck = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New DevExpress.XtraEditors.GroupControl()
        Me.NewWorkbook = New System.Windows.Forms.RadioButton()
        Me.NewSheet = New System.Windows.Forms.RadioButton()
        Me.OutputReportToExcel = New System.Windows.Forms.CheckBox()
        Me.generateReportCheck = New System.Windows.Forms.CheckBox()
        Me.reportNameLbl = New System.Windows.Forms.Label()
        Me.reportNameTxt = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New DevExpress.XtraEditors.GroupControl()
        Me.RenameConvertedFile = New System.Windows.Forms.CheckBox()
        Me.RenameLabel = New System.Windows.Forms.Label()
        Me.NewName = New System.Windows.Forms.TextBox()
        Me.singleConversionLogging = New System.Windows.Forms.CheckBox()
        CType(Me.GroupBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        CType(Me.AtRiskGroupBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.AtRiskGroupBox.SuspendLayout()
        CType(Me.CBGroupBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.CBGroupBox.SuspendLayout()
        CType(Me.GroupBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        CType(Me.GroupBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cancelBtn
        '
        Me.cancelBtn.BackColor = System.Drawing.Color.White
        Me.cancelBtn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cancelBtn.FlatAppearance.BorderColor = System.Drawing.Color.DimGray
        Me.cancelBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cancelBtn.Location = New System.Drawing.Point(504, 765)
        Me.cancelBtn.Margin = New System.Windows.Forms.Padding(4)
        Me.cancelBtn.Name = "cancelBtn"
        Me.cancelBtn.Size = New System.Drawing.Size(112, 34)
        Me.cancelBtn.TabIndex = 4
        Me.cancelBtn.Text = "Cancel"
        Me.cancelBtn.UseVisualStyleBackColor = False
        '
        'convertBtn
        '
        Me.convertBtn.BackColor = System.Drawing.Color.White
        Me.convertBtn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.convertBtn.FlatAppearance.BorderColor = System.Drawing.Color.DimGray
        Me.convertBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.convertBtn.Location = New System.Drawing.Point(348, 765)
        Me.convertBtn.Margin = New System.Windows.Forms.Padding(4)
        Me.convertBtn.Name = "convertBtn"
        Me.convertBtn.Size = New System.Drawing.Size(148, 34)
        Me.convertBtn.TabIndex = 3
        Me.convertBtn.Text = "Convert"
        Me.convertBtn.UseVisualStyleBackColor = False
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.Color.White
        Me.Button1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button1.FlatAppearance.BorderColor = System.Drawing.Color.DimGray
        Me.Button1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button1.Location = New System.Drawing.Point(18, 765)
        Me.Button1.Margin = New System.Windows.Forms.Padding(4)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(112, 34)
        Me.Button1.TabIndex = 8
        Me.Button1.Text = "Help"
        Me.Button1.UseVisualStyleBackColor = False
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.CBLabel)
        Me.GroupBox3.Controls.Add(Me.AtRiskLabel)
        Me.GroupBox3.GroupStyle = DevExpress.Utils.GroupStyle.Title
        Me.GroupBox3.Location = New System.Drawing.Point(18, 18)
        Me.GroupBox3.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(598, 108)
        Me.GroupBox3.TabIndex = 11
        Me.GroupBox3.Text = "Important"
        '
        'CBLabel
        '
        Me.CBLabel.Location = New System.Drawing.Point(22, 53)
        Me.CBLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.CBLabel.Name = "CBLabel"
        Me.CBLabel.Size = New System.Drawing.Size(522, 38)
        Me.CBLabel.TabIndex = 3
        Me.CBLabel.Text = "It is necessary for Crystal Ball to be running to convert Crystal Ball-based " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "spreadsheets to ModelRisk"
        '
        'AtRiskLabel
        '
        Me.AtRiskLabel.Location = New System.Drawing.Point(22, 53)
        Me.AtRiskLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.AtRiskLabel.Name = "AtRiskLabel"
        Me.AtRiskLabel.Size = New System.Drawing.Size(477, 38)
        Me.AtRiskLabel.TabIndex = 2
        Me.AtRiskLabel.Text = "It is not necessary for @RISK to be running or installed to convert " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "@RISK-based spreadsheets to ModelRisk"
        '
        'AtRiskGroupBox
        '
        Me.AtRiskGroupBox.Controls.Add(Me.allSheetsRadio)
        Me.AtRiskGroupBox.Controls.Add(Me.activeSheetRadio)
        Me.AtRiskGroupBox.GroupStyle = DevExpress.Utils.GroupStyle.Title
        Me.AtRiskGroupBox.Location = New System.Drawing.Point(18, 134)
        Me.AtRiskGroupBox.Margin = New System.Windows.Forms.Padding(4)
        Me.AtRiskGroupBox.Name = "AtRiskGroupBox"
        Me.AtRiskGroupBox.Size = New System.Drawing.Size(598, 174)
        Me.AtRiskGroupBox.TabIndex = 12
        Me.AtRiskGroupBox.Text = "Convert"
        '
        'allSheetsRadio
        '
        Me.allSheetsRadio.AutoSize = True
        Me.allSheetsRadio.Checked = True
        Me.allSheetsRadio.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.allSheetsRadio.Location = New System.Drawing.Point(27, 91)
        Me.allSheetsRadio.Margin = New System.Windows.Forms.Padding(4)
        Me.allSheetsRadio.Name = "allSheetsRadio"
        Me.allSheetsRadio.Size = New System.Drawing.Size(265, 23)
        Me.allSheetsRadio.TabIndex = 6
        Me.allSheetsRadio.TabStop = True
        Me.allSheetsRadio.Text = "All sheets in the active workbook"
        Me.allSheetsRadio.UseVisualStyleBackColor = True
        '
        'activeSheetRadio
        '
        Me.activeSheetRadio.AutoSize = True
        Me.activeSheetRadio.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.activeSheetRadio.Location = New System.Drawing.Point(27, 57)
        Me.activeSheetRadio.Margin = New System.Windows.Forms.Padding(4)
        Me.activeSheetRadio.Name = "activeSheetRadio"
        Me.activeSheetRadio.Size = New System.Drawing.Size(214, 23)
        Me.activeSheetRadio.TabIndex = 5
        Me.activeSheetRadio.Text = "Only the active worksheet"
        Me.activeSheetRadio.UseVisualStyleBackColor = True
        '
        'CBGroupBox
        '
        Me.CBGroupBox.Controls.Add(Me.decisionVariablesCheck)
        Me.CBGroupBox.Controls.Add(Me.forecastCheck)
        Me.CBGroupBox.Controls.Add(Me.assumCheck)
        Me.CBGroupBox.GroupStyle = DevExpress.Utils.GroupStyle.Title
        Me.CBGroupBox.Location = New System.Drawing.Point(18, 134)
        Me.CBGroupBox.Margin = New System.Windows.Forms.Padding(4)
        Me.CBGroupBox.Name = "CBGroupBox"
        Me.CBGroupBox.Size = New System.Drawing.Size(598, 174)
        Me.CBGroupBox.TabIndex = 13
        Me.CBGroupBox.Text = "Model elements to convert"
        '
        'decisionVariablesCheck
        '
        Me.decisionVariablesCheck.AutoSize = True
        Me.decisionVariablesCheck.Checked = True
        Me.decisionVariablesCheck.CheckState = System.Windows.Forms.CheckState.Checked
        Me.decisionVariablesCheck.Location = New System.Drawing.Point(27, 124)
        Me.decisionVariablesCheck.Margin = New System.Windows.Forms.Padding(4)
        Me.decisionVariablesCheck.Name = "decisionVariablesCheck"
        Me.decisionVariablesCheck.Size = New System.Drawing.Size(219, 23)
        Me.decisionVariablesCheck.TabIndex = 1
        Me.decisionVariablesCheck.Text = "Convert decision variables"
        Me.decisionVariablesCheck.UseVisualStyleBackColor = True
        '
        'forecastCheck
        '
        Me.forecastCheck.AutoSize = True
        Me.forecastCheck.Checked = True
        Me.forecastCheck.CheckState = System.Windows.Forms.CheckState.Checked
        Me.forecastCheck.Location = New System.Drawing.Point(27, 91)
        Me.forecastCheck.Margin = New System.Windows.Forms.Padding(4)
        Me.forecastCheck.Name = "forecastCheck"
        Me.forecastCheck.Size = New System.Drawing.Size(157, 23)
        Me.forecastCheck.TabIndex = 2
        Me.forecastCheck.Text = "Convert forecasts"
        Me.forecastCheck.UseVisualStyleBackColor = True
        '
        'assumCheck
        '
        Me.assumCheck.AutoSize = True
        Me.assumCheck.Checked = True
        Me.assumCheck.CheckState = System.Windows.Forms.CheckState.Checked
        Me.assumCheck.Location = New System.Drawing.Point(27, 57)
        Me.assumCheck.Margin = New System.Windows.Forms.Padding(4)
        Me.assumCheck.Name = "assumCheck"
        Me.assumCheck.Size = New System.Drawing.Size(183, 23)
        Me.assumCheck.TabIndex = 3
        Me.assumCheck.Text = "Convert assumptions"
        Me.assumCheck.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.NewWorkbook)
        Me.GroupBox2.Controls.Add(Me.NewSheet)
        Me.GroupBox2.Controls.Add(Me.OutputReportToExcel)
        Me.GroupBox2.Controls.Add(Me.generateReportCheck)
        Me.GroupBox2.Controls.Add(Me.reportNameLbl)
        Me.GroupBox2.Controls.Add(Me.reportNameTxt)
        Me.GroupBox2.GroupStyle = DevExpress.Utils.GroupStyle.Title
        Me.GroupBox2.Location = New System.Drawing.Point(18, 317)
        Me.GroupBox2.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(598, 232)
        Me.GroupBox2.TabIndex = 14
        Me.GroupBox2.Text = "Conversion report"
        '
        'NewWorkbook
        '
        Me.NewWorkbook.AutoSize = True
        Me.NewWorkbook.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.NewWorkbook.Location = New System.Drawing.Point(192, 167)
        Me.NewWorkbook.Margin = New System.Windows.Forms.Padding(4)
        Me.NewWorkbook.Name = "NewWorkbook"
        Me.NewWorkbook.Size = New System.Drawing.Size(138, 23)
        Me.NewWorkbook.TabIndex = 14
        Me.NewWorkbook.Text = "New workbook"
        Me.NewWorkbook.UseVisualStyleBackColor = True
        '
        'NewSheet
        '
        Me.NewSheet.AutoSize = True
        Me.NewSheet.Checked = True
        Me.NewSheet.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.NewSheet.Location = New System.Drawing.Point(27, 168)
        Me.NewSheet.Margin = New System.Windows.Forms.Padding(4)
        Me.NewSheet.Name = "NewSheet"
        Me.NewSheet.Size = New System.Drawing.Size(105, 23)
        Me.NewSheet.TabIndex = 13
        Me.NewSheet.TabStop = True
        Me.NewSheet.Text = "New sheet"
        Me.NewSheet.UseVisualStyleBackColor = True
        '
        'OutputReportToExcel
        '
        Me.OutputReportToExcel.AutoSize = True
        Me.OutputReportToExcel.Checked = True
        Me.OutputReportToExcel.CheckState = System.Windows.Forms.CheckState.Checked
        Me.OutputReportToExcel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.OutputReportToExcel.Location = New System.Drawing.Point(27, 133)
        Me.OutputReportToExcel.Margin = New System.Windows.Forms.Padding(4)
        Me.OutputReportToExcel.Name = "OutputReportToExcel"
        Me.OutputReportToExcel.Size = New System.Drawing.Size(295, 23)
        Me.OutputReportToExcel.TabIndex = 12
        Me.OutputReportToExcel.Text = "Output the conversion report to Excel"
        Me.OutputReportToExcel.UseVisualStyleBackColor = True
        '
        'generateReportCheck
        '
        Me.generateReportCheck.AutoSize = True
        Me.generateReportCheck.Checked = True
        Me.generateReportCheck.CheckState = System.Windows.Forms.CheckState.Checked
        Me.generateReportCheck.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.generateReportCheck.Location = New System.Drawing.Point(27, 44)
        Me.generateReportCheck.Margin = New System.Windows.Forms.Padding(4)
        Me.generateReportCheck.Name = "generateReportCheck"
        Me.generateReportCheck.Size = New System.Drawing.Size(301, 23)
        Me.generateReportCheck.TabIndex = 9
        Me.generateReportCheck.Text = "Show conversion report when finished"
        Me.generateReportCheck.UseVisualStyleBackColor = True
        '
        'reportNameLbl
        '
        Me.reportNameLbl.AutoSize = True
        Me.reportNameLbl.Location = New System.Drawing.Point(22, 86)
        Me.reportNameLbl.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.reportNameLbl.Name = "reportNameLbl"
        Me.reportNameLbl.Size = New System.Drawing.Size(106, 19)
        Me.reportNameLbl.TabIndex = 10
        Me.reportNameLbl.Text = "Report name:"
        '
        'reportNameTxt
        '
        Me.reportNameTxt.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.reportNameTxt.Location = New System.Drawing.Point(192, 82)
        Me.reportNameTxt.Margin = New System.Windows.Forms.Padding(4)
        Me.reportNameTxt.Name = "reportNameTxt"
        Me.reportNameTxt.Size = New System.Drawing.Size(389, 27)
        Me.reportNameTxt.TabIndex = 11
        Me.reportNameTxt.Text = "Conversion report"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.RenameConvertedFile)
        Me.GroupBox1.Controls.Add(Me.RenameLabel)
        Me.GroupBox1.Controls.Add(Me.NewName)
        Me.GroupBox1.GroupStyle = DevExpress.Utils.GroupStyle.Title
        Me.GroupBox1.Location = New System.Drawing.Point(18, 558)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(598, 144)
        Me.GroupBox1.TabIndex = 15
        Me.GroupBox1.Text = "Rename file"
        '
        'RenameConvertedFile
        '
        Me.RenameConvertedFile.AutoSize = True
        Me.RenameConvertedFile.Checked = True
        Me.RenameConvertedFile.CheckState = System.Windows.Forms.CheckState.Checked
        Me.RenameConvertedFile.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.RenameConvertedFile.Location = New System.Drawing.Point(24, 48)
        Me.RenameConvertedFile.Margin = New System.Windows.Forms.Padding(4)
        Me.RenameConvertedFile.Name = "RenameConvertedFile"
        Me.RenameConvertedFile.Size = New System.Drawing.Size(214, 23)
        Me.RenameConvertedFile.TabIndex = 9
        Me.RenameConvertedFile.Text = "Rename the converted file"
        Me.RenameConvertedFile.UseVisualStyleBackColor = True
        '
        'RenameLabel
        '
        Me.RenameLabel.AutoSize = True
        Me.RenameLabel.Location = New System.Drawing.Point(20, 91)
        Me.RenameLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.RenameLabel.Name = "RenameLabel"
        Me.RenameLabel.Size = New System.Drawing.Size(90, 19)
        Me.RenameLabel.TabIndex = 10
        Me.RenameLabel.Text = "New name:"
        '
        'NewName
        '
        Me.NewName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.NewName.Location = New System.Drawing.Point(153, 86)
        Me.NewName.Margin = New System.Windows.Forms.Padding(4)
        Me.NewName.Name = "NewName"
        Me.NewName.Size = New System.Drawing.Size(425, 27)
        Me.NewName.TabIndex = 11
        '
        'singleConversionLogging
        '
        Me.singleConversionLogging.AutoSize = True
        Me.singleConversionLogging.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.singleConversionLogging.Location = New System.Drawing.Point(42, 725)
        Me.singleConversionLogging.Margin = New System.Windows.Forms.Padding(4)
        Me.singleConversionLogging.Name = "singleConversionLogging"
        Me.singleConversionLogging.Size = New System.Drawing.Size(130, 23)
        Me.singleConversionLogging.TabIndex = 12
        Me.singleConversionLogging.Text = "Diagnostic log"
        Me.singleConversionLogging.UseVisualStyleBackColor = True
        '
        'ATRISKForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 19.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(634, 821)
        Me.Controls.Add(Me.singleConversionLogging)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.AtRiskGroupBox)
        Me.Controls.Add(Me.CBGroupBox)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.cancelBtn)
        Me.Controls.Add(Me.convertBtn)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.IconOptions.Image = CType(resources.GetObject("ATRISKForm.IconOptions.Image"), System.Drawing.Image)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.Name = "ATRISKForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "@RISK Converter"
        CType(Me.GroupBox3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        CType(Me.AtRiskGroupBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.AtRiskGroupBox.ResumeLayout(False)
        Me.AtRiskGroupBox.PerformLayout()
        CType(Me.CBGroupBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.CBGroupBox.ResumeLayout(False)
        Me.CBGroupBox.PerformLayout()
        CType(Me.GroupBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.GroupBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cancelBtn As System.Windows.Forms.Button
    Friend WithEvents convertBtn As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents GroupBox3 As DevExpress.XtraEditors.GroupControl
    Friend WithEvents CBLabel As System.Windows.Forms.Label
    Friend WithEvents AtRiskLabel As System.Windows.Forms.Label
    Friend WithEvents AtRiskGroupBox As DevExpress.XtraEditors.GroupControl
    Friend WithEvents allSheetsRadio As System.Windows.Forms.RadioButton
    Friend WithEvents activeSheetRadio As System.Windows.Forms.RadioButton
    Friend WithEvents CBGroupBox As DevExpress.XtraEditors.GroupControl
    Friend WithEvents decisionVariablesCheck As System.Windows.Forms.CheckBox
    Friend WithEvents forecastCheck As System.Windows.Forms.CheckBox
    Friend WithEvents assumCheck As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox2 As DevExpress.XtraEditors.GroupControl
    Friend WithEvents NewWorkbook As System.Windows.Forms.RadioButton
    Friend WithEvents NewSheet As System.Windows.Forms.RadioButton
    Friend WithEvents OutputReportToExcel As System.Windows.Forms.CheckBox
    Friend WithEvents generateReportCheck As System.Windows.Forms.CheckBox
    Friend WithEvents reportNameLbl As System.Windows.Forms.Label
    Friend WithEvents reportNameTxt As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox1 As DevExpress.XtraEditors.GroupControl
    Friend WithEvents RenameConvertedFile As System.Windows.Forms.CheckBox
    Friend WithEvents RenameLabel As System.Windows.Forms.Label
    Friend WithEvents NewName As System.Windows.Forms.TextBox
    Friend WithEvents singleConversionLogging As System.Windows.Forms.CheckBox
End Class
