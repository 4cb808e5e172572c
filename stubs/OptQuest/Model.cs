// Stand-in for the optimisation engine com.qualavan.optquest: the model's parts (variables,
// requirements, constraints, objectives) and the engine's exception.
// Error numbers: -11001 bad bounds or step, -11002 empty or duplicate name, -11003 bad expression,
// -11004 unknown name or value that cannot be evaluated, -11005 no variables, -11006 no objective,
// -11007 optimisation already running, -11044 part added twice.
using System;
using System.Collections.Generic;
using System.Linq;

namespace com.qualavan.optquest
{
    public class COptQuestException : Exception
    {
        internal const int BAD_BOUNDS = -11001, BAD_NAME = -11002, BAD_EXPRESSION = -11003, UNKNOWN_NAME = -11004,
            NO_VARIABLES = -11005, NO_OBJECTIVE = -11006, RUNNING = -11007, ADDED_TWICE = -11044;
        private readonly int number;

        public COptQuestException(int number, string message) : base(message) { this.number = number; }

        public int ErrorNumber() { return number; }
    }

    public abstract class COptQuestVariable
    {
        internal readonly string Name;
        internal double Lb, Ub, Step;   // Step 0: continuous

        protected COptQuestVariable(string name, double lb, double ub, double step)
        {
            if (string.IsNullOrEmpty(name))
                throw new COptQuestException(COptQuestException.BAD_NAME, "A variable needs a name");
            if (!(lb <= ub) || step < 0 || double.IsNaN(step))
                throw new COptQuestException(COptQuestException.BAD_BOUNDS, "Bad bounds or step for " + name);
            Name = name; Lb = lb; Ub = ub; Step = step;
        }

        /// <summary>Clamps a value into the bounds and onto the step grid.</summary>
        internal double Snap(double x)
        {
            x = Math.Max(Lb, Math.Min(Ub, x));
            if (Step == 0) return x;
            double k = Math.Round((x - Lb) / Step);
            return Lb + k * Step > Ub ? Lb + (k - 1) * Step : Lb + k * Step;
        }
    }

    public class COptQuestContinuousVariable : COptQuestVariable
    {
        public COptQuestContinuousVariable(string name, double lb, double ub) : base(name, lb, ub, 0) { }
    }

    /// <summary>Values lb + k·step within the bounds; a step that is not positive is refused.</summary>
    public class COptQuestDiscreteVariable : COptQuestVariable
    {
        public COptQuestDiscreteVariable(string name, double lb, double ub, double step) : base(name, lb, ub, step > 0 ? step : -1) { }
    }

    /// <summary>Values lb + k·step within the bounds; a step that is not positive is refused.</summary>
    public class COptQuestDesignVariable : COptQuestVariable
    {
        public COptQuestDesignVariable(string name, double lb, double ub, double step) : base(name, lb, ub, step > 0 ? step : -1) { }
    }

    public class COptQuestIntegerVariable : COptQuestVariable
    {
        public COptQuestIntegerVariable(string name, double lb, double ub) : base(name, Math.Ceiling(lb), Math.Floor(ub), 1) { }
    }

    public class COptQuestBinaryVariable : COptQuestVariable
    {
        public COptQuestBinaryVariable(string name) : base(name, 0, 1, 1) { }
    }

    /// <summary>The permutation variables of a model together take the values 1..k in some order.</summary>
    public class COptQuestPermutationVariable : COptQuestVariable
    {
        public COptQuestPermutationVariable(string name) : base(name, 1, 1, 1) { }
    }

    /// <summary>Never generated: the client sets its value while evaluating.</summary>
    public class COptQuestUserControlledVariable : COptQuestVariable
    {
        public COptQuestUserControlledVariable(string name) : base(name, double.NegativeInfinity, double.PositiveInfinity, 0) { }
    }

    public abstract class COptQuestRequirement
    {
        internal readonly string Name;
        internal readonly double Lb, Ub;
        internal double Tolerance;

        protected COptQuestRequirement(string name, double lb, double ub)
        {
            if (!(lb <= ub))
                throw new COptQuestException(COptQuestException.BAD_BOUNDS, "Bad bounds for requirement " + name);
            Name = name; Lb = lb; Ub = ub;
        }

        public void SetTolerance(double tolerance) { Tolerance = tolerance; }

        /// <summary>How far a value lies outside the bounds; an unset value is infinitely far.</summary>
        internal double Violation(double v)
        {
            return double.IsNaN(v) ? double.PositiveInfinity : Math.Max(0, Lb - Tolerance - v) + Math.Max(0, v - Ub - Tolerance);
        }
    }

    public class COptQuestLowerRequirement : COptQuestRequirement
    {
        public COptQuestLowerRequirement(string name, double lb) : base(name, lb, double.PositiveInfinity) { }
    }

    public class COptQuestUpperRequirement : COptQuestRequirement
    {
        public COptQuestUpperRequirement(string name, double ub) : base(name, double.NegativeInfinity, ub) { }
    }

    public class COptQuestDualRequirement : COptQuestRequirement
    {
        public COptQuestDualRequirement(string name, double lb, double ub) : base(name, lb, ub) { }
    }

    /// <summary>A linear constraint: the sum of coefficient times variable against the right-hand side.</summary>
    public abstract class COptQuestConstraint
    {
        internal readonly string Name;
        internal int Sense;   // -1 <=, 0 =, 1 >=
        private readonly double rhs;
        private readonly List<KeyValuePair<COptQuestVariable, double>> terms = new List<KeyValuePair<COptQuestVariable, double>>();

        protected COptQuestConstraint(string name, int sense, double rhs) { Name = name; Sense = sense; this.rhs = rhs; }

        public void AddVariable(COptQuestVariable variable, double coeff)
        {
            terms.Add(new KeyValuePair<COptQuestVariable, double>(variable, coeff));
        }

        internal virtual double Lhs(COptQuestSolution s) { return terms.Sum(t => t.Value * s.GetVariableValue(t.Key)); }

        internal virtual double Rhs(COptQuestSolution s) { return rhs; }

        internal double Violation(COptQuestSolution s)
        {
            double l = Lhs(s), r = Rhs(s), d = Sense < 0 ? l - r : Sense > 0 ? r - l : Math.Abs(l - r);
            return double.IsNaN(d) ? double.PositiveInfinity : Math.Max(0, d - 1e-6 * Math.Max(1, Math.Abs(r)));
        }
    }

    public class COptQuestGEConstraint : COptQuestConstraint
    {
        public COptQuestGEConstraint(string name, double rhs) : base(name, 1, rhs) { }
    }

    public class COptQuestEQConstraint : COptQuestConstraint
    {
        public COptQuestEQConstraint(string name, double rhs) : base(name, 0, rhs) { }
    }

    public class COptQuestLEConstraint : COptQuestConstraint
    {
        public COptQuestLEConstraint(string name, double rhs) : base(name, -1, rhs) { }
    }

    /// <summary>A constraint written as "lhs op rhs" over the variables' names (op: &lt;=, &lt;, =, ==, &gt;=, &gt;;
    /// the strict ones are taken as their non-strict forms).</summary>
    public class COptQuestStringConstraint : COptQuestConstraint
    {
        internal COptQuestOptimization Owner;
        private readonly Expr expr, lhs, rhs;

        public COptQuestStringConstraint(string name, string expression) : base(name, 0, 0)
        {
            expr = new Expr(expression);
            expr.Split(out lhs, out rhs, out Sense);
        }

        public void CheckExpression() { if (Owner != null) expr.CheckNames(Owner.VariableNames()); }

        public bool IsLinear() { return expr.IsLinear(); }

        public bool HasUserVariables()
        {
            return Owner != null && expr.Names().Any(n => Owner.FindVariable(n) is COptQuestUserControlledVariable);
        }

        internal override double Lhs(COptQuestSolution s) { return lhs.Eval(s.NamedValues()); }

        internal override double Rhs(COptQuestSolution s) { return rhs.Eval(s.NamedValues()); }
    }

    public abstract class COptQuestObjective
    {
        internal string Name;
        internal bool Maximize;

        public void SetName(string name) { Name = name; }
        public void SetMaximize() { Maximize = true; }
        public void SetMinimize() { Maximize = false; }

        /// <summary>The value the engine works out itself when the client has set none (NaN: none).</summary>
        internal virtual double Compute(COptQuestSolution s) { return double.NaN; }
    }

    public class COptQuestUserControlledObjective : COptQuestObjective
    {
        public COptQuestUserControlledObjective(string name) { Name = name; }
    }

    public class COptQuestStringObjective : COptQuestObjective
    {
        internal readonly Expr Expression;

        public COptQuestStringObjective(string expression) { Expression = new Expr(expression); }

        internal override double Compute(COptQuestSolution s) { return Expression.Eval(s.NamedValues()); }
    }

    /// <summary>Combines sub-objectives into one value: coeff·f, a penalty coeff·|f−goal|, or coeff·(f−min)/(max−min);
    /// f counts negatively where the sub-objective's direction is opposite to this one's.</summary>
    public class COptQuestWeightedMultiObjective : COptQuestObjective
    {
        internal readonly List<Tuple<COptQuestObjective, Func<double, double>>> Terms = new List<Tuple<COptQuestObjective, Func<double, double>>>();

        public COptQuestWeightedMultiObjective(string name) { Name = name; }

        private double Sign(COptQuestObjective o) { return o.Maximize == Maximize ? 1 : -1; }

        public void AddObjective(COptQuestObjective o, double coeff)
        {
            Terms.Add(Tuple.Create(o, (Func<double, double>)(f => coeff * Sign(o) * f)));
        }

        public void AddObjective(COptQuestObjective o, double coeff, double goal)
        {
            Terms.Add(Tuple.Create(o, (Func<double, double>)(f => (Maximize ? -coeff : coeff) * Math.Abs(f - goal))));
        }

        public void AddObjective(COptQuestObjective o, double coeff, double minObj, double maxObj)
        {
            Terms.Add(Tuple.Create(o, (Func<double, double>)(f => coeff * Sign(o) * (f - minObj) / (maxObj - minObj))));
        }

        internal override double Compute(COptQuestSolution s)
        {
            return Terms.Sum(t => t.Item2(s.GetObjectiveValue(t.Item1)));
        }
    }
}
