/*
 * Exposes an optimization engine to COM clients through integer handles. Each Add method builds an
 * engine object, registers it with the engine wrapper m_opt, and files it in a per-kind dictionary
 * under a number drawn from one shared counter. Later calls pass those numbers back and are
 * resolved only against the dictionaries for that kind. While the search runs, listeners receive
 * iteration numbers; clients read or write that solution's values by the same number and release
 * it with EvaluateComplete. Engine failures reach the caller as plain exceptions whose message is
 * a negative error code.
 */
using System;
using System.Collections.Generic;

using com.qualavan.optquest;

namespace qualavan.optquest
{
    /// <summary>
    /// With ClassInterfaceType.None no class interface is generated, so COM clients reach this
    /// object only through IOptQuest and the members it declares.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.None)]
    [System.Runtime.InteropServices.ComVisibleAttribute(true)] 
    public class OptQuestServer : IOptQuest
    {
        /// <summary>
        /// Error codes travel as the message text of a plain Exception, so a bad variable ID gives
        /// the message "-16101"; the exception type carries no distinction between errors.
        /// </summary>
        private static int EXCEPT_BADVARID = -16101;
        private static int EXCEPT_BADOBJID = -16102;
        private static int EXCEPT_BADCONSTRAINTID = -16103;
        private static int EXCEPT_BADREQUIREMENTID = -16104;
        private static int EXCEPT_NOWEIGHTEDOBJ = -16105;

        /// <summary>
        /// Stays null until AddWeightedMultiObjective succeeds; the WeightedMultiObjective methods
        /// require it and attach their component objectives to it rather than to m_opt.
        /// </summary>
        private COptQuestWeightedMultiObjective weightedObj = null;

        /// <summary>
        /// Engine wrapper that receives every registered object and performs the search and its
        /// bookkeeping.
        /// </summary>
        private COMOptimization m_opt = null;

        /// <summary>
        /// Each event method walks this list in insertion order and calls every listener once per
        /// entry.
        /// </summary>
        public List<IOptQuestEvents> m_listeners = new List<IOptQuestEvents>();

        /// <summary>
        /// Keys come from uniqueID, so a positive ID appears in at most one of these dictionaries;
        /// a lookup in the wrong dictionary fails and yields that kind's error code.
        /// </summary>
        private Dictionary<int, COptQuestVariable> variables = new Dictionary<int, COptQuestVariable>();
        private Dictionary<int, COptQuestObjective> objectives = new Dictionary<int, COptQuestObjective>();
        private Dictionary<int, COptQuestStringConstraint> stringConstraints = new Dictionary<int, COptQuestStringConstraint>();
        private Dictionary<int, COptQuestConstraint> constraints = new Dictionary<int, COptQuestConstraint>();
        private Dictionary<int, COptQuestRequirement> requirements = new Dictionary<int, COptQuestRequirement>();
        /// <summary>
        /// Keyed by the negative IDs from CreateSolution; an entry lives here only until
        /// AddSuggestedSolution hands it to the engine.
        /// </summary>
        private Dictionary<int, COptQuestSolution> suggestedSolutions = new Dictionary<int,COptQuestSolution>();
        /// <summary>
        /// Keyed by iteration number; filled by EvaluateEvent and emptied per entry by
        /// EvaluateComplete, so it holds the solutions awaiting the client's evaluation.
        /// </summary>
        private Dictionary<int, COptQuestSolution> solutions = new Dictionary<int,COptQuestSolution>();

        /// <summary>
        /// Next handle to issue, starting at 1 so object IDs are positive and suggested-solution
        /// IDs, its negation, are at most -1. Example: after two variables (IDs 1 and 2) it is 3,
        /// CreateSolution returns -3 and the next constraint gets 4.
        /// </summary>
        private int uniqueID = 1;

        public OptQuestServer()
        {
            // The wrapper is built with this server instance; SetEvaluate is called before any
            // variable or objective is added.
            COMOptimization opt = new COMOptimization(this);
	        opt.SetEvaluate(1);
            m_opt = opt;    
        }

        /// <summary>
        /// Internal, so it is not part of the COM surface; it relays a solution to listeners by
        /// iteration number, which clients then pass as a solution ID.
        /// </summary>
        internal void EvaluateEvent(COptQuestSolution solution)
        {
            foreach (IOptQuestEvents evt in m_listeners)
            {
                // The store sits inside the loop, so the solution enters the map only while at
                // least one listener is registered; with none, EvaluateComplete for that iteration
                // throws -12001.
                solutions[solution.GetIteration()] = solution;
                evt.EvaluateEvent(solution.GetIteration());
            }
        }
        /// <summary>
        /// Notifies each listener with the iteration number only; the solution is not stored, so
        /// later lookups reach it through m_opt.GetIterationSolution.
        /// </summary>
        internal void MonitorStatusEvent(COptQuestSolution solution)
        {
            foreach (IOptQuestEvents evt in m_listeners)
            {
                evt.MonitorStatusEvent(solution.GetIteration());
            }
        }
        /// <summary>
        /// Passes only the iteration number; listeners read the solution through the
        /// getSolution-based methods.
        /// </summary>
        internal void EfficientFrontierEvent(COptQuestSolution solution)
        {
            foreach (IOptQuestEvents evt in m_listeners)
            {
                evt.EfficientFrontierEvent(solution.GetIteration());
            }
        }

        /// <summary>
        /// No duplicate check: a listener added twice receives each event twice.
        /// </summary>
        public void AddListener(IOptQuestEvents evt)
        {
            m_listeners.Add(evt);
        }
        /// <summary>
        /// Shared pattern for every Add method: the engine accepts the object first and only then
        /// is it filed and the counter advanced, so an object the engine rejects consumes no ID.
        /// </summary>
        public int AddContinuousVariable(String name, double lowerBound, double upperBound)
	    {
            try
            {
                COptQuestVariable opVar = new COptQuestContinuousVariable( name, lowerBound, upperBound );
                m_opt.AddVariable(opVar);
                variables.Add(uniqueID, opVar);
                ++uniqueID;
                // Returns the key just used; with uniqueID at 5 the variable is filed under 5, the
                // counter moves to 6, and 6 - 1 = 5 is returned.
                return uniqueID - 1;
            }
            catch (COptQuestException ex)
            {
                // The engine's error number becomes the message of a plain Exception; exceptions
                // of other types are not caught here and pass through unchanged.
                throw new Exception(ex.ErrorNumber().ToString());
            }
            
	    }
        /// <summary>
        /// Same flow as AddContinuousVariable; the step size is handed to the engine object
        /// unchanged.
        /// </summary>
        public int AddDiscreteVariable(String name, double lowerBound, double upperBound, double stepSize)
	    {
            try
            {
                COptQuestVariable opVar = new COptQuestDiscreteVariable(name, lowerBound,upperBound,stepSize);
                m_opt.AddVariable(opVar);
                variables.Add(uniqueID, opVar);
                ++uniqueID;
                return uniqueID - 1;
            }
            catch (COptQuestException ex)
            {
                throw new Exception(ex.ErrorNumber().ToString());
            }
            
	    }
	    /// <summary>
	    /// Takes no bounds; the returned ID shares the counter with every other kind.
	    /// </summary>
	    public int AddBinaryVariable(String name)
	    {
            try
            {
                COptQuestVariable opVar = new COptQuestBinaryVariable(name);
                m_opt.AddVariable(opVar);
                variables.Add(uniqueID, opVar);
                ++uniqueID;
                return uniqueID - 1;
            }
            catch (COptQuestException ex)
            {
                throw new Exception(ex.ErrorNumber().ToString());
            }
            
	    }
        /// <summary>
        /// Bounds are passed as doubles, exactly as given, to the engine's integer variable.
        /// </summary>
        public int AddIntegerVariable(String name, double lowerBound, double upperBound)
	    {
            try
            {
                COptQuestVariable opVar = new COptQuestIntegerVariable(name, lowerBound , upperBound);
                m_opt.AddVariable(opVar);
                variables.Add(uniqueID, opVar);
                ++uniqueID;
                return uniqueID - 1;
            }
            catch (COptQuestException ex)
            {
                throw new Exception(ex.ErrorNumber().ToString());
            }
            
	    }
	    /// <summary>
	    /// Same registration flow as the discrete variable, with a design-variable engine object.
	    /// </summary>
	    public int AddDesignVariable(String name, double lowerBound, double upperBound, double stepSize)	
	    {
            try
            {
                COptQuestVariable opVar = new COptQuestDesignVariable(name, lowerBound,upperBound,stepSize);
                m_opt.AddVariable(opVar);
                variables.Add(uniqueID, opVar);
                ++uniqueID;
                return uniqueID - 1;
            }
            catch (COptQuestException ex)
            {
                throw new Exception(ex.ErrorNumber().ToString());
            }
	    }
	    /// <summary>
	    /// Only a name is given; the engine object defines the variable's values.
	    /// </summary>
	    public int AddPermutationVariable(String name)
	    {
		    try
		    {
                COptQuestVariable opVar = new COptQuestPermutationVariable(name);
                m_opt.AddVariable(opVar);
                variables.Add(uniqueID, opVar);
                ++uniqueID;
                return uniqueID - 1;
            }
            catch (COptQuestException ex)
            {
                throw new Exception(ex.ErrorNumber().ToString());
            }
	    }
	    /// <summary>
	    /// Filed with the other variables, so its ID works with the solution variable getters and
	    /// setters.
	    /// </summary>
	    public int AddUserControlledVariable(String name)
	    {
            try
            {
                COptQuestVariable opVar = new COptQuestUserControlledVariable(name);
                m_opt.AddVariable(opVar);
                variables.Add(uniqueID, opVar);
                ++uniqueID;
                return uniqueID - 1;
            }
            catch (COptQuestException ex)
            {
                throw new Exception(ex.ErrorNumber().ToString());
            }
	    }
	    /// <summary>
	    /// String constraints are filed apart from linear ones, so their IDs work with the
	    /// string-constraint queries and RemoveConstraint but not with AddVariableToConstraint.
	    /// </summary>
	    public int AddStringConstraint(String name, String expression)
	    {
            try
            {
                COptQuestStringConstraint stringConstraint = new COptQuestStringConstraint(name, expression);
                m_opt.AddConstraint(stringConstraint);
                stringConstraints.Add(uniqueID, stringConstraint);
                ++uniqueID;
                return uniqueID - 1;
            }
            catch (COptQuestException ex)
            {
                throw new Exception(ex.ErrorNumber().ToString());
            }
	    }
	    /// <summary>
	    /// Unknown IDs, including linear-constraint IDs, give -16103; engine exceptions raised here
	    /// are not translated because there is no catch.
	    /// </summary>
	    public bool StringConstraintHasUserVariables(int stringConstraintID)
	    {
            COptQuestStringConstraint constraint;
            if (stringConstraints.TryGetValue(stringConstraintID, out constraint))
            {
                return constraint.HasUserVariables();
            }
            else
            {
                throw new Exception(EXCEPT_BADCONSTRAINTID.ToString());
            }
	    }
	    public bool StringConstraintIsLinear(int stringConstraintID)
	    {
            COptQuestStringConstraint constraint;
            if (stringConstraints.TryGetValue(stringConstraintID, out constraint))
            {
                // The expression is checked before linearity is read; an engine exception from
                // either call propagates untranslated.
                constraint.CheckExpression();
                return constraint.IsLinear();
            }
            else
            {
                throw new Exception(EXCEPT_BADCONSTRAINTID.ToString());
            }
	    }
	    /// <summary>
	    /// Requirements share the counter; their values per solution are set and read through the
	    /// SolutionRequirement methods.
	    /// </summary>
	    public int AddLowerRequirement(String name, double lowerBound)
	    {
            try
            {
                COptQuestRequirement requirement = new COptQuestLowerRequirement(name, lowerBound);
                m_opt.AddRequirement(requirement);
                requirements.Add(uniqueID, requirement);
                ++uniqueID;
                return uniqueID - 1;
            }
            catch (COptQuestException ex)
            {
                throw new Exception(ex.ErrorNumber().ToString());
            }
	    }

	    public int AddUpperRequirement(String name, double upperBound)
	    {
            try
            {
                COptQuestRequirement requirement = new COptQuestUpperRequirement(name, upperBound);
                m_opt.AddRequirement(requirement);
                requirements.Add(uniqueID, requirement);
                ++uniqueID;
                return uniqueID - 1;
            }
            catch (COptQuestException ex)
            {
                throw new Exception(ex.ErrorNumber().ToString());
            }
	    }

	    public int AddDualRequirement(String name, double lowerBound, double upperBound)
	    {
            try
            {
                COptQuestRequirement requirement = new COptQuestDualRequirement(name, lowerBound, upperBound);
                m_opt.AddRequirement(requirement);
                requirements.Add(uniqueID, requirement);
                ++uniqueID;
                return uniqueID - 1;
            }
            catch (COptQuestException ex)
            {
                throw new Exception(ex.ErrorNumber().ToString());
            }
	    }	

	    /// <summary>
	    /// Only requirement IDs are accepted; any other ID gives -16104.
	    /// </summary>
	    public void SetRequirementTolerance(int reqID, double tolerance)	
	    {
            COptQuestRequirement requirement;
            if (requirements.TryGetValue(reqID, out requirement))
            {
                requirement.SetTolerance(tolerance);
            }
            else
            {
                throw new Exception(EXCEPT_BADREQUIREMENTID.ToString());
            }
	    }	

	    /// <summary>
	    /// Created without terms; coefficients are attached afterwards with AddVariableToConstraint
	    /// using the returned ID.
	    /// </summary>
	    public int AddGEConstraint(String name, double rhs)
	    {
            try
            {
                COptQuestConstraint constraint = new COptQuestGEConstraint(name, rhs);
                m_opt.AddConstraint(constraint);
                constraints.Add(uniqueID, constraint);
                ++uniqueID;
                return uniqueID - 1;
            }
            catch (COptQuestException ex)
            {
                throw new Exception(ex.ErrorNumber().ToString());
            }
	    }
        /// <summary>
        /// Same flow as AddGEConstraint with an equality constraint.
        /// </summary>
        public int AddEQConstraint(String name, double rhs)
	    {
            try
            {
                COptQuestConstraint constraint = new COptQuestEQConstraint(name, rhs);
                m_opt.AddConstraint(constraint);
                constraints.Add(uniqueID, constraint);
                ++uniqueID;
                return uniqueID - 1;
            }
            catch (COptQuestException ex)
            {
                throw new Exception(ex.ErrorNumber().ToString());
            }
	    }
	    /// <summary>
	    /// Same flow as AddGEConstraint with a less-or-equal constraint.
	    /// </summary>
	    public int AddLEConstraint(String name, double rhs)
	    {
            try
            {
                COptQuestConstraint constraint = new COptQuestLEConstraint(name, rhs);
                m_opt.AddConstraint(constraint);
                constraints.Add(uniqueID, constraint);
                ++uniqueID;
                return uniqueID - 1;
            }
            catch (COptQuestException ex)
            {
                throw new Exception(ex.ErrorNumber().ToString());
            }
	    }

	    /// <summary>
	    /// The constraint is checked before the variable, so when both IDs are bad the caller sees
	    /// -16103; string-constraint IDs are not found here.
	    /// </summary>
	    public void AddVariableToConstraint(int constraintID, int variableID, double coeff)
	    {
            COptQuestConstraint constraint;
            if (constraints.TryGetValue(constraintID, out constraint))
            {
                COptQuestVariable variable;
                if (variables.TryGetValue(variableID, out variable))
                {
                    constraint.AddVariable(variable, coeff);
                }
                else
                {
                    throw new Exception(EXCEPT_BADVARID.ToString());
                }
            }
            else
            {
                throw new Exception(EXCEPT_BADCONSTRAINTID.ToString());
            }
	    }

	    /// <summary>
	    /// Linear constraints are searched first, then string constraints; the ID stays in its
	    /// dictionary after the engine drops the constraint, so later lookups with it still
	    /// succeed.
	    /// </summary>
	    public void RemoveConstraint(int constraintID)
	    {
            COptQuestConstraint constraint;
            if (constraints.TryGetValue(constraintID, out constraint))
            {
                m_opt.RemoveConstraint(constraint);
                return;
            }
            COptQuestStringConstraint stringConstraint;
            if (stringConstraints.TryGetValue(constraintID, out stringConstraint))
            {
                m_opt.RemoveConstraint(stringConstraint);
                return;
            }
            throw new Exception(EXCEPT_BADCONSTRAINTID.ToString());
	    }

	    /// <summary>
	    /// Passed straight to the engine wrapper; no translation of engine exceptions.
	    /// </summary>
	    public void SetLicenseID(int license)	
	    {
            m_opt.SetLicenseID(license);
	    }	

	    /// <summary>
	    /// The direction must be set before AddObjective so the engine receives a fully configured
	    /// objective.
	    /// </summary>
	    public int AddUserControlledObjective(String name, bool setMaximize)	
	    {
            try
            {
                COptQuestObjective objective = new COptQuestUserControlledObjective(name);
                if (setMaximize)
                    objective.SetMaximize(); 
                else
                    objective.SetMinimize();

                m_opt.AddObjective(objective);
                objectives.Add(uniqueID, objective);
                ++uniqueID;
                return uniqueID - 1;
            }
            catch (COptQuestException ex)
            {
                throw new Exception(ex.ErrorNumber().ToString());
                
            }
	    }		

	    /// <summary>
	    /// The engine object is built from the expression alone, so the name is applied with
	    /// SetName afterwards.
	    /// </summary>
	    public int AddStringObjective(String name, String expression, bool setMaximize)
	    {
            try
            {
                COptQuestObjective objective = new COptQuestStringObjective(expression);
                objective.SetName(name);
                if (setMaximize)
                    objective.SetMaximize();
                else
                    objective.SetMinimize();
                m_opt.AddObjective(objective);
                objectives.Add(uniqueID, objective);
                ++uniqueID;
                return uniqueID - 1;

            }
            catch (COptQuestException ex)
            {
                throw new Exception(ex.ErrorNumber().ToString());
            }
	    }

	    /// <summary>
	    /// Only one weighted objective may exist; a second call throws -11044 before any engine
	    /// call. No ID is returned and the object is not filed in objectives, so it cannot be
	    /// addressed by the solution objective methods.
	    /// </summary>
	    public void AddWeightedMultiObjective(String name, bool setMaximize)	
	    {
            if (weightedObj != null)
            {
                int EXCEPT_DOUBLEADD = -11044;
                throw new Exception(EXCEPT_DOUBLEADD.ToString());
            }

            try
            {
                weightedObj = new COptQuestWeightedMultiObjective(name);
                 if (setMaximize)
                    weightedObj.SetMaximize();
                 else
                    weightedObj.SetMinimize();

                m_opt.AddObjective(weightedObj);

            }
            catch (COptQuestException ex)
            {
                // Reset so a failed registration leaves no half-set objective and a later call may
                // retry.
                weightedObj = null;
                throw new Exception(ex.ErrorNumber().ToString());
            }
	    }	
	
	    /// <summary>
	    /// Components go to weightedObj rather than m_opt, yet still receive an ID in objectives so
	    /// their per-solution values can be read and written like any other objective.
	    /// </summary>
	    public int AddStringObjectiveToWeightedMultiObjective1(String name, String expression, bool setMaximize, double coefficient)	
	    {
            if (weightedObj == null)
            {
                throw new Exception(EXCEPT_NOWEIGHTEDOBJ.ToString());
            }
            try
            {
                COptQuestObjective objective = new COptQuestStringObjective(expression);
                objective.SetName(name);
                if (setMaximize)
                    objective.SetMaximize();
                else
                    objective.SetMinimize();

                weightedObj.AddObjective(objective, coefficient);
                objectives.Add(uniqueID, objective);
                ++uniqueID;
                return uniqueID - 1;
            }
            catch (COptQuestException ex)
            {
                throw new Exception(ex.ErrorNumber().ToString());
            }
	    }	

	    /// <summary>
	    /// Same as the first variant, with a goal passed alongside the coefficient.
	    /// </summary>
	    public int AddStringObjectiveToWeightedMultiObjective2(String name, String expression, bool setMaximize, double coefficient, double goal)	
	    {
		    if (weightedObj == null)
		    {
                throw new Exception(EXCEPT_NOWEIGHTEDOBJ.ToString());
            }
            try
            {
                COptQuestObjective objective = new COptQuestStringObjective(expression);
                objective.SetName(name);
                if (setMaximize)
                    objective.SetMaximize();
                else
                    objective.SetMinimize();

                weightedObj.AddObjective(objective, coefficient, goal);
                objectives.Add(uniqueID, objective);
                ++uniqueID;
                return uniqueID - 1;
            }
            catch (COptQuestException ex)
            {
                throw new Exception(ex.ErrorNumber().ToString());
            }

	    }

	    /// <summary>
	    /// Same as the first variant, with a minimum and maximum passed alongside the coefficient.
	    /// </summary>
	    public int AddStringObjectiveToWeightedMultiObjective3(String name, String expression, bool setMaximize, double coefficient, double minObj, double maxObj)
	    {
            if (weightedObj == null)
            {
                throw new Exception(EXCEPT_NOWEIGHTEDOBJ.ToString());
            }
            try
            {
                COptQuestObjective objective = new COptQuestStringObjective(expression);
                objective.SetName(name);
                if (setMaximize)
                    objective.SetMaximize();
                else
                    objective.SetMinimize();

                weightedObj.AddObjective(objective, coefficient, minObj, maxObj);
                objectives.Add(uniqueID, objective);
                ++uniqueID;
                return uniqueID - 1;
            }
            catch (COptQuestException ex)
            {
                throw new Exception(ex.ErrorNumber().ToString());
            }
	    }

	    /// <summary>
	    /// User-controlled counterpart of the string variant: its value is supplied per solution
	    /// with SetSolutionObjectiveValue.
	    /// </summary>
	    public int AddUserControlledObjectiveToWeightedMultiObjective1(String name, bool setMaximize, double coefficient)	
	    {
            if (weightedObj == null)
            {
                throw new Exception(EXCEPT_NOWEIGHTEDOBJ.ToString());
            }
            try
            {
                COptQuestObjective objective = new COptQuestUserControlledObjective(name);
                if (setMaximize)
                    objective.SetMaximize();
                else
                    objective.SetMinimize();

                weightedObj.AddObjective(objective, coefficient);
                objectives.Add(uniqueID, objective);
                ++uniqueID;
                return uniqueID - 1;
            }
            catch (COptQuestException ex)
            {
                throw new Exception(ex.ErrorNumber().ToString());
            }
	    }		

	    /// <summary>
	    /// User-controlled component with a goal as well as a coefficient.
	    /// </summary>
	    public int AddUserControlledObjectiveToWeightedMultiObjective2(String name, bool setMaximize, double coefficient, double goal)	
	    {
            if (weightedObj == null)
            {
                throw new Exception(EXCEPT_NOWEIGHTEDOBJ.ToString());
            }
            try
            {
                COptQuestObjective objective = new COptQuestUserControlledObjective(name);
                if (setMaximize)
                    objective.SetMaximize();
                else
                    objective.SetMinimize();

                weightedObj.AddObjective(objective, coefficient, goal);
                objectives.Add(uniqueID, objective);
                ++uniqueID;
                return uniqueID - 1;
            }
            catch (COptQuestException ex)
            {
                throw new Exception(ex.ErrorNumber().ToString());
            }
	    }		

	    /// <summary>
	    /// User-controlled component with a minimum and maximum as well as a coefficient.
	    /// </summary>
	    public int AddUserControlledObjectiveToWeightedMultiObjective3(String name, bool setMaximize, double coefficient, double minObj, double maxObj)	
	    {
            if (weightedObj == null)
            {
                throw new Exception(EXCEPT_NOWEIGHTEDOBJ.ToString());
            }
            try
            {
                COptQuestObjective objective = new COptQuestUserControlledObjective(name);
                if (setMaximize)
                    objective.SetMaximize();
                else
                    objective.SetMinimize();

                weightedObj.AddObjective(objective, coefficient, minObj, maxObj);
                objectives.Add(uniqueID, objective);
                ++uniqueID;
                return uniqueID - 1;
            }
            catch (COptQuestException ex)
            {
                throw new Exception(ex.ErrorNumber().ToString());
            }
	    }		
	
	    /// <summary>
	    /// Passed straight through; engine exceptions are not translated.
	    /// </summary>
	    public void SetMaximumIterations(int numIterations)
	    {
            m_opt.SetMaximumIterations(numIterations);
	    }
	
	    public void Optimize()
	    {
            try
            {
                // Engine errors reach the caller as an error code; any other exception is written
                // to the console and passed on as it is.
                m_opt.Optimize();
            }catch(COptQuestException ex)
            {
               Console.WriteLine("COptQuestException thrown in optquestserver.Optimize()");
               throw new Exception(ex.ErrorNumber().ToString());
            }
            catch (Exception ex)
            {
                Console.WriteLine("Exception thrown in optquestserver.Optimize()");
                Console.WriteLine(ex.Message);
                Console.WriteLine(ex.StackTrace);
                throw;
            }
	    }

	    /// <summary>
	    /// The variable is validated before the solution, so a bad variable reports -16101 even
	    /// when the solution ID is also bad.
	    /// </summary>
	    public void SetSolutionVariableValue(int solutionID, int variableID, double value)
	    {
            COptQuestSolution solution;
            COptQuestVariable variable;
            if (variables.TryGetValue(variableID, out variable))
            {

                // getSolution resolves pending, engine-held and suggested solutions alike, and
                // throws -12001 when none matches.
                solution = getSolution(solutionID);
                solution.SetVariableValue(variable, value);
                return;
            }
            throw new Exception(EXCEPT_BADVARID.ToString());
	    }
	    /// <summary>
	    /// Same validation order as the setter: variable first, then solution.
	    /// </summary>
	    public double GetSolutionVariableValue(int solutionID, int variableID)
	    {
            COptQuestSolution solution;
            COptQuestVariable variable;
            if (variables.TryGetValue(variableID, out variable))
            {
                solution = getSolution(solutionID);
		        return solution.GetVariableValue(variable);
            }
            throw new Exception(EXCEPT_BADVARID.ToString());
	    }
	    /// <summary>
	    /// Only IDs from the objectives dictionary are accepted, which includes weighted-objective
	    /// components but not the weighted objective itself.
	    /// </summary>
	    public void SetSolutionObjectiveValue(int solutionID, int objID, double objValue)			  
	    {
            COptQuestSolution solution;
            COptQuestObjective objective;
            if (objectives.TryGetValue(objID, out objective))
            {
                solution = getSolution(solutionID);
		        solution.SetObjectiveValue(objective, objValue);
                return;
            }
            throw new Exception(EXCEPT_BADOBJID.ToString());
		  
	    }
	    /// <summary>
	    /// Objective is checked before the solution, so an unknown objective gives -16102
	    /// regardless of the solution ID.
	    /// </summary>
	    public double GetSolutionObjectiveValue(int solutionID, int objID)			  
	    {
            COptQuestSolution solution;
            COptQuestObjective objective;
            if (objectives.TryGetValue(objID, out objective))
            {
                solution = getSolution(solutionID);                
		        return solution.GetObjectiveValue(objective);
            }
            throw new Exception(EXCEPT_BADOBJID.ToString());
	    }
	    /// <summary>
	    /// Requirement is checked first; an unknown requirement gives -16104.
	    /// </summary>
	    public void SetSolutionRequirementValue(int solutionID, int reqID, double value)			  
	    {
            COptQuestSolution solution;
            COptQuestRequirement requirement;
            if (requirements.TryGetValue(reqID, out requirement))
            {
                solution = getSolution(solutionID);
		        solution.SetRequirementValue(requirement, value);
                return;
            }
            throw new Exception(EXCEPT_BADREQUIREMENTID.ToString());
	    }
	    /// <summary>
	    /// Same lookup order as the setter: requirement, then solution.
	    /// </summary>
	    public double GetSolutionRequirementValue(int solutionID, int reqID)			  
	    {
            COptQuestSolution solution;
            COptQuestRequirement requirement;
            if (requirements.TryGetValue(reqID, out requirement))
            {
                solution = getSolution(solutionID);                
		        return solution.GetRequirementValue(requirement);
            }
            throw new Exception(EXCEPT_BADREQUIREMENTID.ToString());
	    }

	    /// <summary>
	    /// Only string constraints can be queried; a linear-constraint ID gives -16103.
	    /// </summary>
	    public double GetSolutionConstraintLHSValue(int solutionID, int stringConstraintID)	
	    {
            COptQuestSolution solution;
            COptQuestStringConstraint constraint;
            if (stringConstraints.TryGetValue(stringConstraintID, out constraint))
            {
                solution = getSolution(solutionID);

                return solution.GetConstraintLHS(constraint);
            }
            throw new Exception(EXCEPT_BADCONSTRAINTID.ToString());
	    }	

	    /// <summary>
	    /// Same lookup as the LHS query, returning the right-hand side instead.
	    /// </summary>
	    public double GetSolutionConstraintRHSValue(int solutionID, int stringConstraintID)	
	    {
            COptQuestSolution solution;
            COptQuestStringConstraint constraint;
            if (stringConstraints.TryGetValue(stringConstraintID, out constraint))
            {
                solution = getSolution(solutionID);

                return solution.GetConstraintRHS(constraint);
            }
            throw new Exception(EXCEPT_BADCONSTRAINTID.ToString());

	    }		

	    /// <summary>
	    /// Positive solution IDs are iteration numbers, so the ID is returned unchanged without any
	    /// lookup.
	    /// </summary>
	    public int GetSolutionIteration(int solutionID)	
	    {
		    return solutionID;
	    }

	    /// <summary>
	    /// Unknown IDs throw -12001 from getSolution.
	    /// </summary>
	    public bool IsSolutionFeasible(int solutionID)	
	    {
            COptQuestSolution solution = getSolution(solutionID);
		    return solution.IsFeasible();
	    }
	    

	    /// <summary>
	    /// Only string-constraint IDs are accepted here.
	    /// </summary>
	    public bool IsSolutionStringConstraintFeasible(int solutionID, int stringConstraintID)	
	    {
            COptQuestSolution solution;
            COptQuestStringConstraint constraint;
            if (stringConstraints.TryGetValue(stringConstraintID, out constraint))
            {
                solution = getSolution(solutionID);
                return solution.IsConstraintFeasible(constraint);
            }
            throw new Exception(EXCEPT_BADCONSTRAINTID.ToString());
	    }

	    /// <summary>
	    /// Requirement is checked before the solution; either failure throws with its own code.
	    /// </summary>
	    public bool IsSolutionRequirementFeasible(int solutionID, int reqID)	
	    {
            COptQuestSolution solution;
            COptQuestRequirement requirement;
            if (requirements.TryGetValue(reqID, out requirement))
            {
                solution = getSolution(solutionID);
                return solution.IsFeasible(requirement);
            }
            throw new Exception(EXCEPT_BADREQUIREMENTID.ToString());
	    }

	    /// <summary>
	    /// Resolved through getSolution, so suggested solutions can be queried too.
	    /// </summary>
	    public double SolutionSolveExpression(int solutionID, String expression)	
	    {
            COptQuestSolution solution = getSolution(solutionID);
		    return solution.SolveExpression(expression);
	    }
	
	    /// <summary>
	    /// Removes the pending entry before handing it to the engine, so completing the same
	    /// iteration twice throws -12001, and later reads of it fall back to
	    /// m_opt.GetIterationSolution.
	    /// </summary>
	    public void EvaluateComplete(int solutionID)
	    {
            COptQuestSolution solution;
            if (solutions.TryGetValue(solutionID, out solution))
            {
                solutions.Remove(solutionID);
                m_opt.EvaluateComplete(solution);
            }
            else
            {
                int EXCEPT_BADSOLUTIONID = -12001;
                throw new Exception(EXCEPT_BADSOLUTIONID.ToString());
            }
	    }

	    /// <summary>
	    /// Returns -1 when the engine has no best solution yet, otherwise its iteration number for
	    /// use as a solution ID.
	    /// </summary>
	    public int GetBestSolution()
	    {
            COptQuestSolution solution = m_opt.GetBestSolution();
            if (solution == null)
            {
                return -1;
            }
            return solution.GetIteration();
	    }

	    /// <summary>
	    /// A null result from the engine becomes -12001 rather than a sentinel value.
	    /// </summary>
	    public int GetNthBestSolution(int nth)	
	    {
            COptQuestSolution soln = m_opt.GetNthBestSolution(nth);
            if (soln != null)
            {
                return soln.GetIteration();
            }
		    
            int EXCEPT_BADNTHBEST = -12001;
            throw new Exception(EXCEPT_BADNTHBEST.ToString());
	    }

	    /// <summary>
	    /// Passed straight through to the engine wrapper.
	    /// </summary>
	    public int GetTerminationReason()
	    {
		    return m_opt.GetTerminationReason();
	    }

	    public void StopOptimization()
	    {
		    m_opt.StopOptimization();
	    }
	
	    public void SetMaximumTime(int numSeconds)
	    {
            m_opt.SetMaximumTime(numSeconds);
	    }
	    /// <summary>
	    /// Passed through; engine exceptions are not translated here, unlike in Optimize.
	    /// </summary>
	    public void ContinueOptimize()
	    {
            m_opt.ContinueOptimize();
	    }

	    /// <summary>
	    /// Passed straight through to the engine wrapper.
	    /// </summary>
	    public void SetAdditionalIterations(int additonalIterations)	
	    {
		    m_opt.SetAdditionalIterations(additonalIterations);
	    }

	    public void SetAdditionalTime(int additionalSeconds)	
	    {
		    m_opt.SetAdditionalTime(additionalSeconds);
	    }

	    /// <summary>
	    /// Passed through with no exception translation.
	    /// </summary>
	    public void OptimizeAdditional()	
	    {
		    m_opt.OptimizeAdditional();
	    }	
	
	    public void SetUserControlledStop(bool onOff)
	    {
		    m_opt.SetUserControlledStop(onOff);
	    }
	
	    public int GetElapsedTime()
	    {
		    return m_opt.GetElapsedTime();
	    }
	
	    /// <summary>
	    /// Forwards to the wrapper's SetDataBaseSize.
	    /// </summary>
	    public void SetDatabaseSize(int numSolutions)	
	    {
		    m_opt.SetDataBaseSize(numSolutions);
	    }	
	
	    public void SetRandomSeed(int seed)
	    {
		    m_opt.SetRandomSeed(seed);
	    }
	
	    public void LogSetup(String logFilePath)
	    {
		    m_opt.LogSetup(logFilePath);
	    }	
	
	    public void LogSolutions(String logFilePath)
	    {
		    m_opt.LogSolutions(logFilePath);
	    }
	
	    public void UseEnglishOnly(bool onOff)
	    {
		    m_opt.UseEnglishOnly(onOff);
	    }	
	
	    public int GetNumberofCompletedIterations()
	    {
		    return m_opt.GetNumberofCompletedIterations();
	    }
	
	    public int GetNumberOfFeasibleSolutions()
	    {
		    return m_opt.GetNumberOfFeasibleSolutions();
	    }	

	    public int GetNumberOfInfeasibleSolutions()	
	    {
		    return m_opt.GetNumberOfInfeasibleSolutions();
	    }	
	
	    public void SetCannotGenerateAsTermReason(bool onOff)
	    {
		    m_opt.SetCannotGenerateAsTermReason(onOff);
	    }

	    /// <summary>
	    /// Resolves the ID through getSolution before reading the iteration number.
	    /// </summary>
	    public int GetIterationSolution(int iteration)	
	    {
            // A positive iteration resolves to the solution with that iteration number; for a
            // negative suggested-solution ID the solution's own iteration number is returned.
            COptQuestSolution solution = getSolution(iteration);
		    return solution.GetIteration();
	    }
	
	    public void SetUseInfeasibilityIndex(bool onOff)	
	    {
		    m_opt.SetUseInfeasibilityIndex(onOff);
	    }
	
	    public void CheckOptimization()
	    {
		    m_opt.CheckOptimization();
	    }

	    public int GetNumberEfficientFrontier()	
	    {
		    return m_opt.GetNumberEfficientFrontier();
	    }
	
	    /// <summary>
	    /// Returns the iteration number of the engine's nth frontier solution.
	    /// </summary>
	    public int GetNthEfficientFrontier(int nth)	
	    {
            COptQuestSolution sol = m_opt.GetNthEfficientFrontier(nth);
		    return sol.GetIteration();
	    }
	
	    public bool IsNthEfficientFrontierFeasible(int nth)	
	    {
		    return m_opt.IsNthEfficientFrontierFeasible(nth);
	    }	

	    /// <summary>
	    /// Takes the current counter, negates it and advances it; with uniqueID at 7 the solution
	    /// is filed under -7 and the counter becomes 8. The engine creates the solution, but it is
	    /// not offered to the search until AddSuggestedSolution.
	    /// </summary>
	    public int CreateSolution()	
	    {
		    int solutionID = -uniqueID++;
		    COptQuestSolution solution;
            solution = m_opt.CreateSolution();
            suggestedSolutions.Add(solutionID, solution);
		    return solutionID;
	    }

	    /// <summary>
	    /// The entry is removed only after the engine call returns, so if the engine throws the
	    /// solution stays available under its ID; a second successful call throws -12001.
	    /// </summary>
	    public void AddSuggestedSolution(int solutionID)	
	    {
            COptQuestSolution solution;
            if (suggestedSolutions.TryGetValue(solutionID, out solution))
            {
                m_opt.AddSuggestedSolution(solution);
                suggestedSolutions.Remove(solutionID);
                return;
            }
            throw new Exception((-12001).ToString()); 
	    }
	    /// <summary>
	    /// Works on any solution getSolution can resolve, pending or suggested.
	    /// </summary>
	    public void RejectSolution(int solutionID)
	    {
            COptQuestSolution solution = getSolution(solutionID);
		    solution.RejectSolution();
	    }

        /// <summary>
        /// Resolves a solution ID: positive IDs are iteration numbers found first among pending
        /// solutions, then through the engine; zero and negative IDs are looked up among suggested
        /// solutions. Every miss throws -12001.
        /// </summary>
        private COptQuestSolution getSolution(int solutionID)
        {
            COptQuestSolution solution = null;
            if (solutionID > 0)
            {
                // Pending solutions are checked first so a client evaluating an iteration gets the
                // same object the event delivered.
                if (solutions.TryGetValue(solutionID, out solution))
                {
                    return solution;
                }
                // Iterations already completed or never stored are fetched from the engine; null
                // means it has no such iteration.
                solution = m_opt.GetIterationSolution(solutionID);
                if (solution != null)
                {
                    return solution;
                }
                throw new Exception((-12001).ToString()); 
            }
            // Reached for zero and negative IDs; zero is never issued, so it always ends in
            // -12001.
            if (suggestedSolutions.TryGetValue(solutionID, out solution))
            {
                return solution;
            }
            throw new Exception((-12001).ToString()); 
        }
    }	
}
