<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class BULKForm
    Inherits DevExpress.XtraEditors.XtraForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BULKForm))
		Me.cancelBtn = New System.Windows.Forms.Button()
		Me.BulkFolderDialog = New System.Windows.Forms.FolderBrowserDialog()
		Me.ConvertGroupBox = New DevExpress.XtraEditors.GroupControl()
		Me.btnOutput = New System.Windows.Forms.Button()
		Me.tbOutput = New System.Windows.Forms.TextBox()
		Me.btnInput = New System.Windows.Forms.Button()
		Me.tbInput = New System.Windows.Forms.TextBox()
		Me.OutputLabel = New System.Windows.Forms.Label()
		Me.InputLabel = New System.Windows.Forms.Label()
		Me.GroupBoxReport = New DevExpress.XtraEditors.GroupControl()
		Me.OutputReportToExcel = New System.Windows.Forms.CheckBox()
		Me.generateReportCheck = New System.Windows.Forms.CheckBox()
		Me.convertBtn = New System.Windows.Forms.Button()
		Me.btnHelp = New System.Windows.Forms.Button()
		Me.bulkConversionLogging = New System.Windows.Forms.CheckBox()
		CType(Me.ConvertGroupBox, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.ConvertGroupBox.SuspendLayout()
		CType(Me.GroupBoxReport, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.GroupBoxReport.SuspendLayout()
		Me.SuspendLayout()
		'
		'cancelBtn
		'
		Me.cancelBtn.BackColor = System.Drawing.Color.White
		Me.cancelBtn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
		Me.cancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.cancelBtn.FlatAppearance.BorderColor = System.Drawing.Color.DimGray
		Me.cancelBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.cancelBtn.Font = New System.Drawing.Font("Tahoma", 8.25!)
		Me.cancelBtn.Location = New System.Drawing.Point(531, 392)
		Me.cancelBtn.Margin = New System.Windows.Forms.Padding(4)
		Me.cancelBtn.Name = "cancelBtn"
		Me.cancelBtn.Size = New System.Drawing.Size(112, 34)
		Me.cancelBtn.TabIndex = 8
		Me.cancelBtn.Text = "Cancel"
		Me.cancelBtn.UseVisualStyleBackColor = False
		'
		'ConvertGroupBox
		'
		Me.ConvertGroupBox.Controls.Add(Me.btnOutput)
		Me.ConvertGroupBox.Controls.Add(Me.tbOutput)
		Me.ConvertGroupBox.Controls.Add(Me.btnInput)
		Me.ConvertGroupBox.Controls.Add(Me.tbInput)
		Me.ConvertGroupBox.Controls.Add(Me.OutputLabel)
		Me.ConvertGroupBox.Controls.Add(Me.InputLabel)
		Me.ConvertGroupBox.GroupStyle = CType(2, DevExpress.Utils.GroupStyle)
		Me.ConvertGroupBox.Location = New System.Drawing.Point(18, 18)
		Me.ConvertGroupBox.Margin = New System.Windows.Forms.Padding(4)
		Me.ConvertGroupBox.Name = "ConvertGroupBox"
		Me.ConvertGroupBox.Size = New System.Drawing.Size(626, 146)
		Me.ConvertGroupBox.TabIndex = 9
		Me.ConvertGroupBox.Text = "Convert"
		'
		'btnOutput
		'
		Me.btnOutput.BackColor = System.Drawing.Color.White
		Me.btnOutput.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.btnOutput.FlatAppearance.BorderColor = System.Drawing.Color.DimGray
		Me.btnOutput.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.btnOutput.Location = New System.Drawing.Point(560, 91)
		Me.btnOutput.Margin = New System.Windows.Forms.Padding(4)
		Me.btnOutput.Name = "btnOutput"
		Me.btnOutput.Size = New System.Drawing.Size(44, 31)
		Me.btnOutput.TabIndex = 17
		Me.btnOutput.Text = "..."
		Me.btnOutput.UseVisualStyleBackColor = False
		'
		'tbOutput
		'
		Me.tbOutput.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.tbOutput.Location = New System.Drawing.Point(208, 91)
		Me.tbOutput.Margin = New System.Windows.Forms.Padding(4)
		Me.tbOutput.Name = "tbOutput"
		Me.tbOutput.Size = New System.Drawing.Size(341, 27)
		Me.tbOutput.TabIndex = 14
		'
		'btnInput
		'
		Me.btnInput.BackColor = System.Drawing.Color.White
		Me.btnInput.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.btnInput.FlatAppearance.BorderColor = System.Drawing.Color.DimGray
		Me.btnInput.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.btnInput.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnInput.ImeMode = System.Windows.Forms.ImeMode.NoControl
		Me.btnInput.Location = New System.Drawing.Point(560, 39)
		Me.btnInput.Margin = New System.Windows.Forms.Padding(4)
		Me.btnInput.Name = "btnInput"
		Me.btnInput.Size = New System.Drawing.Size(44, 31)
		Me.btnInput.TabIndex = 16
		Me.btnInput.Text = "..."
		Me.btnInput.UseVisualStyleBackColor = True
		'
		'tbInput
		'
		Me.tbInput.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.tbInput.Location = New System.Drawing.Point(208, 39)
		Me.tbInput.Margin = New System.Windows.Forms.Padding(4)
		Me.tbInput.Name = "tbInput"
		Me.tbInput.Size = New System.Drawing.Size(341, 27)
		Me.tbInput.TabIndex = 12
		'
		'OutputLabel
		'
		Me.OutputLabel.AutoSize = True
		Me.OutputLabel.Font = New System.Drawing.Font("Tahoma", 8.25!)
		Me.OutputLabel.Location = New System.Drawing.Point(18, 95)
		Me.OutputLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.OutputLabel.Name = "OutputLabel"
		Me.OutputLabel.Size = New System.Drawing.Size(137, 21)
		Me.OutputLabel.TabIndex = 15
		Me.OutputLabel.Text = "Output directory:"
		'
		'InputLabel
		'
		Me.InputLabel.AutoSize = True
		Me.InputLabel.Font = New System.Drawing.Font("Tahoma", 8.25!)
		Me.InputLabel.Location = New System.Drawing.Point(18, 44)
		Me.InputLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.InputLabel.Name = "InputLabel"
		Me.InputLabel.Size = New System.Drawing.Size(125, 21)
		Me.InputLabel.TabIndex = 13
		Me.InputLabel.Text = "Input directory:"
		'
		'GroupBoxReport
		'
		Me.GroupBoxReport.Controls.Add(Me.OutputReportToExcel)
		Me.GroupBoxReport.Controls.Add(Me.generateReportCheck)
		Me.GroupBoxReport.GroupStyle = CType(2, DevExpress.Utils.GroupStyle)
		Me.GroupBoxReport.Location = New System.Drawing.Point(18, 190)
		Me.GroupBoxReport.Margin = New System.Windows.Forms.Padding(4)
		Me.GroupBoxReport.Name = "GroupBoxReport"
		Me.GroupBoxReport.Size = New System.Drawing.Size(626, 146)
		Me.GroupBoxReport.TabIndex = 10
		Me.GroupBoxReport.Text = "Conversion report"
		'
		'OutputReportToExcel
		'
		Me.OutputReportToExcel.AutoSize = True
		Me.OutputReportToExcel.Checked = True
		Me.OutputReportToExcel.CheckState = System.Windows.Forms.CheckState.Checked
		Me.OutputReportToExcel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.OutputReportToExcel.Location = New System.Drawing.Point(21, 95)
		Me.OutputReportToExcel.Margin = New System.Windows.Forms.Padding(4)
		Me.OutputReportToExcel.Name = "OutputReportToExcel"
		Me.OutputReportToExcel.Size = New System.Drawing.Size(295, 23)
		Me.OutputReportToExcel.TabIndex = 13
		Me.OutputReportToExcel.Text = "Output the conversion report to Excel"
		Me.OutputReportToExcel.UseVisualStyleBackColor = True
		'
		'generateReportCheck
		'
		Me.generateReportCheck.AutoSize = True
		Me.generateReportCheck.Checked = True
		Me.generateReportCheck.CheckState = System.Windows.Forms.CheckState.Checked
		Me.generateReportCheck.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.generateReportCheck.Location = New System.Drawing.Point(21, 53)
		Me.generateReportCheck.Margin = New System.Windows.Forms.Padding(4)
		Me.generateReportCheck.Name = "generateReportCheck"
		Me.generateReportCheck.Size = New System.Drawing.Size(301, 23)
		Me.generateReportCheck.TabIndex = 10
		Me.generateReportCheck.Text = "Show conversion report when finished"
		Me.generateReportCheck.UseVisualStyleBackColor = True
		'
		'convertBtn
		'
		Me.convertBtn.AccessibleName = "convertBtn"
		Me.convertBtn.BackColor = System.Drawing.Color.White
		Me.convertBtn.FlatAppearance.BorderColor = System.Drawing.SystemColors.ControlText
		Me.convertBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.convertBtn.Location = New System.Drawing.Point(375, 392)
		Me.convertBtn.Margin = New System.Windows.Forms.Padding(4)
		Me.convertBtn.Name = "convertBtn"
		Me.convertBtn.Size = New System.Drawing.Size(148, 34)
		Me.convertBtn.TabIndex = 12
		Me.convertBtn.Text = "Convert"
		Me.convertBtn.UseVisualStyleBackColor = False
		'
		'btnHelp
		'
		Me.btnHelp.BackColor = System.Drawing.Color.White
		Me.btnHelp.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
		Me.btnHelp.FlatAppearance.BorderColor = System.Drawing.Color.DimGray
		Me.btnHelp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.btnHelp.Location = New System.Drawing.Point(18, 392)
		Me.btnHelp.Margin = New System.Windows.Forms.Padding(4)
		Me.btnHelp.Name = "btnHelp"
		Me.btnHelp.Size = New System.Drawing.Size(112, 34)
		Me.btnHelp.TabIndex = 13
		Me.btnHelp.Text = "Help"
		Me.btnHelp.UseVisualStyleBackColor = False
		'
		'bulkConversionLogging
		'
		Me.bulkConversionLogging.AutoSize = True
		Me.bulkConversionLogging.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.bulkConversionLogging.Location = New System.Drawing.Point(39, 353)
		Me.bulkConversionLogging.Margin = New System.Windows.Forms.Padding(4)
		Me.bulkConversionLogging.Name = "bulkConversionLogging"
		Me.bulkConversionLogging.Size = New System.Drawing.Size(130, 23)
		Me.bulkConversionLogging.TabIndex = 14
		Me.bulkConversionLogging.Text = "Diagnostic log"
		Me.bulkConversionLogging.UseVisualStyleBackColor = True
		'
		'BULKForm
		'
		Me.Appearance.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Appearance.Options.UseForeColor = True
		Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 19.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(664, 446)
		Me.Controls.Add(Me.bulkConversionLogging)
		Me.Controls.Add(Me.btnHelp)
		Me.Controls.Add(Me.convertBtn)
		Me.Controls.Add(Me.GroupBoxReport)
		Me.Controls.Add(Me.ConvertGroupBox)
		Me.Controls.Add(Me.cancelBtn)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.IconOptions.Icon = CType(resources.GetObject("BULKForm.IconOptions.Icon"), System.Drawing.Icon)
		Me.IconOptions.Image = My.Resources.Resources.modelriskW1
		Me.Margin = New System.Windows.Forms.Padding(4)
		Me.MaximizeBox = False
		Me.Name = "BULKForm"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "@RISK Bulk Converter"
		CType(Me.ConvertGroupBox, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ConvertGroupBox.ResumeLayout(False)
		Me.ConvertGroupBox.PerformLayout()
		CType(Me.GroupBoxReport, System.ComponentModel.ISupportInitialize).EndInit()
		Me.GroupBoxReport.ResumeLayout(False)
		Me.GroupBoxReport.PerformLayout()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
    Friend WithEvents cancelBtn As System.Windows.Forms.Button
    Friend WithEvents BulkFolderDialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents ConvertGroupBox As DevExpress.XtraEditors.GroupControl
    Friend WithEvents btnOutput As System.Windows.Forms.Button
    Friend WithEvents tbOutput As System.Windows.Forms.TextBox
    Friend WithEvents btnInput As System.Windows.Forms.Button
    Friend WithEvents tbInput As System.Windows.Forms.TextBox
    Friend WithEvents OutputLabel As System.Windows.Forms.Label
    Friend WithEvents InputLabel As System.Windows.Forms.Label
    Friend WithEvents GroupBoxReport As DevExpress.XtraEditors.GroupControl
    Friend WithEvents generateReportCheck As System.Windows.Forms.CheckBox
    Friend WithEvents OutputReportToExcel As System.Windows.Forms.CheckBox
    Public WithEvents convertBtn As System.Windows.Forms.Button
    Friend WithEvents btnHelp As System.Windows.Forms.Button
    Friend WithEvents bulkConversionLogging As System.Windows.Forms.CheckBox
End Class
