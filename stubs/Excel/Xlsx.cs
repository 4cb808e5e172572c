// Stand-in for Excel: reads and writes workbooks as .xlsx/.xlsm files through DocumentFormat.OpenXml: sheet order,
// names and visibility, formulas (array and shared ones included), cached values, defined names and merged cells.
// Formatting and charts stay in memory.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using S = DocumentFormat.OpenXml.Spreadsheet;

namespace Microsoft.Office.Interop.Excel
{
    internal static class Xlsx
    {
        internal static void Load(Workbook book, string file)
        {
            using (var doc = SpreadsheetDocument.Open(file, false))
            {
                var part = doc.WorkbookPart;
                // InnerText also takes in any phonetic reading stored with a string, so this stub
                // joins that reading to the value, while Excel shows only the string itself.
                var strings = part.SharedStringTablePart?.SharedStringTable.Elements<S.SharedStringItem>().Select(i => i.InnerText).ToArray();
                var loaded = new List<Worksheet>();
                foreach (var entry in part.Workbook.Sheets.Elements<S.Sheet>())
                {
                    var ws = part.GetPartById(entry.Id) as WorksheetPart;
                    // A chart sheet or other sheet whose part is not a worksheet is skipped here
                    // and keeps only its slot in the list, whereas Excel opens it as a member of
                    // Sheets.
                    if (ws == null) { loaded.Add(null); continue; }
                    var sheet = book.Sheets.Append(entry.Name);
                    loaded.Add(sheet);
                    var state = entry.State?.Value;
                    if (state == S.SheetStateValues.Hidden) sheet.Visible = XlSheetVisibility.xlSheetHidden;
                    if (state == S.SheetStateValues.VeryHidden) sheet.Visible = XlSheetVisibility.xlSheetVeryHidden;
                    LoadCells(sheet, ws.Worksheet, strings);
                }
                foreach (var n in part.Workbook.DefinedNames?.Elements<S.DefinedName>() ?? Enumerable.Empty<S.DefinedName>())
                {
                    var at = (int?)n.LocalSheetId?.Value;
                    // The hidden flag of a defined name is not read, so hidden names come back
                    // visible in this stub, while in Excel such a name keeps Visible set to false.
                    if (at == null || at < loaded.Count && loaded[at.Value] != null)
                        book.Names.Add(n.Name, "=" + n.Text, at == null ? null : loaded[at.Value]);
                }
                var tab = (int?)part.Workbook.BookViews?.GetFirstChild<S.WorkbookView>()?.ActiveTab?.Value ?? 0;
                if (tab < loaded.Count && loaded[tab] != null) book.ActiveSheet = loaded[tab];
            }
        }

        static void LoadCells(Worksheet sheet, S.Worksheet ws, string[] strings)
        {
            var shared = new Dictionary<uint, (string F, int R, int C)>();
            var groups = new List<ArrayGroup>();
            int row = 0;
            foreach (var xr in ws.Descendants<S.Row>())
            {
                row = xr.RowIndex != null ? (int)xr.RowIndex.Value : row + 1;
                int col = 0;
                foreach (var xc in xr.Elements<S.Cell>())
                {
                    var at = xc.CellReference?.Value == null ? null : A1.Parse(xc.CellReference.Value);
                    col = at?.C1 ?? col + 1;
                    var cell = new Cell();
                    var text = xc.CellValue?.Text;
                    var type = xc.DataType?.Value;
                    if (type == S.CellValues.InlineString) cell.Value = xc.InlineString?.InnerText;
                    else if (text != null)
                        cell.Value = type == S.CellValues.SharedString ? strings[int.Parse(text, CultureInfo.InvariantCulture)]
                            : type == S.CellValues.Boolean ? (object)(text == "1" || text == "true")
                            : type == S.CellValues.String || type == S.CellValues.Error || type == S.CellValues.Date ? text
                            : (object)double.Parse(text, NumberStyles.Float, CultureInfo.InvariantCulture);
                    var f = xc.CellFormula;
                    var kind = f?.FormulaType?.Value;
                    // Data-table formulas are dropped in this stub, leaving only cached values
                    // that never update, unlike Excel, which keeps the table and recalculates it.
                    if (f == null || kind == S.CellFormulaValues.DataTable) { }
                    else if (kind == S.CellFormulaValues.Array && f.Reference?.Value != null && A1.Parse(f.Reference.Value) != null)
                        groups.Add(new ArrayGroup { Area = A1.Parse(f.Reference.Value).Value, Formula = "=" + f.Text });
                    else if (kind == S.CellFormulaValues.Shared && f.SharedIndex != null)
                    {
                        (string F, int R, int C) first;
                        if (!string.IsNullOrEmpty(f.Text)) shared[f.SharedIndex.Value] = (f.Text, row, col);
                        if (shared.TryGetValue(f.SharedIndex.Value, out first)) cell.Formula = "=" + A1.Shift(first.F, row - first.R, col - first.C);
                    }
                    else if (!string.IsNullOrEmpty(f.Text)) cell.Formula = "=" + f.Text;
                    if (cell.Value == null && cell.Formula == null) continue;
                    var stored = sheet.Make(row, col);
                    stored.Value = cell.Value;
                    stored.Formula = cell.Formula;
                }
            }
            foreach (var g in groups)
                foreach (var (r, c) in new Range(sheet, g.Area).Positions())
                {
                    var cell = sheet.Make(r, c);
                    cell.Formula = g.Formula;
                    cell.Array = g;
                }
            foreach (var m in ws.Descendants<S.MergeCell>())
            {
                var a = m.Reference?.Value == null ? null : A1.Parse(m.Reference.Value);
                if (a != null) sheet.Merges.Add(a.Value);
            }
        }

        internal static void Save(Workbook book, string file)
        {
            // No VBA project is read or written here, so saving an opened .xlsm loses its macros,
            // which Excel would keep.
            var type = file.EndsWith(".xlsm", StringComparison.OrdinalIgnoreCase) ? SpreadsheetDocumentType.MacroEnabledWorkbook : SpreadsheetDocumentType.Workbook;
            var strings = new Dictionary<string, int>();
            var sheets = book.Sheets.List;
            using (var doc = SpreadsheetDocument.Create(file, type))
            {
                var part = doc.AddWorkbookPart();
                var entries = new S.Sheets();
                foreach (var sheet in sheets)
                {
                    var data = new S.SheetData();
                    S.Row xr = null;
                    foreach (var (r, c, cell) in sheet.In(new[] { new Area(1, 1, Area.MaxRow, Area.MaxCol) }))
                    {
                        var xc = SaveCell(r, c, cell, strings);
                        if (xc == null) continue;
                        if (xr == null || xr.RowIndex.Value != r) data.Append(xr = new S.Row { RowIndex = (uint)r });
                        xr.Append(xc);
                    }
                    var ws = new S.Worksheet(data);
                    if (sheet.Merges.Count > 0)
                        ws.Append(new S.MergeCells(sheet.Merges.Select(m => new S.MergeCell { Reference = A1.Format(m, false, false) })));
                    var wsPart = part.AddNewPart<WorksheetPart>();
                    wsPart.Worksheet = ws;
                    var entry = new S.Sheet { Name = sheet.Name, SheetId = (uint)entries.ChildElements.Count + 1, Id = part.GetIdOfPart(wsPart) };
                    if (sheet.Visible == XlSheetVisibility.xlSheetHidden) entry.State = S.SheetStateValues.Hidden;
                    if (sheet.Visible == XlSheetVisibility.xlSheetVeryHidden) entry.State = S.SheetStateValues.VeryHidden;
                    entries.Append(entry);
                }
                var wb = new S.Workbook(new S.BookViews(new S.WorkbookView { ActiveTab = (uint)Math.Max(0, sheets.IndexOf(book.ActiveSheet)) }), entries);
                if (book.Names.List.Count > 0)
                    wb.Append(new S.DefinedNames(book.Names.List.Select(n => new S.DefinedName(Convert.ToString(n.RefersTo, CultureInfo.InvariantCulture).TrimStart('='))
                    {
                        Name = n.Local,
                        LocalSheetId = n.Sheet == null ? null : (UInt32Value)(uint)sheets.IndexOf(n.Sheet)
                    })));
                wb.Append(new S.CalculationProperties { FullCalculationOnLoad = true });
                part.Workbook = wb;
                if (strings.Count > 0)
                    part.AddNewPart<SharedStringTablePart>().SharedStringTable = new S.SharedStringTable(
                        strings.OrderBy(s => s.Value).Select(s => new S.SharedStringItem(new S.Text(s.Key) { Space = SpaceProcessingModeValues.Preserve })));
            }
        }

        static S.Cell SaveCell(int r, int c, Cell cell, Dictionary<string, int> strings)
        {
            var group = cell.Array;
            bool formula = cell.Formula != null && (group == null || group.Area.R1 == r && group.Area.C1 == c);
            if (!formula && cell.Value == null) return null;
            var xc = new S.Cell { CellReference = A1.ColumnName(c) + r };
            if (formula)
                xc.CellFormula = group == null ? new S.CellFormula(cell.Formula.Substring(1))
                    : new S.CellFormula(cell.Formula.Substring(1)) { FormulaType = S.CellFormulaValues.Array, Reference = A1.Format(group.Area, false, false) };
            if (cell.Value is double)
                xc.CellValue = new S.CellValue(((double)cell.Value).ToString("R", CultureInfo.InvariantCulture));
            else if (cell.Value is bool)
            {
                xc.DataType = S.CellValues.Boolean;
                xc.CellValue = new S.CellValue((bool)cell.Value ? "1" : "0");
            }
            else if (cell.Value != null && cell.Formula != null)
            {
                xc.DataType = S.CellValues.String;
                xc.CellValue = new S.CellValue(Convert.ToString(cell.Value, CultureInfo.InvariantCulture));
            }
            else if (cell.Value != null)
            {
                var text = Convert.ToString(cell.Value, CultureInfo.InvariantCulture);
                int index;
                if (!strings.TryGetValue(text, out index)) strings[text] = index = strings.Count;
                xc.DataType = S.CellValues.SharedString;
                xc.CellValue = new S.CellValue(index.ToString(CultureInfo.InvariantCulture));
            }
            return xc;
        }
    }
}
