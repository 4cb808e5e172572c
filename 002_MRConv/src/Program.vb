Imports System.IO
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The start, doing the host's part: it starts Excel, opens the workbook named on the command line
''' and shows the converter dialog in the mode asked for, as the add-in's buttons in Excel do.
''' Modes: atrisk &lt;workbook&gt;, crystalball &lt;workbook&gt;, bulk.
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        Dim mode As String = If(args.Length > 0, args(0).ToLowerInvariant(), "")
        If mode <> "atrisk" And mode <> "crystalball" And mode <> "bulk" Then
            Console.Error.WriteLine("Usage: MRConv.exe atrisk <workbook> | crystalball <workbook> | bulk")
            Environment.Exit(1)
        End If
        Application.EnableVisualStyles()
        Dim app As New Excel.Application
        Globals.ExcelApplication = app
        Dim form As Form
        If mode = "bulk" Then
            ' Excel starts with a new blank workbook.
            app.Workbooks.Add()
            If Not BULKForm.IsAllowed() Then Return
            form = New BULKForm
        Else
            If args.Length > 1 Then
                Try
                    app.Workbooks.Open(Path.GetFullPath(args(1)))
                Catch ex As Exception
                    ' As Excel, report the file that did not open and go on without it.
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                End Try
            End If
            If mode = "crystalball" Then
                ' Crystal Ball is loaded into Excel, as a user starts it before converting.
                CrystalBall.AddIn.Load(app)
            End If
            If Not ATRISKForm.IsAllowed() Then Return
            Dim converter As New ATRISKForm
            converter.AtRiskConv = (mode = "atrisk")
            converter.CrystalBallConv = (mode = "crystalball")
            ' The two modes' group boxes and labels share their places; only this mode's show.
            converter.AtRiskGroupBox.Visible = converter.AtRiskConv
            converter.AtRiskLabel.Visible = converter.AtRiskConv
            converter.CBGroupBox.Visible = converter.CrystalBallConv
            converter.CBLabel.Visible = converter.CrystalBallConv
            form = converter
        End If
        ' The dialogs are modeless, as in Excel, and Excel goes on running after them: the run ends
        ' once no window of the program is open any more (the report windows included).
        AddHandler Application.Idle, Sub(sender, e)
                                         If Application.OpenForms.Count = 0 Then Application.ExitThread()
                                     End Sub
        form.Show()
        Application.Run()
    End Sub

End Module
