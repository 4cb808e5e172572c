// Stand-in for the optimisation engine com.qualavan.optquest: a plain random search within the
// variables' bounds that keeps the engine's evaluate/complete protocol, feasibility, ranking,
// efficient frontier and counters. Optimize runs on the caller's thread, so the callbacks do too.
// Termination reasons (GetTerminationReason): 0 none yet, 1 maximum iterations, 2 maximum time,
// 3 StopOptimization, 4 no new solution could be generated (with SetCannotGenerateAsTermReason(true)),
// 5 an exception thrown by a callback. Error numbers: see Model.cs.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using static System.FormattableString;

namespace com.qualavan.optquest
{
    public class COptQuestOptimization
    {
        internal readonly List<COptQuestVariable> Variables = new List<COptQuestVariable>();
        internal readonly List<COptQuestConstraint> Constraints = new List<COptQuestConstraint>();
        internal readonly List<COptQuestRequirement> Requirements = new List<COptQuestRequirement>();
        private readonly List<COptQuestObjective> objectives = new List<COptQuestObjective>();
        private readonly Queue<COptQuestSolution> suggested = new Queue<COptQuestSolution>();
        private readonly Dictionary<int, COptQuestSolution> history = new Dictionary<int, COptQuestSolution>();
        private readonly HashSet<string> seen = new HashSet<string>();
        private readonly List<COptQuestSolution> ranked = new List<COptQuestSolution>();     // best first
        private readonly List<COptQuestSolution> frontier = new List<COptQuestSolution>();
        private readonly Stopwatch watch = new Stopwatch();
        private readonly object gate = new object();
        private Random rng = new Random();
        private int evaluate, maxIter = 100, maxTime, addIter, addTime, dbSize;
        private int iteration, completed, feasible, infeasible, reason;
        private bool userStop, cannotGenerateAsTerm, useInfeasibilityIndex, running;
        private volatile bool stop;
        private string setupLog, solutionLog;
        internal int LicenseID;
        internal bool EnglishOnly;

        public virtual void Evaluate(COptQuestSolution solution) { }
        public virtual void MonitorStatus(COptQuestSolution solution) { }
        public virtual void EfficientFrontier(COptQuestSolution solution) { }

        public void SetEvaluate(int mode) { evaluate = mode; }
        public void SetLicenseID(int license) { LicenseID = license; }
        public void SetMaximumIterations(int iterations) { maxIter = iterations; }
        public void SetMaximumTime(int seconds) { maxTime = seconds; }
        public void SetAdditionalIterations(int iterations) { addIter = iterations; }
        public void SetAdditionalTime(int seconds) { addTime = seconds; }
        public void SetUserControlledStop(bool onOff) { userStop = onOff; }
        public void SetDataBaseSize(int solutions) { dbSize = solutions; }
        public void SetRandomSeed(int seed) { rng = new Random(seed); }
        public void LogSetup(string path) { setupLog = path; }
        public void LogSolutions(string path) { solutionLog = path; }
        public void UseEnglishOnly(bool onOff) { EnglishOnly = onOff; }
        public void SetCannotGenerateAsTermReason(bool onOff) { cannotGenerateAsTerm = onOff; }
        public void SetUseInfeasibilityIndex(bool onOff) { useInfeasibilityIndex = onOff; }

        private static COptQuestException Twice() { return new COptQuestException(COptQuestException.ADDED_TWICE, "Added twice"); }

        public void AddVariable(COptQuestVariable variable)
        {
            if (Variables.Contains(variable)) throw Twice();
            if (FindVariable(variable.Name) != null)
                throw new COptQuestException(COptQuestException.BAD_NAME, "Duplicate variable name " + variable.Name);
            Variables.Add(variable);
            List<COptQuestVariable> perm = Variables.Where(v => v is COptQuestPermutationVariable).ToList();
            foreach (COptQuestVariable v in perm) v.Ub = perm.Count;
        }

        public void AddConstraint(COptQuestConstraint constraint)
        {
            if (Constraints.Contains(constraint)) throw Twice();
            Constraints.Add(constraint);
            if (constraint is COptQuestStringConstraint) ((COptQuestStringConstraint)constraint).Owner = this;
        }

        public void RemoveConstraint(COptQuestConstraint constraint) { Constraints.Remove(constraint); }

        public void AddRequirement(COptQuestRequirement requirement)
        {
            if (Requirements.Contains(requirement)) throw Twice();
            Requirements.Add(requirement);
        }

        public void AddObjective(COptQuestObjective objective)
        {
            if (objectives.Contains(objective)) throw Twice();
            objectives.Add(objective);
        }

        internal COptQuestVariable FindVariable(string name) { return Variables.FirstOrDefault(v => v.Name == name); }

        internal HashSet<string> VariableNames() { return new HashSet<string>(Variables.Select(v => v.Name)); }

        private IEnumerable<COptQuestObjective> AllObjectives()
        {
            return objectives.Concat(objectives.OfType<COptQuestWeightedMultiObjective>().SelectMany(w => w.Terms.Select(t => t.Item1)));
        }

        public void CheckOptimization()
        {
            if (Variables.Count == 0) throw new COptQuestException(COptQuestException.NO_VARIABLES, "The model has no variables");
            if (objectives.Count == 0) throw new COptQuestException(COptQuestException.NO_OBJECTIVE, "The model has no objective");
            foreach (COptQuestStringConstraint c in Constraints.OfType<COptQuestStringConstraint>()) c.CheckExpression();
            foreach (COptQuestStringObjective o in AllObjectives().OfType<COptQuestStringObjective>()) o.Expression.CheckNames(VariableNames());
        }

        public void Optimize()
        {
            CheckOptimization();
            if (running) throw new COptQuestException(COptQuestException.RUNNING, "Optimize is already running");
            history.Clear(); seen.Clear(); ranked.Clear(); frontier.Clear();
            iteration = completed = feasible = infeasible = 0;
            watch.Reset();
            if (setupLog != null)
                File.WriteAllLines(setupLog, Variables.Select(v => Invariant($"Variable {v.Name} [{v.Lb}, {v.Ub}] step {v.Step}"))
                    .Concat(Constraints.Select(c => "Constraint " + c.Name))
                    .Concat(Requirements.Select(r => Invariant($"Requirement {r.Name} [{r.Lb}, {r.Ub}]")))
                    .Concat(objectives.Select(o => (o.Maximize ? "Maximize " : "Minimize ") + o.Name)));
            if (solutionLog != null)
                File.WriteAllText(solutionLog, string.Join(",", new[] { "Iteration" }.Concat(Variables.Select(v => v.Name))
                    .Concat(objectives.Select(o => o.Name)).Concat(new[] { "Feasible" })) + Environment.NewLine);
            Run();
        }

        /// <summary>Goes on with the same history and numbering, the limits raised by the additional ones.</summary>
        public void ContinueOptimize()
        {
            if (maxIter > 0) maxIter += addIter;
            if (maxTime > 0) maxTime += addTime;
            Run();
        }

        public void OptimizeAdditional() { ContinueOptimize(); }

        public void StopOptimization()
        {
            lock (gate) { stop = true; Monitor.PulseAll(gate); }
        }

        public void EvaluateComplete(COptQuestSolution solution)
        {
            lock (gate) { solution.Completed = true; Monitor.PulseAll(gate); }
        }

        private int Ended()
        {
            return stop ? 3 : userStop ? 0 : maxIter > 0 && completed >= maxIter ? 1 : maxTime > 0 && watch.Elapsed.TotalSeconds >= maxTime ? 2 : 0;
        }

        private void Run()
        {
            if (running) throw new COptQuestException(COptQuestException.RUNNING, "Optimize is already running");
            running = true; stop = false; reason = 0;
            watch.Start();
            try
            {
                while ((reason = Ended()) == 0)
                {
                    COptQuestSolution s = suggested.Count > 0 ? suggested.Dequeue() : Generate();
                    if (s == null) { reason = 4; break; }
                    s.Iteration = ++iteration;
                    history[iteration] = s;
                    seen.Add(Key(s));
                    if (evaluate != 0)
                    {
                        Evaluate(s);
                        lock (gate) while (!s.Completed && Ended() == 0) Monitor.Wait(gate, 100);
                    }
                    else s.Completed = true;
                    if (!s.Completed) { reason = Ended(); break; }
                    Finish(s);
                }
            }
            catch { reason = 5; throw; }
            finally { running = false; watch.Stop(); }
        }

        private void Finish(COptQuestSolution s)
        {
            s.StoreObjectives(AllObjectives());
            s.Violated = s.Rejected ? double.PositiveInfinity : s.Violation();
            bool ok = s.Violated == 0;
            completed++;
            if (ok) feasible++; else infeasible++;
            if (!s.Rejected && !double.IsNaN(Score(s)) && (ok || useInfeasibilityIndex))
            {
                int i = ranked.FindIndex(r => Better(s, r));
                ranked.Insert(i < 0 ? ranked.Count : i, s);
                if (dbSize > 0 && ranked.Count > dbSize) ranked.RemoveAt(dbSize);
            }
            if (solutionLog != null)
                File.AppendAllText(solutionLog, string.Join(",", new[] { s.Iteration.ToString() }
                    .Concat(Variables.Select(v => Invariant($"{s.GetVariableValue(v)}"))).Concat(objectives.Select(o => Invariant($"{s.GetObjectiveValue(o)}")))
                    .Concat(new[] { ok.ToString() })) + Environment.NewLine);
            bool front = ok && EnterFrontier(s);
            MonitorStatus(s);
            if (front) EfficientFrontier(s);
        }

        /// <summary>The primary objective's value, smaller is better: the weighted objective if any, else the first.</summary>
        private double Score(COptQuestSolution s)
        {
            COptQuestObjective o = objectives.OfType<COptQuestWeightedMultiObjective>().FirstOrDefault() ?? objectives[0];
            return o.Maximize ? -s.GetObjectiveValue(o) : s.GetObjectiveValue(o);
        }

        private bool Better(COptQuestSolution a, COptQuestSolution b)
        {
            if ((a.Violated == 0) != (b.Violated == 0)) return a.Violated == 0;
            return a.Violated == 0 ? Score(a) < Score(b) : a.Violated < b.Violated;
        }

        /// <summary>A feasible solution enters the frontier when no member is at least as good in every
        /// top-level objective; the members it beats leave.</summary>
        private bool EnterFrontier(COptQuestSolution s)
        {
            double[] f = Signed(s);
            if (f.Any(double.IsNaN) || frontier.Any(o => Covers(Signed(o), f))) return false;
            frontier.RemoveAll(o => Covers(f, Signed(o)));
            frontier.Add(s);
            return true;
        }

        private double[] Signed(COptQuestSolution s)
        {
            return objectives.Select(o => o.Maximize ? -s.GetObjectiveValue(o) : s.GetObjectiveValue(o)).ToArray();
        }

        private static bool Covers(double[] a, double[] b) { return a.Zip(b, (x, y) => x <= y).All(t => t); }

        internal void Drop(COptQuestSolution s) { ranked.Remove(s); frontier.Remove(s); }

        private string Key(COptQuestSolution s) { return string.Join(",", Variables.Select(v => s.GetVariableValue(v).ToString("R"))); }

        private double Gauss() { return Math.Sqrt(-2 * Math.Log(1 - rng.NextDouble())) * Math.Cos(2 * Math.PI * rng.NextDouble()); }

        /// <summary>A new point: uniform within the bounds, or half the time near the best so far; it must meet the
        /// linear constraints and not repeat an evaluated point. Null when 100 tries fail and that ends the run.</summary>
        private COptQuestSolution Generate()
        {
            COptQuestSolution best = GetBestSolution(), s = null;
            List<COptQuestVariable> perm = Variables.Where(v => v is COptQuestPermutationVariable).ToList();
            for (int tries = 0; tries < 100; tries++)
            {
                s = new COptQuestSolution(this);
                bool near = best != null && rng.NextDouble() < 0.5;
                double scale = 0.1 * rng.NextDouble();
                foreach (COptQuestVariable v in Variables.Except(perm).Where(v => !(v is COptQuestUserControlledVariable)))
                    s.SetVariableValue(v, v.Snap(near ? best.GetVariableValue(v) + Gauss() * scale * (v.Ub - v.Lb) : v.Lb + rng.NextDouble() * (v.Ub - v.Lb)));
                double[] order = near ? perm.Select(best.GetVariableValue).ToArray() : perm.Select(v => rng.NextDouble()).ToArray();
                if (near && order.Length > 1)
                {
                    int i = rng.Next(order.Length), j = rng.Next(order.Length);
                    double t = order[i]; order[i] = order[j]; order[j] = t;
                }
                else if (!near)
                    order = order.Select(r => (double)order.Count(o => o <= r)).ToArray();   // ranks of random keys: a shuffle of 1..k
                for (int i = 0; i < perm.Count; i++) s.SetVariableValue(perm[i], order[i]);
                if (Constraints.All(c => c is COptQuestStringConstraint || c.Violation(s) == 0) && !seen.Contains(Key(s))) return s;
            }
            return cannotGenerateAsTerm ? null : s;
        }

        public int GetTerminationReason() { return reason; }
        public int GetElapsedTime() { return (int)watch.Elapsed.TotalSeconds; }
        public int GetNumberofCompletedIterations() { return completed; }
        public int GetNumberOfFeasibleSolutions() { return feasible; }
        public int GetNumberOfInfeasibleSolutions() { return infeasible; }
        public COptQuestSolution GetBestSolution() { return GetNthBestSolution(1); }
        public COptQuestSolution GetNthBestSolution(int nth) { return nth >= 1 && nth <= ranked.Count ? ranked[nth - 1] : null; }
        public int GetNumberEfficientFrontier() { return frontier.Count; }
        public COptQuestSolution GetNthEfficientFrontier(int nth) { return nth >= 1 && nth <= frontier.Count ? frontier[nth - 1] : null; }
        public bool IsNthEfficientFrontierFeasible(int nth) { COptQuestSolution s = GetNthEfficientFrontier(nth); return s != null && s.IsFeasible(); }

        public COptQuestSolution GetIterationSolution(int iteration)
        {
            COptQuestSolution s;
            return history.TryGetValue(iteration, out s) ? s : null;
        }

        public COptQuestSolution CreateSolution() { return new COptQuestSolution(this); }

        /// <summary>Queues a solution to be evaluated first at the next run; values are clamped and snapped,
        /// and those left unset are drawn at random.</summary>
        public void AddSuggestedSolution(COptQuestSolution solution)
        {
            foreach (COptQuestVariable v in Variables.Where(v => !(v is COptQuestUserControlledVariable)))
            {
                double x = solution.GetVariableValue(v);
                solution.SetVariableValue(v, v.Snap(double.IsNaN(x) ? v.Lb + rng.NextDouble() * (v.Ub - v.Lb) : x));
            }
            suggested.Enqueue(solution);
        }
    }
}
