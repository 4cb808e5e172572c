Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' What the host keeps for the whole run: the Excel application that the start created. The forms
''' read it where they would ask the system for the running Excel instance.
''' </summary>
Public Module Globals
    Public ExcelApplication As Excel.Application
End Module
