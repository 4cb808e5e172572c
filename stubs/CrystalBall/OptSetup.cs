// Stand-in for Crystal Ball's Dev Kit object OptSetup, which CreateObject("Decisioneering.CB.CBCOMDevKit.OptSetup")
// makes: the optimiser setup of a workbook's model (its decision variables, and the Objective, Requirement and
// Constraint rows of the definitions sheet, whose label/value pairs are the properties by name; see Definitions.cs).
// It reads the workbook of the Crystal Ball add-in running in Excel (AddIn.Load).
using System;
using System.Collections;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.Office.Interop.Excel;

namespace CrystalBall
{
    [ComVisible(true), ProgId("Decisioneering.CB.CBCOMDevKit.OptSetup")]
    public class OptSetup
    {
        readonly AddIn addIn = AddIn.Running ?? throw new InvalidOperationException("Crystal Ball is not running.");
        string primary;

        /// <summary>The name of the workbook whose model is read; the active workbook until it is set.</summary>
        public string PrimaryWorkbook
        {
            get { return primary ?? addIn.App.ActiveWorkbook?.Name; }
            set { primary = addIn.App.Workbooks[value].Name; }
        }

        Workbook Book => addIn.App.Workbooks[PrimaryWorkbook];

        public IEnumerable Decisions => Definition.Read(Book).Where(d => d.Is("Decision Variable")).Select(d => new Decision(d)).ToList();
        public IEnumerable Objectives => Definition.Read(Book).Where(d => d.Is("Objective")).Select(d => new Objective(d, Book)).ToList();
        public IEnumerable Requirements => Definition.Read(Book).Where(d => d.Is("Requirement")).Select(d => new Requirement(d, Book)).ToList();
        public IEnumerable Constraints => Definition.Read(Book).Where(d => d.Is("Constraint")).Select(d => new Constraint(d)).ToList();
    }

    public class Decision
    {
        internal Decision(Definition d)
        {
            DisplayName = d.Name; DecisionType = d.DecisionType;
            LowerBound = d.Number("Lower bound"); UpperBound = d.Number("Upper bound"); Step = d.Number("Step");
        }

        public string DisplayName { get; }
        /// <summary>0 continuous, 1 discrete, 2 binary.</summary>
        public int DecisionType { get; }
        public double LowerBound { get; }
        public double UpperBound { get; }
        public double Step { get; }
    }

    /// <summary>What objectives and requirements share: a statistic of a forecast.</summary>
    public abstract class ForecastGoal
    {
        internal readonly Definition Def;

        internal ForecastGoal(Definition d, Workbook book)
        {
            Def = d;
            if (d.Sheet != "" && d.Cell != "") Forecast = d.At(book);
        }

        public string DisplayName => Def.Name;
        public string Equation => Definition.Text(Def.Detail);
        /// <summary>The forecast's cell, or null.</summary>
        public Range Forecast { get; }
        public int Statistic => (int)Def.Number("Statistic");
        public double StatisticValue1 => Def.Number("StatisticValue1");
        public double StatisticValue2 => Def.Number("StatisticValue2");
    }

    public class Objective : ForecastGoal
    {
        internal Objective(Definition d, Workbook book) : base(d, book) { }

        /// <summary>1 maximize, 2 minimize, 3 target.</summary>
        public int ObjectiveType => (int)Def.Number("ObjectiveType");
        public double TargetValue => Def.Number("TargetValue");
    }

    public class Requirement : ForecastGoal
    {
        internal Requirement(Definition d, Workbook book) : base(d, book) { }

        public int Condition => (int)Def.Number("Condition");
        public double ConditionValue1 => Def.Number("ConditionValue1");
        public double ConditionValue2 => Def.Number("ConditionValue2");
    }

    public class Constraint
    {
        internal Constraint(Definition d)
        {
            DisplayName = d.Name; Equation = Definition.Text(d.Detail); ConstraintType = (int)d.Number("ConstraintType");
        }

        public string DisplayName { get; }
        public int ConstraintType { get; }
        public string Equation { get; }
    }
}
