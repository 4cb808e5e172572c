<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ReportBulkForm
    Inherits DevExpress.XtraEditors.XtraForm

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim GridLevelNode1 As DevExpress.XtraGrid.GridLevelNode = New DevExpress.XtraGrid.GridLevelNode()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ReportBulkForm))
        Me.BulkSubGV = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.worksheet = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.cell = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.oldformula = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.newformula = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.comment = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.BulkGridControl = New DevExpress.XtraGrid.GridControl()
        Me.BulkGV = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.WorkbookName = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.Percent = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.lastDate = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.Result = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.RepositoryItemTextEdit1 = New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.TreeListFolders = New DevExpress.XtraTreeList.TreeList()
        Me.folder = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.folderPath = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.ImageCollection1 = New DevExpress.Utils.ImageCollection(Me.components)
        Me.XtraTabControlResults = New DevExpress.XtraTab.XtraTabControl()
        Me.XtraTabPageOutput = New DevExpress.XtraTab.XtraTabPage()
        Me.XtraTabPageResults = New DevExpress.XtraTab.XtraTabPage()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.GridControlResults = New DevExpress.XtraGrid.GridControl()
        Me.ResultsGV = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.SplitContainer3 = New System.Windows.Forms.SplitContainer()
        Me.ChartControlResult = New DevExpress.XtraCharts.ChartControl()
        Me.ChartControlComments = New DevExpress.XtraCharts.ChartControl()
        CType(Me.BulkSubGV, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BulkGridControl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BulkGV, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemTextEdit1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.TreeListFolders, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ImageCollection1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.XtraTabControlResults, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.XtraTabControlResults.SuspendLayout()
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        CType(Me.GridControlResults, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ResultsGV, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SplitContainer3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer3.Panel1.SuspendLayout()
        Me.SplitContainer3.Panel2.SuspendLayout()
        Me.SplitContainer3.SuspendLayout()
        CType(Me.ChartControlResult, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ChartControlComments, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BulkSubGV
        '
        Me.BulkSubGV.Columns.AddRange(New DevExpress.XtraGrid.Columns.GridColumn() {Me.worksheet, Me.cell, Me.oldformula, Me.newformula, Me.comment})
        Me.BulkSubGV.DetailHeight = 512
        Me.BulkSubGV.GridControl = Me.BulkGridControl
        Me.BulkSubGV.Name = "BulkSubGV"
        Me.BulkSubGV.OptionsView.ShowGroupPanel = False
        '
        'worksheet
        '
        Me.worksheet.Caption = "Worksheet name"
        Me.worksheet.FieldName = "worksheet"
        Me.worksheet.MinWidth = 30
        Me.worksheet.Name = "worksheet"
        Me.worksheet.OptionsColumn.AllowEdit = False
        Me.worksheet.OptionsColumn.AllowGroup = DevExpress.Utils.DefaultBoolean.False
        Me.worksheet.OptionsColumn.AllowSort = DevExpress.Utils.DefaultBoolean.True
        Me.worksheet.OptionsColumn.ReadOnly = True
        Me.worksheet.Visible = True
        Me.worksheet.VisibleIndex = 0
        Me.worksheet.Width = 127
        '
        'cell
        '
        Me.cell.Caption = "Cell location"
        Me.cell.FieldName = "cell"
        Me.cell.MaxWidth = 150
        Me.cell.MinWidth = 30
        Me.cell.Name = "cell"
        Me.cell.OptionsColumn.AllowEdit = False
        Me.cell.OptionsColumn.AllowSort = DevExpress.Utils.DefaultBoolean.True
        Me.cell.OptionsColumn.ReadOnly = True
        Me.cell.Visible = True
        Me.cell.VisibleIndex = 1
        Me.cell.Width = 93
        '
        'oldformula
        '
        Me.oldformula.Caption = "Original"
        Me.oldformula.FieldName = "oldformula"
        Me.oldformula.MinWidth = 30
        Me.oldformula.Name = "oldformula"
        Me.oldformula.OptionsColumn.AllowEdit = False
        Me.oldformula.OptionsColumn.AllowSort = DevExpress.Utils.DefaultBoolean.True
        Me.oldformula.OptionsColumn.ReadOnly = True
        Me.oldformula.Visible = True
        Me.oldformula.VisibleIndex = 2
        Me.oldformula.Width = 261
        '
        'newformula
        '
        Me.newformula.Caption = "Converted"
        Me.newformula.FieldName = "newformula"
        Me.newformula.MinWidth = 30
        Me.newformula.Name = "newformula"
        Me.newformula.OptionsColumn.AllowEdit = False
        Me.newformula.OptionsColumn.AllowSort = DevExpress.Utils.DefaultBoolean.True
        Me.newformula.OptionsColumn.ReadOnly = True
        Me.newformula.Visible = True
        Me.newformula.VisibleIndex = 3
        Me.newformula.Width = 261
        '
        'comment
        '
        Me.comment.Caption = "Conversion comments"
        Me.comment.FieldName = "comment"
        Me.comment.MinWidth = 30
        Me.comment.Name = "comment"
        Me.comment.OptionsColumn.AllowEdit = False
        Me.comment.OptionsColumn.AllowSort = DevExpress.Utils.DefaultBoolean.True
        Me.comment.OptionsColumn.ReadOnly = True
        Me.comment.Visible = True
        Me.comment.VisibleIndex = 4
        Me.comment.Width = 285
        '
        'BulkGridControl
        '
        Me.BulkGridControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BulkGridControl.EmbeddedNavigator.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        GridLevelNode1.LevelTemplate = Me.BulkSubGV
        GridLevelNode1.RelationName = "converted"
        Me.BulkGridControl.LevelTree.Nodes.AddRange(New DevExpress.XtraGrid.GridLevelNode() {GridLevelNode1})
        Me.BulkGridControl.Location = New System.Drawing.Point(0, 0)
        Me.BulkGridControl.MainView = Me.BulkGV
        Me.BulkGridControl.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.BulkGridControl.Name = "BulkGridControl"
        Me.BulkGridControl.RepositoryItems.AddRange(New DevExpress.XtraEditors.Repository.RepositoryItem() {Me.RepositoryItemTextEdit1})
        Me.BulkGridControl.Size = New System.Drawing.Size(1241, 953)
        Me.BulkGridControl.TabIndex = 1
        Me.BulkGridControl.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.BulkGV, Me.BulkSubGV})
        '
        'BulkGV
        '
        Me.BulkGV.ActiveFilterEnabled = False
        Me.BulkGV.Columns.AddRange(New DevExpress.XtraGrid.Columns.GridColumn() {Me.WorkbookName, Me.Percent, Me.lastDate, Me.Result})
        Me.BulkGV.DetailHeight = 512
        Me.BulkGV.GridControl = Me.BulkGridControl
        Me.BulkGV.Name = "BulkGV"
        Me.BulkGV.OptionsView.ShowGroupPanel = False
        Me.BulkGV.SortInfo.AddRange(New DevExpress.XtraGrid.Columns.GridColumnSortInfo() {New DevExpress.XtraGrid.Columns.GridColumnSortInfo(Me.Percent, DevExpress.Data.ColumnSortOrder.Ascending)})
        '
        'WorkbookName
        '
        Me.WorkbookName.AppearanceCell.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.WorkbookName.AppearanceCell.Options.UseFont = True
        Me.WorkbookName.Caption = "Workbook Name"
        Me.WorkbookName.FieldName = "workbook"
        Me.WorkbookName.MinWidth = 30
        Me.WorkbookName.Name = "WorkbookName"
        Me.WorkbookName.OptionsColumn.AllowEdit = False
        Me.WorkbookName.OptionsColumn.AllowSort = DevExpress.Utils.DefaultBoolean.True
        Me.WorkbookName.OptionsColumn.ReadOnly = True
        Me.WorkbookName.Visible = True
        Me.WorkbookName.VisibleIndex = 0
        Me.WorkbookName.Width = 361
        '
        'Percent
        '
        Me.Percent.AppearanceCell.Font = New System.Drawing.Font("Tahoma", 9.0!)
        Me.Percent.AppearanceCell.Options.UseFont = True
        Me.Percent.AppearanceCell.Options.UseTextOptions = True
        Me.Percent.AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.Percent.Caption = "Percentage of converted "
        Me.Percent.DisplayFormat.FormatString = "P0"
        Me.Percent.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
        Me.Percent.FieldName = "percent"
        Me.Percent.MinWidth = 30
        Me.Percent.Name = "Percent"
        Me.Percent.OptionsColumn.AllowEdit = False
        Me.Percent.OptionsColumn.AllowSort = DevExpress.Utils.DefaultBoolean.True
        Me.Percent.OptionsColumn.ReadOnly = True
        Me.Percent.Visible = True
        Me.Percent.VisibleIndex = 1
        Me.Percent.Width = 238
        '
        'lastDate
        '
        Me.lastDate.AppearanceCell.Font = New System.Drawing.Font("Tahoma", 9.0!)
        Me.lastDate.AppearanceCell.Options.UseFont = True
        Me.lastDate.Caption = "Last used"
        Me.lastDate.DisplayFormat.FormatString = "M/d/yyyy"
        Me.lastDate.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
        Me.lastDate.FieldName = "lastDate"
        Me.lastDate.MinWidth = 30
        Me.lastDate.Name = "lastDate"
        Me.lastDate.OptionsColumn.AllowSort = DevExpress.Utils.DefaultBoolean.True
        Me.lastDate.Visible = True
        Me.lastDate.VisibleIndex = 2
        Me.lastDate.Width = 427
        '
        'Result
        '
        Me.Result.Caption = "Result"
        Me.Result.FieldName = "result"
        Me.Result.MinWidth = 30
        Me.Result.Name = "Result"
        Me.Result.Visible = True
        Me.Result.VisibleIndex = 3
        Me.Result.Width = 112
        '
        'RepositoryItemTextEdit1
        '
        Me.RepositoryItemTextEdit1.AutoHeight = False
        Me.RepositoryItemTextEdit1.Name = "RepositoryItemTextEdit1"
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.TreeListFolders)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.BulkGridControl)
        Me.SplitContainer1.Size = New System.Drawing.Size(1634, 953)
        Me.SplitContainer1.SplitterDistance = 387
        Me.SplitContainer1.SplitterWidth = 6
        Me.SplitContainer1.TabIndex = 2
        '
        'TreeListFolders
        '
        Me.TreeListFolders.Columns.AddRange(New DevExpress.XtraTreeList.Columns.TreeListColumn() {Me.folder, Me.folderPath})
        Me.TreeListFolders.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TreeListFolders.FixedLineWidth = 3
        Me.TreeListFolders.HorzScrollStep = 4
        Me.TreeListFolders.Location = New System.Drawing.Point(0, 0)
        Me.TreeListFolders.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.TreeListFolders.MinWidth = 30
        Me.TreeListFolders.Name = "TreeListFolders"
        Me.TreeListFolders.OptionsBehavior.Editable = False
        Me.TreeListFolders.OptionsView.EnableAppearanceEvenRow = True
        Me.TreeListFolders.Size = New System.Drawing.Size(387, 953)
        Me.TreeListFolders.TabIndex = 0
        Me.TreeListFolders.TreeLevelWidth = 28
        '
        'folder
        '
        Me.folder.Caption = "Output folder"
        Me.folder.FieldName = "Output folder"
        Me.folder.MinWidth = 30
        Me.folder.Name = "folder"
        Me.folder.SortOrder = System.Windows.Forms.SortOrder.Ascending
        Me.folder.Visible = True
        Me.folder.VisibleIndex = 0
        Me.folder.Width = 112
        '
        'folderPath
        '
        Me.folderPath.Caption = "TreeListColumn1"
        Me.folderPath.FieldName = "TreeListColumn1"
        Me.folderPath.MinWidth = 30
        Me.folderPath.Name = "folderPath"
        Me.folderPath.Width = 112
        '
        'ImageCollection1
        '
        Me.ImageCollection1.ImageStream = CType(resources.GetObject("ImageCollection1.ImageStream"), DevExpress.Utils.ImageCollectionStreamer)
        '
        'XtraTabControlResults
        '
        Me.XtraTabControlResults.Dock = System.Windows.Forms.DockStyle.Fill
        Me.XtraTabControlResults.Location = New System.Drawing.Point(0, 0)
        Me.XtraTabControlResults.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.XtraTabControlResults.Name = "XtraTabControlResults"
        Me.XtraTabControlResults.SelectedTabPage = Me.XtraTabPageOutput
        Me.XtraTabControlResults.Size = New System.Drawing.Size(1636, 994)
        Me.XtraTabControlResults.TabIndex = 3
        Me.XtraTabControlResults.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {Me.XtraTabPageOutput, Me.XtraTabPageResults})
        '
        'XtraTabPageOutput
        '
        Me.XtraTabPageOutput.Controls.Add(Me.SplitContainer1)
        Me.XtraTabPageOutput.Enabled = True
        Me.XtraTabPageOutput.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.XtraTabPageOutput.Name = "XtraTabPageOutput"
        Me.XtraTabPageOutput.Size = New System.Drawing.Size(1634, 953)
        Me.XtraTabPageOutput.Text = "Output models"
        '
        'XtraTabPageResults
        '
        Me.XtraTabPageResults.Controls.Add(Me.SplitContainer2)
        Me.XtraTabPageResults.Enabled = True
        Me.XtraTabPageResults.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.XtraTabPageResults.Name = "XtraTabPageResults"
        Me.XtraTabPageResults.Size = New System.Drawing.Size(1634, 953)
        Me.XtraTabPageResults.Text = "Results"
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.SplitContainer2.Name = "SplitContainer2"
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.GridControlResults)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.SplitContainer3)
        Me.SplitContainer2.Size = New System.Drawing.Size(1634, 953)
        Me.SplitContainer2.SplitterDistance = 529
        Me.SplitContainer2.SplitterWidth = 6
        Me.SplitContainer2.TabIndex = 0
        '
        'GridControlResults
        '
        Me.GridControlResults.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GridControlResults.EmbeddedNavigator.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.GridControlResults.Location = New System.Drawing.Point(0, 0)
        Me.GridControlResults.MainView = Me.ResultsGV
        Me.GridControlResults.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.GridControlResults.Name = "GridControlResults"
        Me.GridControlResults.Size = New System.Drawing.Size(529, 953)
        Me.GridControlResults.TabIndex = 0
        Me.GridControlResults.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.ResultsGV})
        '
        'ResultsGV
        '
        Me.ResultsGV.DetailHeight = 512
        Me.ResultsGV.GridControl = Me.GridControlResults
        Me.ResultsGV.Name = "ResultsGV"
        Me.ResultsGV.OptionsView.ShowColumnHeaders = False
        Me.ResultsGV.OptionsView.ShowGroupPanel = False
        '
        'SplitContainer3
        '
        Me.SplitContainer3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer3.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer3.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.SplitContainer3.Name = "SplitContainer3"
        Me.SplitContainer3.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer3.Panel1
        '
        Me.SplitContainer3.Panel1.Controls.Add(Me.ChartControlResult)
        '
        'SplitContainer3.Panel2
        '
        Me.SplitContainer3.Panel2.Controls.Add(Me.ChartControlComments)
        Me.SplitContainer3.Size = New System.Drawing.Size(1099, 953)
        Me.SplitContainer3.SplitterDistance = 436
        Me.SplitContainer3.SplitterWidth = 6
        Me.SplitContainer3.TabIndex = 0
        '
        'ChartControlResult
        '
        Me.ChartControlResult.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChartControlResult.Location = New System.Drawing.Point(0, 0)
        Me.ChartControlResult.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.ChartControlResult.Name = "ChartControlResult"
        Me.ChartControlResult.SeriesSerializable = New DevExpress.XtraCharts.Series(-1) {}
        Me.ChartControlResult.Size = New System.Drawing.Size(1099, 436)
        Me.ChartControlResult.TabIndex = 1
        '
        'ChartControlComments
        '
        Me.ChartControlComments.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChartControlComments.IndicatorsPaletteName = "Office 2013"
        Me.ChartControlComments.Location = New System.Drawing.Point(0, 0)
        Me.ChartControlComments.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.ChartControlComments.Name = "ChartControlComments"
        Me.ChartControlComments.PaletteName = "Office 2013"
        Me.ChartControlComments.SeriesSerializable = New DevExpress.XtraCharts.Series(-1) {}
        Me.ChartControlComments.Size = New System.Drawing.Size(1099, 511)
        Me.ChartControlComments.TabIndex = 0
        '
        'ReportBulkForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 19.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1636, 994)
        Me.Controls.Add(Me.XtraTabControlResults)
        Me.IconOptions.Image = CType(resources.GetObject("ReportBulkForm.IconOptions.Image"), System.Drawing.Image)
        Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.Name = "ReportBulkForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Conversion report"
        CType(Me.BulkSubGV, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BulkGridControl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BulkGV, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemTextEdit1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.TreeListFolders, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ImageCollection1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.XtraTabControlResults, System.ComponentModel.ISupportInitialize).EndInit()
        Me.XtraTabControlResults.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.ResumeLayout(False)
        CType(Me.GridControlResults, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ResultsGV, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer3.Panel1.ResumeLayout(False)
        Me.SplitContainer3.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer3.ResumeLayout(False)
        CType(Me.ChartControlResult, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChartControlComments, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents BulkGridControl As DevExpress.XtraGrid.GridControl
    Friend WithEvents BulkGV As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents WorkbookName As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents Percent As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents BulkSubGV As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents worksheet As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents cell As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents oldformula As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents newformula As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents comment As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents RepositoryItemTextEdit1 As DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
    Friend WithEvents lastDate As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents TreeListFolders As DevExpress.XtraTreeList.TreeList
    Friend WithEvents folder As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents folderPath As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents ImageCollection1 As DevExpress.Utils.ImageCollection
    Friend WithEvents XtraTabControlResults As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents XtraTabPageOutput As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents XtraTabPageResults As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents SplitContainer2 As SplitContainer
    Friend WithEvents GridControlResults As DevExpress.XtraGrid.GridControl
    Friend WithEvents ResultsGV As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents Result As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents SplitContainer3 As SplitContainer
    Friend WithEvents ChartControlResult As DevExpress.XtraCharts.ChartControl
    Friend WithEvents ChartControlComments As DevExpress.XtraCharts.ChartControl
End Class
