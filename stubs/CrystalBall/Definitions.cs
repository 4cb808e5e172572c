// Stand-in for Crystal Ball: the model's definitions, kept in a plain sheet of the workbook named "CBModel".
// Row 1 is a header; each later row with a kind in column A is one definition:
//   A kind | B sheet | C cell | D name | E detail | F label, G value | H label, I value | ... (label/value pairs)
//   Assumption        B,C the assumption cell, D name, E distribution ("Normal", "Student's t", "Yes-No", ...),
//                     pairs: the parameters under the report's labels ("Mean" 100, "Std. Dev." 10, "Location" 5, ...)
//   Forecast          B,C the forecast cell, D name, pairs: "LSL", "USL", "Target" (each optional)
//   Decision Variable B,C the cell, D name, E "Continuous", "Discrete" or "Binary",
//                     pairs: "Lower bound", "Upper bound", "Step"
//   Correlation       B,C one assumption's cell, D the other's ("C6", or "Sheet2!C6"), E the coefficient
//   Objective         B,C the forecast cell, D name, E equation (optional), pairs: OptSetup's properties by name
//                     ("ObjectiveType" 1 maximize / 2 minimize / 3 target, "Statistic", "StatisticValue1", ...)
//   Requirement       as Objective, with "Statistic", "StatisticValue1", "Condition", "ConditionValue1", ...
//   Constraint        D name, E the equation over decision variable names ("Qty + Price <= 100")
//   Run Preference    D the preference's index, E its value
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Microsoft.Office.Interop.Excel;

namespace CrystalBall
{
    internal sealed class Definition
    {
        internal const string SheetName = "CBModel";
        internal static readonly string[] CellKinds = { "Assumption", "Forecast", "Decision Variable" };
        static readonly string[] Kinds = CellKinds.Concat(new[] { "Correlation", "Objective", "Requirement", "Constraint", "Run Preference" }).ToArray();

        internal int Row;
        internal string Kind, Sheet, Cell, Name;
        internal object Detail;
        internal readonly List<KeyValuePair<string, object>> Pairs = new List<KeyValuePair<string, object>>();

        internal bool Is(string kind) => string.Equals(Kind, kind, StringComparison.OrdinalIgnoreCase);

        /// <summary>The value of the pair with this label, or null.</summary>
        internal object this[string label] =>
            Pairs.Where(p => string.Equals(p.Key, label, StringComparison.OrdinalIgnoreCase)).Select(p => p.Value).FirstOrDefault();

        /// <summary>Of a decision variable: 0 continuous, 1 discrete, 2 binary; -1 for another word.</summary>
        internal int DecisionType => Array.FindIndex(new[] { "Continuous", "Discrete", "Binary" }, t => string.Equals(t, Text(Detail), StringComparison.OrdinalIgnoreCase));

        internal double Number(string label) => Convert.ToDouble(this[label] ?? 0, CultureInfo.InvariantCulture);

        /// <summary>The definition's cell in the workbook.</summary>
        internal Range At(Workbook book) => book.Sheets[Sheet].Range(Cell);

        /// <summary>A reference of this definition's sheet ("C6") or of another one ("Sheet2!C6", "'My sheet'!C6").</summary>
        internal Range Other(Workbook book, string reference)
        {
            int bang = reference.LastIndexOf('!');
            var sheet = bang < 0 ? Sheet : reference.Substring(0, bang).Trim('\'');
            return book.Sheets[sheet].Range(reference.Substring(bang + 1));
        }

        internal static Worksheet ModelSheet(Workbook book) =>
            book.Sheets.Cast<Worksheet>().FirstOrDefault(s => string.Equals(s.Name, SheetName, StringComparison.OrdinalIgnoreCase));

        /// <summary>Every definition of the workbook, in sheet order; none when it has no model sheet. Throws for a
        /// row of an unknown kind or a cell definition without its cell.</summary>
        internal static List<Definition> Read(Workbook book)
        {
            var list = new List<Definition>();
            var sheet = ModelSheet(book);
            if (sheet == null) return list;
            var used = sheet.UsedRange;
            int last = used.Row + used.Rows.Count - 1, lastCol = used.Column + used.Columns.Count - 1;
            for (int r = 2; r <= last; r++)
            {
                Func<int, object> at = c => ((Range)sheet.Cells[r, c]).Value2;
                var kind = Convert.ToString(at(1), CultureInfo.InvariantCulture)?.Trim();
                if (string.IsNullOrEmpty(kind)) continue;
                var d = new Definition
                {
                    Row = r, Kind = Kinds.FirstOrDefault(k => string.Equals(k, kind, StringComparison.OrdinalIgnoreCase)),
                    Sheet = Text(at(2)), Cell = Text(at(3)), Name = Text(at(4)), Detail = at(5)
                };
                if (d.Kind == null) throw new ArgumentException(SheetName + "!A" + r + ": unknown kind '" + kind + "'.");
                if ((CellKinds.Contains(d.Kind) || d.Is("Correlation")) && (d.Sheet == "" || d.Cell == ""))
                    throw new ArgumentException(SheetName + "!A" + r + ": a " + d.Kind + " needs its sheet and cell.");
                if (d.Is("Decision Variable") && d.DecisionType < 0)
                    throw new ArgumentException(SheetName + "!E" + r + ": a decision variable is Continuous, Discrete or Binary.");
                for (int c = 6; c < lastCol; c += 2)
                    if (Text(at(c)) != "") d.Pairs.Add(new KeyValuePair<string, object>(Text(at(c)), at(c + 1)));
                list.Add(d);
            }
            return list;
        }

        /// <summary>Deletes the rows of the definitions, the lowest first.</summary>
        internal static void Remove(Workbook book, IEnumerable<Definition> gone)
        {
            var sheet = ModelSheet(book);
            foreach (var d in gone.OrderByDescending(d => d.Row)) sheet.Range("A" + d.Row).EntireRow.Delete();
        }

        internal static string Text(object v) => Convert.ToString(v, CultureInfo.InvariantCulture)?.Trim() ?? "";
    }
}
