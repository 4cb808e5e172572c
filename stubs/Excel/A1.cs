// Stand-in for Excel: cell areas and A1 reference text, read and written as the host's object model does.
using System;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;

namespace Microsoft.Office.Interop.Excel
{
    /// <summary>A rectangle of cells, rows and columns counted from 1.</summary>
    internal struct Area
    {
        internal const int MaxRow = 1048576, MaxCol = 16384;
        internal readonly int R1, C1, R2, C2;

        internal Area(int r1, int c1, int r2, int c2)
        {
            R1 = Math.Min(r1, r2); R2 = Math.Max(r1, r2); C1 = Math.Min(c1, c2); C2 = Math.Max(c1, c2);
        }

        internal int Rows => R2 - R1 + 1;
        internal int Cols => C2 - C1 + 1;
        internal bool Valid => R1 >= 1 && C1 >= 1 && R2 <= MaxRow && C2 <= MaxCol;
        internal bool Contains(int r, int c) => r >= R1 && r <= R2 && c >= C1 && c <= C2;
        internal bool Contains(Area a) => Contains(a.R1, a.C1) && Contains(a.R2, a.C2);
        internal bool Overlaps(Area a) => a.R1 <= R2 && a.R2 >= R1 && a.C1 <= C2 && a.C2 >= C1;
        internal static Area Join(Area a, Area b) =>
            new Area(Math.Min(a.R1, b.R1), Math.Min(a.C1, b.C1), Math.Max(a.R2, b.R2), Math.Max(a.C2, b.C2));
    }

    internal static class A1
    {
        static readonly Regex CellRef = new Regex(@"^\$?([A-Za-z]{1,3})\$?([0-9]{1,7})$");
        static readonly Regex ColRef = new Regex(@"^\$?([A-Za-z]{1,3})$");
        static readonly Regex RowRef = new Regex(@"^\$?([0-9]{1,7})$");
        // A relative or absolute cell reference inside formula text (not part of a longer name or a call).
        static readonly Regex FormulaRef = new Regex(@"(?<![A-Za-z0-9_.'])(\$?)([A-Za-z]{1,3})(\$?)([0-9]{1,7})(?![A-Za-z0-9_(.!])");

        internal static Exception Fail(string message) => new COMException(message);

        internal static string ColumnName(int c)
        {
            var s = "";
            for (; c > 0; c = (c - 1) / 26) s = (char)('A' + (c - 1) % 26) + s;
            return s;
        }

        internal static int ColumnNumber(string s)
        {
            int n = 0;
            foreach (var ch in s.ToUpperInvariant()) n = n * 26 + ch - 'A' + 1;
            return n;
        }

        /// <summary>Reads "B7", "$A$1:$C$3", "A:E" or "1:3"; null when the text is none of these.</summary>
        internal static Area? Parse(string s)
        {
            var parts = s.Trim().Split(':');
            if (parts.Length > 2) return null;
            Area? a = Point(parts[0]), b = parts.Length == 2 ? Point(parts[1]) : a;
            if (a != null && b != null) return Area.Join(a.Value, b.Value);
            if (parts.Length == 1) return null;
            Match ca = ColRef.Match(parts[0]), cb = ColRef.Match(parts[1]);
            if (ca.Success && cb.Success)
                return Check(new Area(1, ColumnNumber(ca.Groups[1].Value), Area.MaxRow, ColumnNumber(cb.Groups[1].Value)));
            Match ra = RowRef.Match(parts[0]), rb = RowRef.Match(parts[1]);
            if (ra.Success && rb.Success)
                return Check(new Area(int.Parse(ra.Groups[1].Value), 1, int.Parse(rb.Groups[1].Value), Area.MaxCol));
            return null;
        }

        static Area? Point(string s)
        {
            var m = CellRef.Match(s.Trim());
            if (!m.Success) return null;
            int c = ColumnNumber(m.Groups[1].Value), r = int.Parse(m.Groups[2].Value);
            return Check(new Area(r, c, r, c));
        }

        static Area? Check(Area a) => a.Valid ? a : (Area?)null;

        internal static string Format(Area a, bool rowAbsolute, bool columnAbsolute)
        {
            string cd = columnAbsolute ? "$" : "", rd = rowAbsolute ? "$" : "";
            if (a.R1 == 1 && a.R2 == Area.MaxRow) return cd + ColumnName(a.C1) + ":" + cd + ColumnName(a.C2);
            if (a.C1 == 1 && a.C2 == Area.MaxCol) return rd + a.R1 + ":" + rd + a.R2;
            var s = cd + ColumnName(a.C1) + rd + a.R1;
            return a.Rows == 1 && a.Cols == 1 ? s : s + ":" + cd + ColumnName(a.C2) + rd + a.R2;
        }

        /// <summary>A sheet name as a reference writes it, quoted unless it is a plain word that cannot be read as a cell.</summary>
        internal static string QuoteSheet(string name) =>
            Regex.IsMatch(name, @"^[A-Za-z_][A-Za-z0-9_.]*$") && Parse(name) == null ? name : "'" + name.Replace("'", "''") + "'";

        /// <summary>Splits "Sheet1!A1" or "'My sheet'!A1" into the sheet name (null when there is none) and the rest.</summary>
        internal static string SplitSheet(string s, out string rest)
        {
            s = s.Trim();
            rest = s;
            int bang;
            if (s.StartsWith("'"))
            {
                int i = 1;
                while (i < s.Length && !(s[i] == '\'' && (i + 1 == s.Length || s[i + 1] != '\''))) i += s[i] == '\'' ? 2 : 1;
                if (i + 1 >= s.Length || s[i + 1] != '!') return null;
                rest = s.Substring(i + 2);
                return s.Substring(1, i - 1).Replace("''", "'");
            }
            if ((bang = s.LastIndexOf('!')) < 0) return null;
            rest = s.Substring(bang + 1);
            return s.Substring(0, bang);
        }

        /// <summary>Moves the relative cell references of a formula by rows and columns, outside text literals,
        /// as a shared formula of a file is copied from its first cell to the others.</summary>
        internal static string Shift(string formula, int rows, int cols)
        {
            var parts = formula.Split('"');
            for (int i = 0; i < parts.Length; i += 2)
                parts[i] = FormulaRef.Replace(parts[i], m =>
                {
                    int c = ColumnNumber(m.Groups[2].Value), r = int.Parse(m.Groups[4].Value);
                    if (c > Area.MaxCol || r > Area.MaxRow) return m.Value;
                    if (m.Groups[1].Value == "") c += cols;
                    if (m.Groups[3].Value == "") r += rows;
                    return m.Groups[1].Value + ColumnName(c) + m.Groups[3].Value + r;
                });
            return string.Join("\"", parts);
        }
    }
}
