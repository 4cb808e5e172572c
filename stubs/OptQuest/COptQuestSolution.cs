// Stand-in for the optimisation engine com.qualavan.optquest: one solution, its values and its
// feasibility.
using System;
using System.Collections.Generic;
using System.Linq;

namespace com.qualavan.optquest
{
    public sealed class COptQuestSolution
    {
        private readonly COptQuestOptimization opt;
        private readonly Dictionary<object, double> values = new Dictionary<object, double>();
        internal int Iteration;   // 0 until the engine takes it up
        internal bool Completed, Rejected;
        internal double Violated;   // worked out when the solution is completed

        internal COptQuestSolution(COptQuestOptimization opt) { this.opt = opt; }

        public int GetIteration() { return Iteration; }

        private double Get(object key)
        {
            double v;
            return values.TryGetValue(key, out v) ? v : double.NaN;
        }

        public void SetVariableValue(COptQuestVariable variable, double value) { values[variable] = value; }
        public double GetVariableValue(COptQuestVariable variable) { return Get(variable); }
        public void SetObjectiveValue(COptQuestObjective objective, double value) { values[objective] = value; }
        public void SetRequirementValue(COptQuestRequirement requirement, double value) { values[requirement] = value; }
        public double GetRequirementValue(COptQuestRequirement requirement) { return Get(requirement); }

        /// <summary>The value the client set, else the one the engine works out (string and weighted objectives).</summary>
        public double GetObjectiveValue(COptQuestObjective objective)
        {
            double v;
            return values.TryGetValue(objective, out v) ? v : objective.Compute(this);
        }

        /// <summary>Keeps the engine's own objective values, so they are worked out once.</summary>
        internal void StoreObjectives(IEnumerable<COptQuestObjective> objectives)
        {
            foreach (COptQuestObjective o in objectives)
                values[o] = GetObjectiveValue(o);
        }

        internal Dictionary<string, double> NamedValues()
        {
            return opt.Variables.ToDictionary(v => v.Name, v => Get(v));
        }

        public double GetConstraintLHS(COptQuestStringConstraint constraint) { return constraint.Lhs(this); }
        public double GetConstraintRHS(COptQuestStringConstraint constraint) { return constraint.Rhs(this); }
        public bool IsConstraintFeasible(COptQuestStringConstraint constraint) { return constraint.Violation(this) == 0; }
        public bool IsFeasible(COptQuestRequirement requirement) { return requirement.Violation(Get(requirement)) == 0; }
        public bool IsFeasible() { return !Rejected && Violation() == 0; }

        /// <summary>The sum of how far the solution lies outside the bounds, constraints and requirements.</summary>
        internal double Violation()
        {
            return opt.Variables.Sum(v => Get(v) < v.Lb ? v.Lb - Get(v) : Get(v) > v.Ub ? Get(v) - v.Ub : 0)
                + opt.Constraints.Sum(c => c.Violation(this)) + opt.Requirements.Sum(r => r.Violation(Get(r)));
        }

        public double SolveExpression(string expression)
        {
            Expr e = new Expr(expression);
            e.CheckNames(opt.VariableNames());
            return e.Eval(NamedValues());
        }

        public void RejectSolution()
        {
            Rejected = true;
            opt.Drop(this);
        }
    }
}
