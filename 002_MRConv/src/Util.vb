Imports System.IO
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The helper sheets a conversion writes its correlation and copula blocks to, and the naming rules
''' for the converted copy and the report sheet or workbook.
''' </summary>
Public Class Util

    Dim settings As ConvertionSettings

    ' The program's users are on Windows, so a file name is held to Windows' rules whatever the
    ' local system allows.
    Private Shared ReadOnly badFileChars As Char() = "<>:""/\|?*".ToCharArray()
    Private Shared ReadOnly badSheetChars As Char() = "[]:*?/\".ToCharArray()
    Private Const maxSheetName As Integer = 31

    Public Sub New(ByVal settings As ConvertionSettings)
        Me.settings = settings
    End Sub

    Public Sub createCorrelationSheet(ByVal excelData As ExcelData)
        excelData.setCorrelationSheet(addHelperSheet(excelData.getMasterWorkbook(), "MRCorrelation"))
    End Sub

    Public Sub createCopulasSheet(ByVal excelData As ExcelData)
        excelData.setCopulasSheet(addHelperSheet(excelData.getMasterWorkbook(), "MRCopulas"))
    End Sub

    ''' <summary>
    ''' Adds a sheet named baseName, or baseName and the first free number from 1, as
    ''' CrystalBallUtil.createCorrelationSheet names its sheet. Excel makes the new sheet active.
    ''' </summary>
    Private Function addHelperSheet(ByVal wb As Excel.Workbook, ByVal baseName As String) As Excel.Worksheet
        Dim names As New List(Of String)
        For Each ws As Excel.Worksheet In wb.Worksheets
            names.Add(ws.Name.ToUpperInvariant())
        Next
        Dim name As String = baseName
        Dim n As Integer = 1
        Do While names.Contains(name.ToUpperInvariant())
            name = baseName & n
            n += 1
        Loop
        Dim sheet As Excel.Worksheet = wb.Worksheets.Add()
        sheet.Name = name
        Return sheet
    End Function

    ''' <summary>
    ''' False when the name holds a character a Windows file name cannot hold. A blank name is
    ''' usable: convertedFilePath then takes the default name.
    ''' </summary>
    Public Shared Function isUsableFileName(ByVal name As String) As Boolean
        If name Is Nothing Then Return True
        For Each c As Char In name
            If AscW(c) < 32 Or badFileChars.Contains(c) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Full path of the converted copy, without extension: newName in the workbook's folder, or
    ''' defaultName when newName is blank. A typed "." and ext is dropped; a workbook never saved
    ''' has no extension and gets Excel's default, xlsx.
    ''' </summary>
    Public Shared Function convertedFilePath(ByVal folder As String, ByVal newName As String, ByVal defaultName As String, ByRef ext As String) As String
        If String.IsNullOrEmpty(ext) Then ext = "xlsx"
        Dim name As String = If(newName, "").Trim()
        If name = "" Then name = defaultName
        If name.EndsWith("." & ext, StringComparison.OrdinalIgnoreCase) Then name = name.Substring(0, name.Length - ext.Length - 1)
        Return Path.Combine(If(folder, ""), name)
    End Function

    ''' <summary>
    ''' Splits a workbook name at its last dot: "risk.model.xlsx" gives "risk.model" and "xlsx";
    ''' a name without a dot gives the whole name and "".
    ''' </summary>
    Public Shared Sub splitWorkbookName(ByVal fullName As String, ByRef name As String, ByRef ext As String)
        Dim dot As Integer = fullName.LastIndexOf(".")
        If dot < 0 Then
            name = fullName
            ext = ""
        Else
            name = fullName.Substring(0, dot)
            ext = fullName.Substring(dot + 1)
        End If
    End Sub

    ''' <summary>
    ''' The report sheet's name: reportName, or defaultName when it is blank, without the characters
    ''' Excel refuses, at most 31 characters, and with " (2)", " (3)"... when it matches an existing
    ''' sheet (Excel compares sheet names without case).
    ''' </summary>
    Public Shared Function reportSheetName(ByVal reportName As String, ByVal defaultName As String, ByVal existing As IEnumerable(Of String)) As String
        Dim baseName As String = New String(If(reportName, "").Where(Function(c) Not badSheetChars.Contains(c)).ToArray()).Trim()
        If baseName = "" Then baseName = defaultName
        Dim name As String = Left(baseName, maxSheetName)
        Dim n As Integer = 2
        Do While existing.Any(Function(s) String.Equals(s, name, StringComparison.OrdinalIgnoreCase))
            Dim suffix As String = " (" & n & ")"
            name = Left(baseName, maxSheetName - suffix.Length) & suffix
            n += 1
        Loop
        Return name
    End Function

    ''' <summary>
    ''' The report workbook's folder: that of the converted copy when one is saved, else the
    ''' workbook's own.
    ''' </summary>
    Public Shared Function reportFolder(ByVal convertedName As String, ByVal workbookPath As String) As String
        If String.IsNullOrEmpty(convertedName) Then Return workbookPath
        Return Path.GetDirectoryName(convertedName)
    End Function

    ''' <summary>
    ''' The report workbook's file name: reportName (defaultName when it is blank or not a usable
    ''' file name) and ".xlsx", with " (2)", " (3)"... until exists says the file is not there yet.
    ''' </summary>
    Public Shared Function reportWorkbookName(ByVal reportName As String, ByVal defaultName As String, ByVal exists As Func(Of String, Boolean)) As String
        Dim baseName As String = If(reportName, "").Trim()
        If baseName = "" Or Not isUsableFileName(baseName) Then baseName = defaultName
        Dim name As String = baseName & ".xlsx"
        Dim n As Integer = 2
        Do While exists(name)
            name = baseName & " (" & n & ").xlsx"
            n += 1
        Loop
        Return name
    End Function

End Class
