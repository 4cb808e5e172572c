<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReportAdvancedForm
    Inherits System.Windows.Forms.Form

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ReportAdvancedForm))
        Me.ListView_Errors = New System.Windows.Forms.ListView()
        Me.SuspendLayout()
        '
        'ListView_Errors
        '
        Me.ListView_Errors.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListView_Errors.FullRowSelect = True
        Me.ListView_Errors.GridLines = True
        Me.ListView_Errors.Location = New System.Drawing.Point(0, 0)
        Me.ListView_Errors.Name = "ListView_Errors"
        Me.ListView_Errors.Size = New System.Drawing.Size(1757, 567)
        Me.ListView_Errors.TabIndex = 0
        Me.ListView_Errors.UseCompatibleStateImageBehavior = False
        Me.ListView_Errors.View = System.Windows.Forms.View.Details
        '
        'ReportAdvancedForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(16.0!, 31.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1757, 567)
        Me.Controls.Add(Me.ListView_Errors)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "ReportAdvancedForm"
        Me.Text = "Named ranges errors"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ListView_Errors As ListView
End Class
