Imports System.Threading

''' <summary>
''' The progress window of a conversion, in this process. It runs on a thread of its own, so it
''' repaints while a single conversion holds the UI thread, and the bulk worker thread can update
''' it too: the Set* members only store the numbers, and a timer on the window shows them. In bulk
''' mode its Stop button tells the bulk form to stop (message 3025).
''' </summary>
Public Class ConversionProgress
    Inherits Form

    ' Written by ATRISKForm when message 2024 arrives.
    Public Shared m_ProgressWnd As IntPtr

    Friend Const WM_STOP_BULK As Integer = 3025
    Private Shared window As ConversionProgress
    Private Shared stopTarget As IntPtr
    Private Shared showStop As Boolean
    Private Shared workbooksCount, workbookIndex, worksheetsCount, worksheetIndex As Integer
    Private Shared cellsCount, cellIndex As Long
    Private Shared workbookName As String = ""

    Private ReadOnly workbookLabel, worksheetLabel As New Label
    Private ReadOnly workbookBar, worksheetBar, cellBar As New ProgressBar
    Private WithEvents stopButton As New Button
    Private WithEvents refreshTimer As New System.Windows.Forms.Timer

    ''' <summary>
    ''' Opens the window for count worksheets (excelHwnd, Excel's window, is not needed: the window
    ''' stays on top instead) and returns True once it is shown. An open window is reused.
    ''' </summary>
    Public Shared Function Run(ByVal count As Integer, ByVal excelHwnd As Integer) As Boolean
        workbooksCount = 1 : workbookIndex = 0 : worksheetsCount = count : worksheetIndex = 0
        cellsCount = 0 : cellIndex = 0 : workbookName = "" : showStop = False
        If window IsNot Nothing Then Return True
        Dim shown As New ManualResetEvent(False)
        Dim t As New Thread(Sub()
                                window = New ConversionProgress()
                                AddHandler window.Shown, Sub() shown.Set()
                                Application.Run(window)
                            End Sub)
        t.IsBackground = True
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        shown.WaitOne()
        Return True
    End Function

    Public Shared Sub CloseProgressWindow()
        Dim w As ConversionProgress = window
        window = Nothing
        If w IsNot Nothing Then w.BeginInvoke(New MethodInvoker(AddressOf w.Close))
    End Sub

    ''' <summary>
    ''' Takes the bulk form's window (LauncherBulk.handleId) as the one that Stop tells.
    ''' </summary>
    Public Shared Sub SendCurrentHandle()
        stopTarget = LauncherBulk.handleId
    End Sub

    Public Shared Sub StopButtonVisible()
        showStop = True
    End Sub

    Public Shared Sub SetWorkbooksCount(ByVal count As Integer)
        workbooksCount = count
    End Sub

    Public Shared Sub SetWorkbookIndex(ByVal index As Integer)
        workbookIndex = index
    End Sub

    Public Shared Sub SetWorkbookName(ByVal name As String)
        workbookName = name
    End Sub

    Public Shared Sub SetWorksheetsCount(ByVal count As Integer)
        worksheetsCount = count
    End Sub

    Public Shared Sub SetWorksheetIndex(ByVal index As Integer)
        worksheetIndex = index
    End Sub

    Public Shared Sub SetCellsCount(ByVal count As Long)
        cellsCount = count
    End Sub

    Public Shared Sub SetCellIndex(ByVal index As Long)
        cellIndex = index
    End Sub

    Private Sub New()
        Text = Launcher.GetLocalization("Conversion progress")
        FormBorderStyle = FormBorderStyle.FixedDialog
        ControlBox = False
        ShowInTaskbar = False
        TopMost = True
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(420, 190)
        Dim y As Integer = 12
        For Each c As Control In New Control() {workbookLabel, workbookBar, worksheetLabel, worksheetBar, cellBar}
            c.SetBounds(12, y, 396, If(TypeOf c Is Label, 20, 22))
            y += c.Height + 6
            Controls.Add(c)
        Next
        cellBar.Maximum = 1000
        stopButton.Text = Launcher.GetLocalization("Stop")
        stopButton.SetBounds(320, y + 4, 88, 28)
        stopButton.Visible = False
        Controls.Add(stopButton)
        refreshTimer.Interval = 200
        refreshTimer.Start()
        ShowProgress()
    End Sub

    Private Sub refreshTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles refreshTimer.Tick
        ShowProgress()
    End Sub

    Private Sub ShowProgress()
        workbookLabel.Text = String.Format("{0} {1} / {2}: {3}", Launcher.GetLocalization("Workbook"), workbookIndex, workbooksCount, workbookName)
        worksheetLabel.Text = String.Format("{0} {1} / {2}", Launcher.GetLocalization("Worksheet"), worksheetIndex, worksheetsCount)
        SetBar(workbookBar, workbookIndex, workbooksCount)
        SetBar(worksheetBar, worksheetIndex, worksheetsCount)
        SetBar(cellBar, If(cellsCount > 0, cellIndex * 1000 \ cellsCount, 0), 1000)
        stopButton.Visible = showStop
    End Sub

    Private Shared Sub SetBar(ByVal bar As ProgressBar, ByVal value As Long, ByVal maximum As Long)
        bar.Maximum = CInt(Math.Max(1, maximum))
        bar.Value = CInt(Math.Min(Math.Max(0, value), bar.Maximum))
    End Sub

    ''' <summary>
    ''' Stop sends message 3025 to the bulk form, on that form's UI thread.
    ''' </summary>
    Private Sub stopButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles stopButton.Click
        Dim target As Control = Control.FromHandle(stopTarget)
        If target Is Nothing Then Return
        target.BeginInvoke(New MethodInvoker(Sub()
                                                 Dim msg As Message = Message.Create(stopTarget, WM_STOP_BULK, IntPtr.Zero, IntPtr.Zero)
                                                 target.WindowTarget.OnMessage(msg)
                                             End Sub))
    End Sub

End Class
