Imports DevExpress.XtraCharts
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraTreeList.Nodes
Imports System.IO
Imports DevExpress.XtraGrid
Imports DevExpress.XtraEditors
Imports DevExpress.Utils

Public Class ReportBulkForm
    'The following list contains all models which has beem tried to convert (converted and failed ones)
    Public ConvertedList As List(Of ReportBulkModel)
    'Copy of the above list; it contains models only from the selected folders
    Public ConvertedListCopy As List(Of ReportBulkModel)


    'Dictionary for Bulk Results grid
    Public resultsDict As Dictionary(Of String, String)
    Private commentsList As List(Of String)

    'the source folder
    Private sPath As String
    'the destination folder
    Private dPath As String
    'There must be a way... needs for sure a review
    Private loadDrives As Boolean = False
    'success (green)
    Public iCount As Integer
    'failures (red)
    Public oCount As Integer

    Public Shared productname As String = "ModelRisk"

    Private Sub ReportBulkForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        'set color theme
        ChangeColorTheme()
        'Choose an icon
        If productname = "Archer Insight for Excel" Then
            Me.IconOptions.Image = My.Resources.LantarioReg_Archer
        Else
            Me.IconOptions.Image = My.Resources.modelriskW1
        End If
    End Sub
    Public Sub ChangeColorTheme()
        DevExpress.LookAndFeel.UserLookAndFeel.Default.SetSkinStyle(DevExpress.LookAndFeel.SkinSvgPalette.Bezier.OfficeColorful)
        ' The skin is set first because the palette looked up here belongs to the current default
        ' skin. ForceDefaultLookAndFeelChanged repaints open controls with the new colour.
        DevExpress.Skins.CommonSkins.GetSkin(DevExpress.LookAndFeel.UserLookAndFeel.Default).SvgPalettes(DevExpress.Skins.Skin.DefaultSkinPaletteName).Colors.FirstOrDefault(Function(x) x.Name = "Key Paint").Value = Color.FromArgb(43, 87, 154)
        DevExpress.LookAndFeel.LookAndFeelHelper.ForceDefaultLookAndFeelChanged()
    End Sub

    Public Sub New(sourcePath As String, destinationPath As String)
        InitializeComponent()
        sPath = sourcePath
        dPath = destinationPath
        ConvertedList = New List(Of ReportBulkModel)
        ConvertedListCopy = New List(Of ReportBulkModel)
        ' The capacity of 4 matches the four rows CalculateResults adds.
        resultsDict = New Dictionary(Of String, String)(4)
        commentsList = New List(Of String)

        ' A non-null DataSource with the VirtualTree events handled makes the tree load folders on
        ' demand.
        TreeListFolders.DataSource = New Object()
        TreeListFolders.OptionsView.ShowCheckBoxes = True
        TreeListFolders.SelectImageList = ImageCollection1
        TreeListFolders.ImageIndexFieldName = "ImageIndex"


        ' This runs after InitializeComponent so that localized text replaces the designer
        ' captions.
        XtraTabPageOutput.Text = Launcher.GetLocalization("Output models")
        XtraTabPageResults.Text = Launcher.GetLocalization("Results")
        folder.Caption = Launcher.GetLocalization("Output folder")
        Me.Text = Launcher.GetLocalization("Conversion report")

        RenameGrid()
    End Sub

    ''' <summary>
    ''' One of the most important function:
    ''' This function add the model with all of its cells that has been converted or not
    ''' </summary>
    ''' <param name="WorkbookName">The name of the workbook</param>
    ''' <param name="Percent">The percentage of the converted cells</param>
    ''' <param name="reportModel">The reportModel which includes its datasource (list of its converted/failed cells)</param>
    ''' <param name="lastdate">The last date the user has used the model</param>
    ''' <param name="folder">The folder of the model</param>
    ''' <param name="result">The result of the model</param>
    Public Sub AddDataConverted(WorkbookName As String, Percent As Double, reportModel As ReportModel, lastdate As Date, folder As String, result As String)
        ' IIf evaluates both branches before choosing, so the ?. is what keeps a Nothing
        ' reportModel from throwing. Such models get converted = Nothing and are skipped by
        ' CreateCommentsChart.
        ConvertedList.Add(New ReportBulkModel With {
                .workbook = WorkbookName,
                .percent = Percent,
                .lastDate = lastdate,
                .folder = folder,
                .converted = IIf(reportModel IsNot Nothing, reportModel?.getDataSource, Nothing),
                .result = result
            })
    End Sub

    Public Sub AddDataConverted(key As String, value As String)
        resultsDict.Add(key, value)
    End Sub

    ''' <summary>
    ''' Firing when the form is shown
    ''' It sets the BulkGridControl.DataSource = ConvertedList;
    ''' It prepare the percentages chart
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ReportBulkForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        BulkGridControl.DataSource = ConvertedList
        BulkGV.ExpandMasterRow(0)

        TreeListFolders.ExpandAll()
        ' The grid stays bound to the full ConvertedList until AfterCheckNode rebinds it to
        ' ConvertedListCopy.
        TreeListFolders.CheckAll()

        ' iCount and oCount must be set by the caller before the form is shown.
        CalculateResults(sPath, dPath)

        ' Both charts read ConvertedList, so folder filtering in the tree does not change them.
        CreatePercentChart()
        CreateCommentsChart()
    End Sub

    Private Sub BulkGridControl_ViewRegistered(sender As Object, e As DevExpress.XtraGrid.ViewOperationEventArgs) Handles BulkGridControl.ViewRegistered

    End Sub

    Private Sub TreeListFolders_VirtualTreeGetChildNodes(ByVal sender As Object, ByVal e As VirtualTreeGetChildNodesInfo) Handles TreeListFolders.VirtualTreeGetChildNodes
        'need to avoid to load all the drives
        If loadDrives = False Then
            e.Children = New String() {sPath}
            loadDrives = True
            Return
        End If

        Try
            ' Every node after the root is keyed by its full path string. That string is both the
            ' child lookup key and the value shown in the cells.
            Dim directory As String = CType(e.Node, String)
            If System.IO.Directory.Exists(directory) Then
                Dim subDirectories() As String = System.IO.Directory.GetDirectories(directory)
                ' With no subdirectories this declares an array of length 0, which gives the node
                ' no children.
                Dim newNodes(subDirectories.Length - 1) As String
                subDirectories.CopyTo(newNodes, 0)
                e.Children = newNodes
            Else
                e.Children = New Object() {}
            End If
        Catch
        End Try
    End Sub


    Private Sub TreeListFolders_VirtualTreeGetCellValue(ByVal sender As Object, ByVal e As VirtualTreeGetCellValueInfo) Handles TreeListFolders.VirtualTreeGetCellValue
        Dim di As New System.IO.DirectoryInfo(CType(e.Node, String))
        If e.Column Is folder Then e.CellData = di.Name
        If e.Column Is folderPath Then e.CellData = di.FullName
    End Sub


    'Overriding the selection in the treelist
    Private Sub TreeListFolders_BeforeCheckNode(ByVal sender As Object, ByVal e As CheckNodeEventArgs) Handles TreeListFolders.BeforeCheckNode
        Dim thisNode As TreeListNode = e.Node

        If thisNode.Checked Then
            thisNode.UncheckAll()
        Else
            thisNode.CheckAll()
        End If

        If thisNode.HasChildren = True Then
            For Each childNode As TreeListNode In thisNode.Nodes
                If OneOfChildsIsChecked(thisNode) Then
                    childNode.CheckState = CheckState.Checked
                Else
                    childNode.CheckState = CheckState.Unchecked
                End If
            Next childNode
        End If
    End Sub
    ''' <summary>
    ''' Check if globally on of the children are check
    ''' </summary>
    ''' <param name="node">Node of the TreeList</param>
    ''' <returns>Return True in case one of the children is checked; Otherwise false</returns>
    Function OneOfChildsIsChecked(ByVal node As TreeListNode) As Boolean
        Dim flag As Boolean = False
        For Each childNode As TreeListNode In node.Nodes
            If childNode.CheckState = CheckState.Checked Then
                flag = True
            End If
        Next
        Return flag
    End Function

    ''' <summary>
    ''' AfterCheck a foldef, the TreeList grid will refresh:
    ''' It will only contains the rows from the selected folders
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub TreeListFolders_AfterCheckNode(ByVal sender As Object, ByVal e As NodeEventArgs) Handles TreeListFolders.AfterCheckNode
        Dim allCheckedNodes As List(Of TreeListNode) = TreeListFolders.GetAllCheckedNodes()
        ConvertedListCopy.Clear()

        'Find all the toolModels from the ConvertedList with that folder and add them into ConvertedListCopy
        For Each node As TreeListNode In allCheckedNodes
            ' Column 1 is the hidden folderPath column holding DirectoryInfo.FullName. Matching is
            ' exact string equality, so the folder passed to AddDataConverted must be written the
            ' same way, including case and trailing separators.
            Dim nodeFolder As String = node.GetValue(1).ToString()
            Dim models As IEnumerable(Of ReportBulkModel) = ConvertedList.Where(Function(r) r.folder = nodeFolder)
            For Each toolModel As ReportBulkModel In models
                ' The reference check keeps each model in the filtered list once, even if several
                ' checked nodes lead to it.
                If ConvertedListCopy.Find(Function(r) r Is toolModel) Is Nothing Then
                    ConvertedListCopy.Add(toolModel)
                End If
            Next
        Next
        ' Rebinding to the copy means later changes to ConvertedList do not show until the next
        ' check.
        BulkGridControl.DataSource = ConvertedListCopy
        BulkGridControl.RefreshDataSource()
    End Sub

    Private Sub TreeListFolders_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TreeListFolders.Load

        ' Only top-level nodes are visited here.
        For Each n As TreeListNode In TreeListFolders.Nodes
            n.ImageIndex = 0
            n.SelectImageIndex = 0
            n.StateImageIndex = 0
        Next
    End Sub

    ''' <summary>
    ''' This function fill the table of results
    ''' </summary>
    ''' <param name="sourcePath">The source folder</param>
    ''' <param name="destinationPath">The destination folder</param>
    Public Sub CalculateResults(sourcePath As String, destinationPath As String)
        ' Here iCount is the total and oCount the converted count, whatever the field comments
        ' say, so oCount must not exceed iCount. For example, iCount 10 and oCount 7 show "7
        ' (70%)" and "3 (30%)".
        Dim fCount As Integer = iCount - oCount
        ' Percent values are fractions, as the P0 column format implies, so their sum over iCount
        ' is scaled by 100. For example, 0.5 and 1.0 with iCount 2 give 1.5 / 2 * 100 = 75.0.
        ' Since this is Double division, an empty list with iCount 0 gives NaN rather than an
        ' exception.
        Dim averagePercent As Double = Math.Round(ConvertedList.Sum(Function(r) r.percent) / iCount * 100, 1)
        ' Dictionary.Add throws on a duplicate key, so this method can run only once per form.
        ' Keys added earlier through AddDataConverted(key, value) must not match these localized
        ' labels.
        resultsDict.Add(Launcher.GetLocalization("Total number of models"), iCount.ToString)
        resultsDict.Add(Launcher.GetLocalization("Number of converted models"), oCount.ToString & " (" & Math.Round(oCount / iCount * 100, 1).ToString & "%)")
        resultsDict.Add(Launcher.GetLocalization("Failed count"), fCount.ToString & " (" & Math.Round(fCount / iCount * 100, 1).ToString & "%)")
        resultsDict.Add(Launcher.GetLocalization("Average conversion success"), averagePercent.ToString & "%")

        ' Bound as key/value pairs; column headers are hidden in the designer.
        GridControlResults.DataSource = resultsDict
    End Sub

    ''' <summary>
    ''' Preparing the percentage chart
    ''' </summary>
    Public Sub CreatePercentChart()
        Dim title As New ChartTitle
        title.Text = Launcher.GetLocalization("Conversion percentage")
        ChartControlResult.Titles.Add(title)

        Dim series As New Series(Launcher.GetLocalization("Conversion percentage"), ViewType.Pie)
        Dim dataPoints As New DataPointPercentPie(ConvertedList)
        series.DataSource = dataPoints.GetDataPoints
        series.ArgumentDataMember = "Argument"
        series.ValueDataMembers.AddRange("Value")
        series.LegendTextPattern = "{A}"

        ChartControlResult.Series.Add(series)
    End Sub

    ''' <summary>
    ''' Prepare the comment chart
    ''' </summary>
    Public Sub CreateCommentsChart()
        ' commentsList will have all of the comments from the ConvertedList
        For Each reportBulkModel As ReportBulkModel In ConvertedList
            If reportBulkModel.converted IsNot Nothing Then
                For Each c As ReportItem In reportBulkModel.converted
                    commentsList.Add(c.comment)
                Next
            End If
        Next

        Dim title As New ChartTitle
        title.Text = Launcher.GetLocalization("Percentage of cells comment")
        Dim tooltipTitle As New ChartTitle
        tooltipTitle.Text = Launcher.GetLocalization("Hover your mouse over the chart points to display additional information")
        tooltipTitle.Font = New System.Drawing.Font("Tahoma", 10.0!)
        tooltipTitle.TextColor = System.Drawing.Color.RoyalBlue
        ChartControlComments.Titles.AddRange(New DevExpress.XtraCharts.ChartTitle() {title, tooltipTitle})

        Dim series As New Series("", ViewType.Pie)
        Dim dataPoints As New DataPointCommentPie(commentsList)
        series.DataSource = dataPoints.GetDataPoints
        series.ArgumentDataMember = "Argument"
        series.ValueDataMembers.AddRange("Value")
        series.ShowInLegend = False
        ChartControlComments.Series.Add(series)
        ' The crosshair is off so that hovering shows the tooltip. The tooltip shows the comment
        ' text ({A}) because the legend is hidden.
        ChartControlComments.CrosshairEnabled = DevExpress.Utils.DefaultBoolean.False
        ChartControlComments.ToolTipEnabled = DevExpress.Utils.DefaultBoolean.True
        Dim toolTipController1 As New ToolTipController()
        ChartControlComments.ToolTipController = toolTipController1
        toolTipController1.ShowBeak = True
        Dim myTooltip As New ToolTipRelativePosition()
        ChartControlComments.ToolTipOptions.ToolTipPosition = myTooltip
        myTooltip.OffsetX = 2
        myTooltip.OffsetY = 2
        series.ToolTipPointPattern = "{A}"
    End Sub

    Private Sub ChartControlResult_CustomDrawSeriesPoint(sender As Object, e As CustomDrawSeriesPointEventArgs) Handles ChartControlResult.CustomDrawSeriesPoint
        'Coloring the pie-chart
        If e.SeriesPoint.Argument = Launcher.GetLocalization(">= 80% and <= 100%") Then
            e.SeriesDrawOptions.Color = System.Drawing.Color.FromArgb(112, 173, 71)
            e.LegendDrawOptions.Color = System.Drawing.Color.FromArgb(112, 173, 71)
        ElseIf e.SeriesPoint.Argument = Launcher.GetLocalization(">= 50% and < 80%") Then
            e.SeriesDrawOptions.Color = System.Drawing.Color.FromArgb(255, 192, 0)
            e.LegendDrawOptions.Color = System.Drawing.Color.FromArgb(255, 192, 0)
        ElseIf e.SeriesPoint.Argument = "< 50%" Then
            e.SeriesDrawOptions.Color = System.Drawing.Color.FromArgb(237, 125, 49)
            e.LegendDrawOptions.Color = System.Drawing.Color.FromArgb(237, 125, 49)
        End If
    End Sub
    ''' <summary>
    ''' Renaming the column captions
    ''' </summary>
    Public Sub RenameGrid()
        WorkbookName.Caption = Launcher.GetLocalization("Workbook Name")
        Percent.Caption = Launcher.GetLocalization("Percentage of converted")
        lastDate.Caption = Launcher.GetLocalization("Last used")
        Result.Caption = Launcher.GetLocalization("Result")
        worksheet.Caption = Launcher.GetLocalization("Worksheet name")
        cell.Caption = Launcher.GetLocalization("Cell location")
        oldformula.Caption = Launcher.GetLocalization("Original")   'oldformula
        newformula.Caption = Launcher.GetLocalization("Converted")     ' newformula
        comment.Caption = Launcher.GetLocalization("Conversion comments")
    End Sub
End Class
