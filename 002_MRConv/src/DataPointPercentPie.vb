''' <summary>
''' Sorts converted workbooks into three pie slices by their percent value: 0.8 to 1, 0.5 up to 0.8,
''' and below 0.5. The constructor counts each band, and GetDataPoints turns the counts into shares
''' rounded to two decimals.
''' </summary>
Public Class DataPointPercentPie
    Public Property Argument As String
    Public Property Value As Double

    Dim percent100, percent80, percent50 As Double
    Dim count As Double

    Public Sub New()

    End Sub

    Public Sub New(convertedList As List(Of ReportBulkModel))
        ' Each pass recomputes the same totals over the whole list. On an empty list nothing runs,
        ' count stays 0, and every share becomes 0/0, i.e. NaN.
        For Each item In convertedList
            percent100 = convertedList.Where(Function(r) r.percent <= 1 And r.percent >= 0.8).Count
            percent80 = convertedList.Where(Function(r) r.percent < 0.8 And r.percent >= 0.5).Count
            percent50 = convertedList.Where(Function(r) r.percent < 0.5).Count
            count = convertedList.Count
        Next
    End Sub

    Public Function GetDataPoints() As List(Of DataPointPercentPie)
        ' For percents 0.9, 0.85, 0.6 and 0.2 the slices are 0.5, 0.25 and 0.25, and a percent
        ' above 1 lands in no slice.
        Dim entries As List(Of DataPointPercentPie) = New List(Of DataPointPercentPie)() From {
            New DataPointPercentPie() With {
            .Argument = Launcher.GetLocalization(">= 80% and <= 100%"),
            .Value = Math.Round(percent100 / count, 2)
            },
             New DataPointPercentPie() With {
            .Argument = Launcher.GetLocalization(">= 50% and < 80%"),
            .Value = Math.Round(percent80 / count, 2)
            },
           New DataPointPercentPie() With {
            .Argument = "< 50%",
            .Value = Math.Round(percent50 / count, 2)
            }
        }

        Return entries
    End Function
End Class
