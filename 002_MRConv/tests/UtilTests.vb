Imports System.IO
Imports Xunit

Public Class UtilTests

    <Fact>
    Public Sub ReportSheetNameIsLegalAndCollidesWithNoSheet()
        ' A blank name falls back to the default. The characters [ ] : / are stripped.
        Assert.Equal("Conversion report", Util.reportSheetName(" ", "Conversion report", New String() {}))
        Assert.Equal("abc", Util.reportSheetName("a[b]:c/", "Conversion report", New String() {}))
        ' Collisions ignore case and are numbered from (2) upward, skipping numbers already used.
        Assert.Equal("Report (3)", Util.reportSheetName("Report", "x", New List(Of String) From {"REPORT", "report (2)"}))
        Dim longName As New String("x"c, 40)
        ' Names are cut to Excel's 31-character limit. When a suffix is needed, the base shrinks
        ' so 27 characters plus " (2)" still fit in 31.
        Assert.Equal(New String("x"c, 31), Util.reportSheetName(longName, "x", New String() {}))
        Assert.Equal(New String("x"c, 27) & " (2)", Util.reportSheetName(longName, "x", New String() {New String("x"c, 31)}))
    End Sub

    <Fact>
    Public Sub ReportWorkbookNameIsTheFirstFreeFile()
        Dim taken As New List(Of String) From {"Report.xlsx", "Report (2).xlsx"}
        ' .xlsx is appended, and the first name the callback does not report as taken is returned.
        Assert.Equal("Report (3).xlsx", Util.reportWorkbookName("Report", "Conversion report", Function(f) taken.Contains(f)))
        Assert.Equal("Conversion report.xlsx", Util.reportWorkbookName("", "Conversion report", Function(f) False))
        ' An empty or unusable name falls back to the default.
        Assert.Equal("Conversion report.xlsx", Util.reportWorkbookName("a?b", "Conversion report", Function(f) False))
    End Sub

    <Fact>
    Public Sub FileNamesFollowWindowsRules()
        ' Each Windows-reserved character, and a control character such as tab, makes a name
        ' unusable; spaces and parentheses are allowed.
        For Each bad As String In {"a:b", "a?b", "a*b", "a/b", "a\b", "a<b>", "a|b", "a""b", "a" & vbTab}
            Assert.False(Util.isUsableFileName(bad), bad)
        Next
        Assert.True(Util.isUsableFileName("risk model (v2) Converted"))
    End Sub

    <Fact>
    Public Sub ConvertedFilePathAndWorkbookNameSplit()
        Dim folder As String = Path.Combine("models", "q1")
        Dim ext As String = "xlsm"
        ' A name ending in ext loses it regardless of case. A blank name uses the default instead.
        Assert.Equal(Path.Combine(folder, "new"), Util.convertedFilePath(folder, "new.XLSM", "risk Converted", ext))
        Assert.Equal(Path.Combine(folder, "risk Converted"), Util.convertedFilePath(folder, "  ", "risk Converted", ext))
        ext = ""
        Assert.Equal("Book1 Converted", Util.convertedFilePath("", "", "Book1 Converted", ext))
        ' With no folder the name stands alone, and an empty ext is set to xlsx through the ByRef
        ' argument.
        Assert.Equal("xlsx", ext)

        Dim name As String = Nothing
        ' Only the last dot splits name from extension; with no dot the extension is empty.
        Util.splitWorkbookName("risk.model.xlsx", name, ext)
        Assert.Equal({"risk.model", "xlsx"}, {name, ext})
        Util.splitWorkbookName("Book1", name, ext)
        Assert.Equal({"Book1", ""}, {name, ext})
    End Sub

End Class
