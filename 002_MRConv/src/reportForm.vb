Imports DevExpress.LookAndFeel
Imports DevExpress.Skins
Imports DevExpress.Utils.Svg

''' <summary>
''' Shows a ReportModel's ReportItem list in a DevExpress grid. The constructor adds five fixed
''' columns whose FieldName values match ReportItem property names and binds the grid to the model's
''' list. Loading the form applies a color theme and picks the window icon, and closing it drops the
''' model reference.
''' </summary>
Public Class reportForm
    Dim reportModel As ReportModel
    Public Shared productname As String = "ModelRisk"
    Public Sub New(reportModel As ReportModel)
        InitializeComponent()
        Me.reportModel = reportModel
        ' Turns off automatic column creation. The columns added below bind by FieldName, so each
        ' must equal a ReportItem property name exactly, and their captions come from
        ' Launcher.GetLocalization.
        GridView1.OptionsBehavior.AutoPopulateColumns = False
        GridView1.PopulateColumns()
        Dim col As New DevExpress.XtraGrid.Columns.GridColumn
        col.FieldName = "worksheet"
        col.Name = "worksheet"
        col.Caption = Launcher.GetLocalization("Worksheet name")
        col.Visible = True
        GridView1.Columns.Add(col)
        col = New DevExpress.XtraGrid.Columns.GridColumn
        col.FieldName = "cell"
        col.Name = "cell"
        col.Caption = Launcher.GetLocalization("Cell location")
        col.Visible = True
        GridView1.Columns.Add(col)
        col = New DevExpress.XtraGrid.Columns.GridColumn
        col.FieldName = "oldformula"
        col.Name = "oldformula"
        col.Caption = Launcher.GetLocalization("Original")
        col.Visible = True
        GridView1.Columns.Add(col)
        col = New DevExpress.XtraGrid.Columns.GridColumn
        col.FieldName = "newformula"
        col.Name = "newformula"
        col.Caption = Launcher.GetLocalization("Converted")
        col.Visible = True
        GridView1.Columns.Add(col)
        col = New DevExpress.XtraGrid.Columns.GridColumn
        col.FieldName = "comment"
        col.Name = "comment"
        col.Caption = Launcher.GetLocalization("Conversion comments")
        col.Visible = True
        GridView1.Columns.Add(col)

        ' The grid gets the same list object the model holds, not a copy.
        GridControl1.DataSource = reportModel.getDataSource

        Me.Text = Launcher.GetLocalization("Conversion report")
    End Sub

    Private Sub reportForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        ChangeColorTheme()
        ' productname is Shared, so one value decides the icon for every instance of this form.
        If productname = "Archer Insight for Excel" Then
            IconOptions.Image = My.Resources.LantarioReg_Archer
        Else
            IconOptions.Image = My.Resources.modelriskW1
        End If
    End Sub

    Private Sub reportForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        reportModel = Nothing
    End Sub

    Public Sub ChangeColorTheme()
        ' Changes the application-wide default skin, so other forms that use the default look and
        ' feel change too.
        UserLookAndFeel.Default.SetSkinStyle(SkinSvgPalette.Bezier.OfficeColorful)
        Dim colors As SvgColorNotifyList = CommonSkins.GetSkin(UserLookAndFeel.Default).SvgPalettes(Skin.DefaultSkinPaletteName).Colors
        ' Recolors the palette entry named "Key Paint" to RGB 43, 87, 154, then forces the
        ' look-and-feel change through.
        colors.FirstOrDefault(Function(x) x.Name = "Key Paint").Value = Color.FromArgb(43, 87, 154)
        LookAndFeelHelper.ForceDefaultLookAndFeelChanged()
    End Sub
End Class
