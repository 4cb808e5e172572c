// Stand-in for the Crystal Ball add-in, loaded into the Excel stand-in as a user starts Crystal Ball: it lists itself
// as the connected COM add-in "Crystal Ball" and answers the Dev Kit macros that Application.Run calls
// ('CBDevKit.xla'!cb.Name). The model is read from the workbook's definitions sheet (Definitions.cs).
//   cb.ResetND                 resets the simulation.
//   cb.Simulation(trials, ..)  checks the model and counts its trials: the Excel stand-in has no calculation engine,
//                              so no values are drawn.
//   cb.CheckData               checks the model's definitions; throws for a faulty one.
//   cb.clearDataND             removes the definitions of the selected cells (with the correlations of an assumption).
//   cb.GetFore(ref, index)     a forecast's specification limit: 20 LSL, 21 USL, 22 Target (null when unset).
//   cb.GetRunPrefs(index)      the value of a "Run Preference" row, or null.
//   cb.CreateRptND(index, v)   sets a report preference: 10 forecasts, 13 assumptions, 18 decision variables
//                              (1 = all, 0 = none), 11 assumption parameters, 16 on a new sheet of the active workbook
//                              (else in a new workbook); index 1 creates the report and clears the preferences.
// The report: A1 a title; per section and sheet a row "Worksheet: [Book.xlsx]Sheet"; per item a title row
// "Forecast: / Assumption: / Decision Variable: <name>" with "Cell: C5" in column J. An assumption has its
// "<Distribution> distribution with parameters:" in B two rows down, then one row per parameter (label in C, value
// in E), then, if it is correlated, "Correlated with:" in B and one row per partner ("<name> (<cell>)" in C, the
// coefficient in H). A decision variable has its lower and upper bound in E three and four rows down,
// "Type: <type>" in B six rows down and, if discrete, its step in E seven rows down. The last row reads "End of report".
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Excel;

namespace CrystalBall
{
    public sealed class AddIn
    {
        /// <summary>The add-in loaded last, which OptSetup reads.</summary>
        internal static AddIn Running;
        internal readonly Application App;
        readonly Dictionary<int, object> reportPrefs = new Dictionary<int, object>();

        AddIn(Application app) { App = app; }

        /// <summary>The trials run since the last reset.</summary>
        public int Trials { get; private set; }

        /// <summary>Loads the add-in into Excel.</summary>
        public static AddIn Load(Application app)
        {
            var addIn = new AddIn(app);
            app.COMAddIns.Add(new COMAddIn("CrystalBall.Connect", "Crystal Ball") { Connect = true });
            app.RegisterMacro("cb.ResetND", a => addIn.Trials = 0);
            app.RegisterMacro("cb.Simulation", a => addIn.Simulate(Convert.ToInt32(a[0], CultureInfo.InvariantCulture)));
            app.RegisterMacro("cb.CheckData", a => addIn.Check(addIn.App.ActiveWorkbook).Count);
            app.RegisterMacro("cb.clearDataND", a => addIn.ClearSelection());
            app.RegisterMacro("cb.GetFore", a => addIn.GetFore(Convert.ToString(a[0], CultureInfo.InvariantCulture), Convert.ToInt32(a[1], CultureInfo.InvariantCulture)));
            app.RegisterMacro("cb.GetRunPrefs", a => Definition.Read(app.ActiveWorkbook)
                .FirstOrDefault(d => d.Is("Run Preference") && d.Name == Convert.ToString(a[0], CultureInfo.InvariantCulture))?.Detail);
            app.RegisterMacro("cb.CreateRptND", a => addIn.Report(Convert.ToInt32(a[0], CultureInfo.InvariantCulture), a.Length > 1 ? a[1] : null));
            return Running = addIn;
        }

        int Simulate(int trials)
        {
            Check(App.ActiveWorkbook);
            return Trials += trials;
        }

        /// <summary>The definitions, each cell definition's cell found and each correlation between two assumptions.</summary>
        List<Definition> Check(Workbook book)
        {
            var defs = Definition.Read(book);
            foreach (var d in defs.Where(d => Definition.CellKinds.Contains(d.Kind) || d.Is("Correlation"))) d.At(book);
            foreach (var c in defs.Where(d => d.Is("Correlation")))
                if (Assumption(defs, book, c.At(book)) == null || Assumption(defs, book, c.Other(book, c.Name)) == null)
                    throw new ArgumentException(Definition.SheetName + "!A" + c.Row + ": a correlation links two assumptions.");
            return defs;
        }

        static bool Same(Range a, Range b) => a.Worksheet == b.Worksheet && a.Row == b.Row && a.Column == b.Column;

        static Definition Assumption(List<Definition> defs, Workbook book, Range cell) =>
            defs.FirstOrDefault(d => d.Is("Assumption") && Same(d.At(book), cell));

        int ClearSelection()
        {
            var selection = App.Selection;
            var book = selection.Worksheet.Parent;
            var defs = Definition.Read(book);
            var gone = defs.Where(d => Definition.CellKinds.Contains(d.Kind) && selection.Cast<Range>().Any(c => Same(c, d.At(book)))).ToList();
            gone.AddRange(defs.Where(c => c.Is("Correlation") &&
                gone.Any(a => a.Is("Assumption") && (Same(a.At(book), c.At(book)) || Same(a.At(book), c.Other(book, c.Name))))));
            Definition.Remove(book, gone);
            return gone.Count;
        }

        object GetFore(string reference, int index)
        {
            var cell = App.Range(reference);
            var book = cell.Worksheet.Parent;
            var forecast = Definition.Read(book).FirstOrDefault(d => d.Is("Forecast") && Same(d.At(book), cell))
                ?? throw new ArgumentException("There is no forecast at " + reference + ".");
            if (index < 20 || index > 22) throw new ArgumentException("GetFore index " + index + " is not supported.");
            return forecast[new[] { "LSL", "USL", "Target" }[index - 20]];
        }

        bool Pref(int index)
        {
            object v;
            return reportPrefs.TryGetValue(index, out v) && Convert.ToBoolean(v, CultureInfo.InvariantCulture);
        }

        object Report(int index, object value)
        {
            if (index != 1)
            {
                reportPrefs[index] = value;
                return true;
            }
            var book = App.ActiveWorkbook;
            var defs = Check(book);
            var sheet = Pref(16) ? book.Sheets.Add() : App.Workbooks.Add().ActiveSheet;
            new ReportWriter(book, sheet, defs, Pref(11)).Write(Pref(10), Pref(13), Pref(18));
            reportPrefs.Clear();
            return true;
        }

        /// <summary>Writes the report sheet in the layout described at the top of this file.</summary>
        sealed class ReportWriter
        {
            readonly Workbook book;
            readonly Worksheet sheet;
            readonly List<Definition> defs;
            readonly bool parameters;
            int row = 1;

            internal ReportWriter(Workbook book, Worksheet sheet, List<Definition> defs, bool parameters)
            {
                this.book = book; this.sheet = sheet; this.defs = defs; this.parameters = parameters;
            }

            void Put(int r, int c, object value) => ((Range)sheet.Cells[r, c]).Value2 = value;

            internal void Write(bool forecasts, bool assumptions, bool decisions)
            {
                Put(row, 1, "Crystal Ball Report");
                row += 2;
                if (forecasts) Section("Forecasts", "Forecast", d => row++);
                if (assumptions) Section("Assumptions", "Assumption", AssumptionBlock);
                if (decisions) Section("Decision Variables", "Decision Variable", DecisionBlock);
                Put(row, 1, "End of report");
            }

            void Section(string title, string kind, Action<Definition> block)
            {
                var items = defs.Where(d => d.Is(kind)).ToList();
                if (items.Count == 0) return;
                Put(row++, 1, title);
                foreach (var group in items.GroupBy(d => d.At(book).Worksheet))
                {
                    Put(++row, 1, "Worksheet: [" + book.Name + "]" + group.Key.Name);
                    foreach (var d in group)
                    {
                        row += 2;
                        Put(row, 1, kind + ": " + (d.Name != "" ? d.Name : d.Cell));
                        Put(row, 10, "Cell: " + d.At(book).Address(false, false));
                        block(d);
                    }
                    row++;
                }
            }

            void AssumptionBlock(Definition d)
            {
                Put(row + 2, 2, Definition.Text(d.Detail) + " distribution" + (parameters ? " with parameters:" : ""));
                row += 3;
                if (parameters)
                    foreach (var p in d.Pairs)
                    {
                        Put(row, 3, p.Key);
                        Put(row++, 5, p.Value);
                    }
                var cell = d.At(book);
                var partners = defs.Where(c => c.Is("Correlation")).Select(c =>
                    Same(c.At(book), cell) ? Tuple.Create(c.Other(book, c.Name), c.Detail)
                    : Same(c.Other(book, c.Name), cell) ? Tuple.Create(c.At(book), c.Detail) : null).Where(p => p != null).ToList();
                if (partners.Count == 0) return;
                Put(++row, 2, "Correlated with:");
                foreach (var p in partners)
                {
                    var at = p.Item1.Address(false, false);
                    Put(++row, 3, Assumption(defs, book, p.Item1).Name + " (" + (p.Item1.Worksheet == cell.Worksheet ? at : p.Item1.Worksheet.Name + "!" + at) + ")");
                    Put(row, 8, p.Item2);
                }
                row++;
            }

            void DecisionBlock(Definition d)
            {
                Put(row + 2, 2, "Bounds:");
                Put(row + 3, 3, "Lower bound");
                Put(row + 3, 5, d["Lower bound"]);
                Put(row + 4, 3, "Upper bound");
                Put(row + 4, 5, d["Upper bound"]);
                Put(row + 6, 2, "Type: " + Definition.Text(d.Detail));
                if (d.DecisionType == 1)
                {
                    Put(row + 7, 3, "Step");
                    Put(row + 7, 5, d["Step"]);
                }
                row += 7;
            }
        }
    }
}
