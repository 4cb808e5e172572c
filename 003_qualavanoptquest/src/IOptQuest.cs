/*
 * Defines the COM-facing contract for building and running an optimization. A client registers an
 * IOptQuestEvents listener, declares variables, requirements, constraints and objectives, sets run
 * limits, and then calls Optimize. Most Add methods return an int. The later calls take int IDs
 * for variables, requirements, constraints, objectives and solutions, so COM clients exchange only
 * plain values across the boundary and never engine objects.
 */
using System.Runtime.InteropServices;

namespace qualavan.optquest
{
	/// <summary>
	/// ComVisible exposes the interface to COM. InterfaceIsIUnknown gives it a plain IUnknown
	/// vtable with no IDispatch, so clients must bind early through the vtable rather than by name.
	/// The vtable follows declaration order, so inserting, removing or reordering members shifts
	/// the slots and breaks clients that are already compiled. New members belong at the end.
	/// </summary>
	[ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface IOptQuest
	{
		/// <summary>
		/// Takes the callback interface declared in IOptQuestEvents, whose three methods receive
		/// solution IDs rather than solution objects.
		/// </summary>
		void AddListener(IOptQuestEvents evt);

		int AddContinuousVariable(string name, double lowerBound, double upperBound);
		int AddDiscreteVariable(string name, double lowerBound,  double upperBound, double stepSize);
		int AddBinaryVariable(string name);
		int AddIntegerVariable(string name, double lowerBound, double upperBound);
		int AddDesignVariable(string name, double lowerBound, double upperBound, double stepSize);
		int AddPermutationVariable(string name);
		int AddUserControlledVariable(string name);

		int AddLowerRequirement(string name, double lowerBound);
		int AddUpperRequirement(string name, double upperBound);
		int AddDualRequirement(string name, double lowerBound, double upperBound);
		void SetRequirementTolerance(int reqID, double tolerance);

		int AddStringConstraint(string name, string expression);
		int AddGEConstraint(string name, double rhs);
		int AddEQConstraint(string name, double rhs);
		int AddLEConstraint(string name, double rhs);
		void AddVariableToConstraint(int constraintID, int variableID, double coeff);
		void RemoveConstraint(int constraintID);

		int AddUserControlledObjective(string name, bool setMaximize);
		int AddStringObjective(string name, string expression, bool setMaximize);
		void AddWeightedMultiObjective(string name, bool setMaximize);
		/// <summary>
		/// COM has no method overloading, so these three weighted-objective variants, which differ
		/// by an added goal or a min/max range, are told apart by the suffixes 1, 2 and 3.
		/// </summary>
		int AddStringObjectiveToWeightedMultiObjective1(string name, string expression, bool setMaximize, double coefficient);
		int AddStringObjectiveToWeightedMultiObjective2(string name, string expression, bool setMaximize, double coefficient, double goal);
		int AddStringObjectiveToWeightedMultiObjective3(string name, string expression, bool setMaximize, double coefficient, double minObj, double maxObj);
		int AddUserControlledObjectiveToWeightedMultiObjective1(string name, bool setMaximize, double coefficient);
		int AddUserControlledObjectiveToWeightedMultiObjective2(string name, bool setMaximize, double coefficient, double goal);
		int AddUserControlledObjectiveToWeightedMultiObjective3(string name, bool setMaximize, double coefficient, double minObj, double maxObj);
		/// <summary>
		/// In a COM interface, bool parameters and results marshal by default as VARIANT_BOOL, and
		/// string parameters marshal as BSTR.
		/// </summary>
		bool StringConstraintHasUserVariables(int stringConstraintID);
		bool StringConstraintIsLinear(int stringConstraintID);

		void SetSolutionVariableValue(int solutionID, int variableID, double value);
		double GetSolutionVariableValue(int solutionID, int variableID);
		void SetSolutionRequirementValue(int solutionID, int reqID, double value);
		double GetSolutionRequirementValue(int solutionID, int reqID);
		double GetSolutionConstraintLHSValue(int solutionID, int stringConstraintID);
		double GetSolutionConstraintRHSValue(int solutionID, int stringConstraintID);
		int GetSolutionIteration(int solutionID);
		bool IsSolutionFeasible(int solutionID);
		bool IsSolutionStringConstraintFeasible(int solutionID, int stringConstraintID);
		bool IsSolutionRequirementFeasible(int solutionID, int reqID);
		double SolutionSolveExpression(int solutionID, string expression);
		void RejectSolution(int solutionID);
		void SetSolutionObjectiveValue(int solutionID, int objID, double objValue);
		double GetSolutionObjectiveValue(int solutionID, int objID);

		int GetBestSolution();
		int GetNthBestSolution(int nth);

		void SetLicenseID(int license);
		void SetMaximumIterations(int numIterations);
		void Optimize();
		void EvaluateComplete(int solutionID);
		int GetTerminationReason();
		void StopOptimization();

		void SetMaximumTime(int numSeconds);
		void ContinueOptimize();
		void SetAdditionalIterations(int additonalIterations);
		void SetAdditionalTime(int additionalSeconds);
		void OptimizeAdditional();
		void SetUserControlledStop(bool onOff);
		int GetElapsedTime();

		void SetDatabaseSize(int numSolutions);
		void SetRandomSeed(int seed);
		void LogSetup(string logFilePath);
		void LogSolutions(string logFilePath);
		void UseEnglishOnly(bool onOff);

		int GetNumberofCompletedIterations();
		int GetNumberOfFeasibleSolutions();
		int GetNumberOfInfeasibleSolutions();
		void SetCannotGenerateAsTermReason(bool onOff);

		int GetIterationSolution(int iteration);
		void SetUseInfeasibilityIndex(bool onOff);
		void CheckOptimization();
		int GetNumberEfficientFrontier();
		int GetNthEfficientFrontier(int nth);
		bool IsNthEfficientFrontierFeasible(int nth);
		int CreateSolution();
		void AddSuggestedSolution(int solutionID);
	}

}
