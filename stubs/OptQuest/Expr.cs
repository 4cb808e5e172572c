// Stand-in for the optimisation engine com.qualavan.optquest: string expressions over the
// variables' names (NCalc syntax: + - * / ** %, Abs, Sqrt, Pow, Exp, Log, Min, Max; a name that is
// not a plain identifier is written in brackets, e.g. [Sheet1!$B$2]).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using NCalc;

namespace com.qualavan.optquest
{
    internal class Expr
    {
        internal readonly string Text;
        internal readonly LogicalExpression Tree;

        internal Expr(string text) : this(text, Parse(text)) { }

        private Expr(string text, LogicalExpression tree) { Text = text; Tree = tree; }

        private static LogicalExpression Parse(string text)
        {
            try { return new Expression(text ?? "", CultureInfo.InvariantCulture).GetLogicalExpression(); }
            catch (Exception ex) { throw new COptQuestException(COptQuestException.BAD_EXPRESSION, "Bad expression '" + text + "': " + ex.Message); }
        }

        /// <summary>The two sides of a comparison, with its sense: -1 for &lt;= or &lt;, 0 for = or ==, 1 for &gt;= or &gt;.</summary>
        internal void Split(out Expr lhs, out Expr rhs, out int sense)
        {
            BinaryExpression b = Tree as BinaryExpression;
            sense = b == null ? 2 : b.Type == BinaryExpressionType.LesserOrEqual || b.Type == BinaryExpressionType.Lesser ? -1
                : b.Type == BinaryExpressionType.GreaterOrEqual || b.Type == BinaryExpressionType.Greater ? 1 : b.Type == BinaryExpressionType.Equal ? 0 : 2;
            if (sense == 2)
                throw new COptQuestException(COptQuestException.BAD_EXPRESSION, "Not a comparison: '" + Text + "'");
            lhs = new Expr(Text, b.LeftExpression);
            rhs = new Expr(Text, b.RightExpression);
        }

        internal List<string> Names()
        {
            return new Expression(Tree, null, null, CultureInfo.InvariantCulture, null).GetParameterNames();
        }

        /// <summary>Throws when the expression names something that is not a variable.</summary>
        internal void CheckNames(ICollection<string> known)
        {
            string unknown = Names().FirstOrDefault(n => !known.Contains(n));
            if (unknown != null)
                throw new COptQuestException(COptQuestException.UNKNOWN_NAME, "Unknown name '" + unknown + "' in '" + Text + "'");
        }

        internal double Eval(IDictionary<string, double> values)
        {
            Expression e = new Expression(Tree, null, null, CultureInfo.InvariantCulture, null);
            foreach (KeyValuePair<string, double> kv in values)
                e.Parameters[kv.Key] = kv.Value;
            try { return Convert.ToDouble(e.Evaluate(), CultureInfo.InvariantCulture); }
            catch (COptQuestException) { throw; }
            catch (Exception ex) { throw new COptQuestException(COptQuestException.UNKNOWN_NAME, "Cannot evaluate '" + Text + "': " + ex.Message); }
        }

        internal bool IsLinear() { return Degree(Tree) <= 1; }

        // 0 constant, 1 linear, 2 anything else.
        private static int Degree(LogicalExpression e)
        {
            if (e is ValueExpression) return 0;
            if (e is Identifier) return 1;
            UnaryExpression u = e as UnaryExpression;
            if (u != null)
            {
                int d = Degree(u.Expression);
                return u.Type == UnaryExpressionType.Negate || u.Type == UnaryExpressionType.Positive || d == 0 ? d : 2;
            }
            BinaryExpression b = e as BinaryExpression;
            if (b != null)
            {
                int l = Degree(b.LeftExpression), r = Degree(b.RightExpression);
                switch (b.Type)
                {
                    case BinaryExpressionType.Times: return Math.Min(2, l + r);
                    case BinaryExpressionType.Div: return r == 0 ? l : 2;
                    case BinaryExpressionType.Plus: case BinaryExpressionType.Minus:
                    case BinaryExpressionType.LesserOrEqual: case BinaryExpressionType.Lesser:
                    case BinaryExpressionType.GreaterOrEqual: case BinaryExpressionType.Greater:
                    case BinaryExpressionType.Equal: return Math.Max(l, r);
                    default: return l + r == 0 ? 0 : 2;
                }
            }
            Function f = e as Function;
            if (f != null && f.Parameters.All(p => Degree(p) == 0)) return 0;
            return 2;
        }
    }
}
