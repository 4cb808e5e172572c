using System;
using System.Collections.Generic;

using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;

namespace XLReaderLib
{
    /// <summary>
    /// @brief Class provides public functions to parse and process custom formulas in Excel files 
    /// </summary>
    internal class CSimFunctionsProcessor
    {//class        
        #region SimPRGenerators 
        #region prefixes
        // The formula handlers are registered under the function names without
        // the visible Vose prefix.
        public const string PREFIX_VISIBLE = "Vose";
        /// <summary>
        /// Handler keys in g_FormulaProcessors are this visible name minus PREFIX_VISIBLE, each
        /// with its opening paren. For example "SimPercentile(" is the key for
        /// "VoseSimPercentile(".
        /// </summary>
        public const string SimPrefix = "VoseSim";
        #endregion prefixes
        /// <summary>
        /// Each search string ends with "(" so one function name never matches inside a longer one.
        /// "VoseSimPercentile(" does not occur in "VoseSimPercentileD(", and
        /// "VoseSixSigmaProbDefectShift(" does not occur in "VoseSixSigmaProbDefectShiftLower(".
        /// </summary>
        public const string sVoseSimPercentile = "VoseSimPercentile(";
        public const string sVoseSimProbability = "VoseSimProbability(";
        public const string sVoseSimCorrelation = "VoseSimCorrelation(";
        public const string sVoseSimCorrelationMatrix = "VoseSimCorrelationMatrix(";
        public const string sVoseSimCofV = "VoseSimCofV(";
        public const string sVoseSimCVARp = "VoseSimCVARp(";
        public const string sVoseSimCVARx = "VoseSimCVARx(";
        public const string sVoseSimKurtosis = "VoseSimKurtosis(";
        public const string sVoseSimMin = "VoseSimMin(";
        public const string sVoseSimMax = "VoseSimMax(";
        public const string sVoseSimMSE = "VoseSimMSE(";
        public const string sVoseSimMean = "VoseSimMean(";
        public const string sVoseSimMeanDeviation = "VoseSimMeanDeviation(";
        public const string sVoseSimStdev = "VoseSimStdev(";
        public const string sVoseSimSkewness = "VoseSimSkewness(";
        public const string sVoseSimSemiVariance = "VoseSimSemiVariance(";
        public const string sVoseSimSemiStdev = "VoseSimSemiStdev(";
        public const string sVoseSimTable = "VoseSimTable(";
        public const string sVoseSimVariance = "VoseSimVariance(";
        public const string sVoseSimValue = "VoseSimValue(";
        public const string sVoseCopulaMultiNormal = "VoseCopulaMultiNormal(";
        public const string sVoseCopulaMultiT = "VoseCopulaMultiT(";
        public const string sVoseSimMoments = "VoseSimMoments(";
        public const string sVosePrecisionProbability = "VosePrecisionProbability(";
        public const string sVosePrecisionPercentile = "VosePrecisionPercentile(";
        public const string sVoseSimSensitivityMean = "VoseSimSensitivityMean(";
        public const string sVoseSimSensitivityPercentile = "VoseSimSensitivityPercentile(";
        public const string sVoseSixSigmaDefectPPM = "VoseSixSigmaDefectPPM(";
        public const string sVoseSixSigmaProbDefectShift = "VoseSixSigmaProbDefectShift(";
        public const string sVoseSixSigmaProbDefectShiftLower = "VoseSixSigmaProbDefectShiftLower(";
        public const string sVoseSixSigmaProbDefectShiftUpper = "VoseSixSigmaProbDefectShiftUpper(";
        public const string sVoseSixSigmaDefectShiftPPMLower = "VoseSixSigmaDefectShiftPPMLower(";
        public const string sVoseSixSigmaDefectShiftPPMUpper = "VoseSixSigmaDefectShiftPPMUpper(";
        public const string sVoseSixSigmaSigmaLevel = "VoseSixSigmaSigmaLevel(";
        public const string sVoseSixSigmaYield = "VoseSixSigmaYield(";
        public const string sVoseSixSigmaDefectShiftPPM = "VoseSixSigmaDefectShiftPPM(";
        public const string sVoseSimPercentileD = "VoseSimPercentileD(";
        public const string sVoseSimProbabilityD = "VoseSimProbabilityD(";
        public const string sVoseSimTVARp = "VoseSimTVARp(";
        public const string sVoseSimTVARx = "VoseSimTVARx(";
        public const string sVoseSimMode = "VoseSimMode(";
        #endregion
        /// <summary>
        /// Common signature of every handler. It returns true only when it rewrote the formula.
        /// When it returns false, newFormula and TypeOfProcessedFunction are left untouched, except
        /// the copula handlers, which may set the type before they reject the call.
        /// </summary>
        public delegate bool TFormulaProcessor(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction);
        /// <summary>
        /// Maps a key (the function name without the Vose prefix, with its "(") to its handler.
        /// Dictionary.Add throws on a repeated key, so every key may be registered only once.
        /// </summary>
        public static Dictionary<string, TFormulaProcessor> g_FormulaProcessors = new Dictionary<string, TFormulaProcessor>();  //Container that holds formula processor "instances" to perform the f -> f* transformation
        /// <summary>
        /// Set only at the end of InitFormulalHandlers, after every handler has been added.
        /// </summary>
        private static bool m_IsInit = false;
        private static string KEY_IF = "if(";
        private static int LEN_KEY_IF = KEY_IF.Length;

        /// <summary>
        /// Shared slot counter for the percentile, probability, CVaR, TVaR, mode, mean deviation,
        /// precision, sensitivity and six-sigma rewrites. Correlation calls also draw from it, 2
        /// slots each, and correlation-matrix calls draw one slot per matrix row. Every call site
        /// gets the counter value as it stood before the increment, so the first one gets 0.
        /// </summary>
        private static int g_SimPercentile_cnt_funcs = 0; //altogether the number of different lookup functions (inverse functions for random generators) and simulation results sampling functions
        /// <summary>
        /// Index of the next VoseSimCorrelation call site. Each such call also takes 2 slots from
        /// g_SimPercentile_cnt_funcs.
        /// </summary>
        private static int g_CoreCacheSimCorrelation_cnt_fnc = 0;   //the same counter but separate for each out function
        /// <summary>
        /// Index of the next VoseSimCorrelationMatrix call site. It is separate from the row slots
        /// that the same call takes from g_SimPercentile_cnt_funcs.
        /// </summary>
        private static int g_CoreCacheSimCorrelationMatrix_cnt_fnc = 0; //the same counter but separate for each function       
        #region other counters
        /// <summary>
        /// Counters like this one are static. They keep growing across cells and calls until
        /// something sets them back to zero.
        /// </summary>
        public static int g_SimCofVec_Refs_map_cnt_funcs = 0;   //the number of processed functions of this type, so the function arguments in map can be limited
        public static int g_SimKurtosisVec_Refs_map_cnt_funcs = 0;  //the number of processed functions of this type, so the function arguments in map can be limited
        public static int g_SimMinVec_Refs_map_cnt_funcs = 0;   //the number of processed functions of this type, so the function arguments in map can be limited
        public static int g_SimMaxVec_Refs_map_cnt_funcs = 0;   //the number of processed functions of this type, so the function arguments in map can be limited
        public static int g_SimMSEVec_Refs_map_cnt_funcs = 0;   //the number of processed functions of this type, so the function arguments in map can be limited
        public static int g_SimMeanVec_Refs_map_cnt_funcs = 0;  //the number of processed functions of this type, so the function arguments in map can be limited
        public static int g_SimStdevVec_Refs_map_cnt_funcs = 0; //the number of processed functions of this type, so the function arguments in map can be limited
        public static int g_SimSkewnessVec_Refs_map_cnt_funcs = 0;  //the number of processed functions of this type, so the function arguments in map can be limited
        public static int g_SimSemiVarianceVec_Refs_map_cnt_funcs = 0;  //the number of processed functions of this type, so the function arguments in map can be limited
        public static int g_SimTableVec_Refs_map_cnt_funcs = 0; //the number of processed functions of this type, so the function arguments in map can be limited
        public static int g_SimVarianceVec_Refs_map_cnt_funcs = 0;  //the number of processed functions of this type, so the function arguments in map can be limited
        public static int g_SimValueVec_Refs_map_cnt_funcs = 0; //the number of processed functions of this type, so the function arguments in map can be limited
        #endregion

        /// <summary>
        /// A value above 1 makes the copula handlers emit the _MultiSim form, which takes the
        /// original arguments along. At 1 or below they emit the short form that carries only the
        /// index.
        /// </summary>
        public static int g_SimsCount = 1; //the number of replications in a vectorized call
        #region check for copula function references
        // A1-style references (optionally sheet-qualified), plain numbers and
        // defined names that may appear as copula arguments.
        private static readonly System.Text.RegularExpressions.Regex s_rxCopulaA1Ref = new System.Text.RegularExpressions.Regex(
            @"^(?:(?:'(?:[^']|'')+'|[\w.\[\]]+)!)?\$?[A-Za-z]{1,3}\$?\d+(?::\$?[A-Za-z]{1,3}\$?\d+)?$",
            System.Text.RegularExpressions.RegexOptions.CultureInvariant);
        /// <summary>
        /// A plain decimal number, optionally signed, with an optional exponent. It accepts "3",
        /// "-2.5", ".5" and "1e3", and rejects "1,5" and "3%".
        /// </summary>
        private static readonly System.Text.RegularExpressions.Regex s_rxCopulaNumber = new System.Text.RegularExpressions.Regex(
            @"^[+-]?(?:\d+\.?\d*|\.\d+)(?:[eE][+-]?\d+)?$",
            System.Text.RegularExpressions.RegexOptions.CultureInvariant);
        /// <summary>
        /// A defined name, optionally sheet-qualified. It must start with a letter, "_", "\" or a
        /// non-ASCII character. After that, letters, digits, "_", ".", "\", "?" and non-ASCII
        /// characters may follow.
        /// </summary>
        private static readonly System.Text.RegularExpressions.Regex s_rxCopulaName = new System.Text.RegularExpressions.Regex(
            @"^(?:(?:'(?:[^']|'')+'|[\w.\[\]]+)!)?(?:[A-Za-z_\\]|[^\x00-\x7F])(?:[A-Za-z0-9_.\\?]|[^\x00-\x7F])*$",
            System.Text.RegularExpressions.RegexOptions.CultureInvariant);
        #endregion

        #region copula counters
        // sequential index for the VoseCopulaMultiNormal / VoseCopulaMultiT
        // function-call sites, kept apart from g_SimPercentile_cnt_funcs
        public static int g_CopulaMultiNormal_Refs_map_cnt_funcs = 0;
        /// <summary>
        /// Index of the next VoseCopulaMultiT call site. It is separate from the MultiNormal
        /// counter, so both sequences start at 0.
        /// </summary>
        public static int g_CopulaMultiT_Refs_map_cnt_funcs = 0;
        #endregion

        /// <summary>
        /// @brief Method that returns true when the formula handlers are already initialized
        /// </summary>
        /// <returns>true if it was already initialized in previous calls</returns>
        public static bool IsInit()
        {
            return m_IsInit;
        }//method

        /// <summary>
        /// @brief Method to initialize the hash table of formula handlers that are capable to refactor a formula with a custom function call into 
        /// a B* formula that can be calculated individually by each thread. Designed as an expected to be called only once
        /// </summary>
        public static void InitFormulalHandlers()
        {
            // Without this guard a second call would throw, because Dictionary.Add rejects keys
            // that are already present.
            if (IsInit()) //if already initialized then refuse the operation
            {
                return;
            }//if already initialized then refuse the operation

            //VoseSimPercentile
            g_FormulaProcessors.Add("SimPercentile(", Process_SimPercentile);
            //sVoseSimProbability
            g_FormulaProcessors.Add("SimProbability(", Process_SimProbability);
            //sVoseSimCorrelation
            g_FormulaProcessors.Add("SimCorrelation(", Process_SimCorrelation);
            //sVoseSimCorrelationMatrix
            g_FormulaProcessors.Add("SimCorrelationMatrix(", Process_SimCorrelationMatrix);
            //sVoseSimCofV
            g_FormulaProcessors.Add("SimCofV(", Process_SimCofV);
            //sVoseSimCVARp
            g_FormulaProcessors.Add("SimCVARp(", Process_SimCVARp);
            //sVoseSimCVARx
            g_FormulaProcessors.Add("SimCVARx(", Process_SimCVARx);
            //sVoseSimKurtosis
            g_FormulaProcessors.Add("SimKurtosis(", Process_SimKurtosis);
            //sVoseSimMin
            g_FormulaProcessors.Add("SimMin(", Process_SimMin);
            //sVoseSimMax
            g_FormulaProcessors.Add("SimMax(", Process_SimMax);
            //sVoseSimMSE
            g_FormulaProcessors.Add("SimMSE(", Process_SimMSE);
            //sVoseSimMean
            g_FormulaProcessors.Add("SimMean(", Process_SimMean);
            //sVoseSimMeanDeviation
            g_FormulaProcessors.Add("SimMeanDeviation(", Process_SimMeanDeviation);
            //sVoseSimStdev
            g_FormulaProcessors.Add("SimStdev(", Process_SimStdev);
            //sVoseSimSkewness
            g_FormulaProcessors.Add("SimSkewness(", Process_SimSkewness);
            //sVoseSimSemiVariance
            g_FormulaProcessors.Add("SimSemiVariance(", Process_SimSemiVariance);
            //sVoseSimSemiStdev
            g_FormulaProcessors.Add("SimSemiStdev(", Process_SimSemiStdev);
            //sVoseSimTable
            g_FormulaProcessors.Add("SimTable(", Process_SimTable);
            //sVoseSimVariance
            g_FormulaProcessors.Add("SimVariance(", Process_SimVariance);
            //sVoseSimValue
            g_FormulaProcessors.Add("SimValue(", Process_SimValue);
            //sVoseCopulaMultiNormal
            g_FormulaProcessors.Add("CopulaMultiNormal(", Process_CopulaMultiNormal);
            //sVoseCopulaMultiT
            g_FormulaProcessors.Add("CopulaMultiT(", Process_CopulaMultiT);
            //sVoseSimMoments
            g_FormulaProcessors.Add("SimMoments(", Process_SimMoments);
            //sVosePrecisionProbability
            g_FormulaProcessors.Add("PrecisionProbability(", Process_PrecisionProbability);
            //sVosePrecisionPercentile
            g_FormulaProcessors.Add("PrecisionPercentile(", Process_PrecisionPercentile);
            //sVoseSimSensitivityMean
            g_FormulaProcessors.Add("SimSensitivityMean(", Process_SimSensitivityMean);
            //sVoseSimSensitivityPercentile
            g_FormulaProcessors.Add("SimSensitivityPercentile(", Process_SimSensitivityPercentile);
            //sVoseSixSigmaDefectPPM
            g_FormulaProcessors.Add("SixSigmaDefectPPM(", Process_SixSigmaDefectPPM);
            //sVoseSixSigmaProbDefectShift
            g_FormulaProcessors.Add("SixSigmaProbDefectShift(", Process_SixSigmaProbDefectShift);
            //sVoseSixSigmaProbDefectShiftLower
            g_FormulaProcessors.Add("SixSigmaProbDefectShiftLower(", Process_SixSigmaProbDefectShiftLower);
            //sVoseSixSigmaProbDefectShiftUpper
            g_FormulaProcessors.Add("SixSigmaProbDefectShiftUpper(", Process_SixSigmaProbDefectShiftUpper);
            //sVoseSixSigmaDefectShiftPPMLower
            g_FormulaProcessors.Add("SixSigmaDefectShiftPPMLower(", Process_SixSigmaDefectShiftPPMLower);
            //sVoseSixSigmaDefectShiftPPMUpper
            g_FormulaProcessors.Add("SixSigmaDefectShiftPPMUpper(", Process_SixSigmaDefectShiftPPMUpper);
            //sVoseSixSigmaSigmaLevel
            g_FormulaProcessors.Add("SixSigmaSigmaLevel(", Process_SixSigmaSigmaLevel);
            //sVoseSixSigmaYield
            g_FormulaProcessors.Add("SixSigmaYield(", Process_SixSigmaYield);
            //sVoseSixSigmaDefectShiftPPM
            g_FormulaProcessors.Add("SixSigmaDefectShiftPPM(", Process_SixSigmaDefectShiftPPM);
            //sVoseSimPercentileD
            g_FormulaProcessors.Add("SimPercentileD(", Process_SimPercentileD);
            //sVoseSimProbabilityD
            g_FormulaProcessors.Add("SimProbabilityD(", Process_SimProbabilityD);
            //sVoseSimTVARp
            g_FormulaProcessors.Add("SimTVARp(", Process_SimTVARp);
            //sVoseSimTVARx
            g_FormulaProcessors.Add("SimTVARx(", Process_SimTVARx);
            //sVoseSimMode
            g_FormulaProcessors.Add("SimMode(", Process_SimMode);

            // Set last. The flag becomes true only after every Add has succeeded.
            m_IsInit = true;//make static flag that the formula handlers are now initialized 
        }//InitFormulalHandlers


        /// <summary>
        /// @brief This counter must be reset before each new cell handling loop so all independent and dependent cells 
        /// get the proper map index of the function
        /// </summary>
        private void ResetAllCounters()
        {
            // Only the shared slot counter is set back here. The correlation, per-statistic and
            // copula counters keep their values.
            g_SimPercentile_cnt_funcs = 0; //altogether the number of different lookup functions (inverse functions for random generators) and simulation results sampling functions                     
        }//private method ResetAllCounters

        /// <summary>
        /// @brief Snapshot of every static per-function counter as a single string
        /// for diagnostics. Format: compact "name=value" pairs separated by spaces.
        /// </summary>
        public static string GetCountersSnapshot()
        {
            // The labels appear in a fixed order, so output can be compared between runs. Some
            // counters are not listed, e.g. the SimMode and six-sigma functions, but their indices
            // come from "Pct".
            return string.Format(
                "Pct={0} " +
                "Corr={1} " +
                "CorrM={2} " +
                "Mean={3} " +
                "Var={4} " +
                "Stdev={5} " +
                "Skew={6} " +
                "Kurt={7} " +
                "CofV={8} " +
                "Min={9} " +
                "Max={10} " +
                "MSE={11} " +
                "SemiVar={12} " +
                "Table={13} " +
                "Value={14} " +
                "CpMN={15} " +
                "CpMT={16}",
                g_SimPercentile_cnt_funcs,
                g_CoreCacheSimCorrelation_cnt_fnc,
                g_CoreCacheSimCorrelationMatrix_cnt_fnc,
                g_SimMeanVec_Refs_map_cnt_funcs,
                g_SimVarianceVec_Refs_map_cnt_funcs,
                g_SimStdevVec_Refs_map_cnt_funcs,
                g_SimSkewnessVec_Refs_map_cnt_funcs,
                g_SimKurtosisVec_Refs_map_cnt_funcs,
                g_SimCofVec_Refs_map_cnt_funcs,
                g_SimMinVec_Refs_map_cnt_funcs,
                g_SimMaxVec_Refs_map_cnt_funcs,
                g_SimMSEVec_Refs_map_cnt_funcs,
                g_SimSemiVarianceVec_Refs_map_cnt_funcs,
                g_SimTableVec_Refs_map_cnt_funcs,
                g_SimValueVec_Refs_map_cnt_funcs,
                g_CopulaMultiNormal_Refs_map_cnt_funcs,
                g_CopulaMultiT_Refs_map_cnt_funcs);
        }//GetCountersSnapshot


        /// <summary>
        /// @brief Static method that processes VoseSimPercentile(...) formulas to f* format 
        /// and then params can be calculated by an embed parallel code
        /// </summary>
        /// <param name="strRef">the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">the content of the cell that has only the (assumed) custom VoseSimPercentile function with two params</param>
        /// <param name="newFormula">the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VoseSimPercentile in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_SimPercentile(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimPercentile
            // The name is found and replaced whatever its letter case.
            if (strFormula.IndexOf(sVoseSimPercentile, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_SIMPERCENTILE; //set the type of the function handler for this formula
                // Every occurrence of the name in the cell gets the same slot index, because
                // Replace runs once with a single value. The counter then advances by 1 per cell,
                // not per occurrence. Example: counter 4 gives "VoseSimPercentile(A1,0.9)" ->
                // "MRSmP(4,A1,0.9)", and the counter becomes 5.
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimPercentile, "MRSmP(" + g_SimPercentile_cnt_funcs++ + ",");               
                return true;
            }//if
            return false;
        }//Process_SimPercentile        

        /// <summary>
        /// @brief static method that processes VoseSimProbability(...) formulas to f* format 
        /// and then params can be calculated by an embed parallel code
        /// </summary>
        /// <param name="strRef">the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">the content of the cell that has only the (assumed) custom VoseSimProbability function with two params</param>
        /// <param name="newFormula">the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VoseSimProbability in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_SimProbability(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimProbability
            if (strFormula.IndexOf(sVoseSimProbability, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_PROBFUNC; //set the type of the function handler for this formula
                // Draws from the same counter as the percentile rewrites. A probability call after
                // a percentile call at slot 4 therefore gets slot 5.
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimProbability, "MRSmPr(" + g_SimPercentile_cnt_funcs++ + ",");              
                return true; //done so we return true
            }//if
            return false;
        }//Process_SimProbability

        /// <summary>
        /// @brief static method that processes VoseSimCorrelation(...) formulas to f* format 
        /// and then params can be calculated by parallel code
        /// </summary>
        /// <param name="strRef">is the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">is the content of the cell that has only the (assumed) custom VoseSimCorrelation function with four params</param>
        /// <param name="newFormula">is the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VoseSimCorrelation in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_SimCorrelation(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimCorrelation
            if (strFormula.IndexOf(sVoseSimCorrelation, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_SIMCORRELATION;
                // The call keeps two indices: the first slot in the shared counter, and its own
                // entry in the correlation cache. Example: counters 5 and 0 give
                // "MRSmCr(5,0,A1:A9,B1:B9)".
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimCorrelation, "MRSmCr(" + g_SimPercentile_cnt_funcs + "," + g_CoreCacheSimCorrelation_cnt_fnc + ",");               
                // Reserves two consecutive slots, one per correlated series. The call at slot 5
                // uses slots 5 and 6, and the next call starts at 7.
                g_SimPercentile_cnt_funcs += 2; //increment the global counter of x_i.Refs_map[.] slots
                g_CoreCacheSimCorrelation_cnt_fnc++; //so the CCoreCache<double[], double[]>.cache_[cnt_fnc] can be called
                return true; //done so we return true
            }//if
            return false;
        }//Process_SimCorrelation       

        /// <summary>
        /// @brief static method that processes VoseSimCorrelationMatrix(...) formulas to f* format 
        /// and then params can be calculated by parallel code
        /// </summary>
        /// <param name="strRef">is the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">is the content of the cell that has only the (assumed) custom VoseSimCorrelationMatrix function with four params</param>
        /// <param name="newFormula">is the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VoseSimCorrelationMatrix in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_SimCorrelationMatrix(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimCorrelationMatrix
            int rows, cols;
            if (strFormula.IndexOf(sVoseSimCorrelationMatrix, StringComparison.OrdinalIgnoreCase) > -1)
            {
                // The size of the cell range that holds the formula sets how many slots are
                // reserved.
                Utils.calc_ref_size(strRef, out rows, out cols);
                // Only a square output range is rewritten. For any other shape the method returns
                // false and no counter moves.
                if (rows == cols) 
                {
                  // One slot per row of the matrix. For example, a 3x3 range reserves 3 slots.
                  TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_SIMCORRELATION_MATRIX;
                        // Example: shared counter 7 and matrix counter 0 on a 3x3 range give
                        // "MRSmCrM(7,3,0,", then the original arguments.
                        newFormula = strFormula. 
                            ReplaceIgnoreCase(sVoseSimCorrelationMatrix, "MRSmCrM(" + g_SimPercentile_cnt_funcs + "," + rows + "," + g_CoreCacheSimCorrelationMatrix_cnt_fnc + ",");
                        // Moves the shared counter past the reserved rows: 7 + 3 = 10 in the
                        // example.
                        g_SimPercentile_cnt_funcs += rows;
                        g_CoreCacheSimCorrelationMatrix_cnt_fnc++;
                        return true; //done so we return true
                }
            }//if
            return false;
        }//Process_SimCorrelationMatrix        

        /// <summary>
        /// @brief static method that processes VoseSimCofV(...) formulas to f* format 
        /// and then params can be calculated by parallel code
        /// </summary>
        /// <param name="strRef">the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">the content of the cell that has only the (assumed) custom VoseSimCofV function with one param</param>
        /// <param name="newFormula">the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VoseSimCofV in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_SimCofV(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimCofV
            if (strFormula.IndexOf(sVoseSimCofV, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_SIMCOFV;
                // CofV keeps its own counter, so its indices start at 0 independently of the
                // shared slot counter.
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimCofV, "MRSmCfv(" + g_SimCofVec_Refs_map_cnt_funcs++ + ",");               
                return true;
            }//if
            return false;
        }//Process_SimCofV

        /// <summary>
        /// @brief static method that processes VoseSimCVARp(...) formulas to f* format 
        /// and then params can be calculated by an embed parallel code
        /// </summary>
        /// <param name="strRef">the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">the content of the cell that has only the (assumed) custom VoseSimCVARp function with three params</param>
        /// <param name="newFormula">the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VoseSimCVARp in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_SimCVARp(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimCVARp
            if (strFormula.IndexOf(sVoseSimCVARp, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_CVARP;
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimCVARp, "MRSmCVp(" + g_SimPercentile_cnt_funcs++ + ",");               
                return true;
            }//if
            return false;
        }//Process_SimCVARp

        /// <summary>
        /// @brief static method that processes VoseSimCVARx(...) formulas to f* format 
        /// and then params can be calculated by an embed parallel code
        /// </summary>
        /// <param name="strRef">the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">the content of the cell that has only the (assumed) custom VoseSimCVARx function with three params</param>
        /// <param name="newFormula">the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VoseSimCVARx in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_SimCVARx(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimCVARx
            if (strFormula.IndexOf(sVoseSimCVARx, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_CVARX;
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimCVARx, "MRSmCVx(" + g_SimPercentile_cnt_funcs++ + ",");                
                return true; //done so we return true
            }//if
            return false;
        }//Process_SimCVARx

        public static bool Process_SimTVARp(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {
            if (strFormula.IndexOf(sVoseSimTVARp, StringComparison.OrdinalIgnoreCase) > -1) {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_TVARP;
                // TVaR, like CVaR, takes its index from the shared slot counter.
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimTVARp, "MRSmTVp(" + g_SimPercentile_cnt_funcs++ + ",");
                return true;
            }
            return false;
        }

        public static bool Process_SimTVARx(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {
            if (strFormula.IndexOf(sVoseSimTVARx, StringComparison.OrdinalIgnoreCase) > -1) {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_TVARX;
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimTVARx, "MRSmTVx(" + g_SimPercentile_cnt_funcs++ + ",");
                return true;
            }
            return false;
        }

        public static bool Process_SimMode(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {
            if (strFormula.IndexOf(sVoseSimMode, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_VOSESIMMODE;
                // Mode takes its index from the shared slot counter.
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimMode, "MRSmMode(" + g_SimPercentile_cnt_funcs++ + ",");
                return true;
            }
            return false;
        }

        /// <summary>
        /// @brief static method that processes VoseSimKurtosis(...) formulas to f* format 
        /// and then params can be calculated by an embed parallel code
        /// </summary>
        /// <param name="strRef">the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">the content of the cell that has only the (assumed) custom VoseSimKurtosis function with one param</param>
        /// <param name="newFormula">the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VoseSimKurtosis in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_SimKurtosis(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimKurtosis
            if (strFormula.IndexOf(sVoseSimKurtosis, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_SIM_KURT;
                // Kurtosis has its own counter, which SimMoments also advances.
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimKurtosis, "MRSmKr(" + g_SimKurtosisVec_Refs_map_cnt_funcs++ + ",");               
                return true;
            }//if
            return false;
        }//Process_SimKurtosis

        /// <summary>
        /// @brief static method that processes VoseSimMin(...) formulas to f* format 
        /// and then params can be calculated by an embed parallel code
        /// </summary>
        /// <param name="strRef">the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">the content of the cell that has only the (assumed) custom VoseSimMin function with one param</param>
        /// <param name="newFormula">the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VoseSimMin in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_SimMin(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimMin
            if (strFormula.IndexOf(sVoseSimMin, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_SIMMIN;
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimMin, "MRSmMi(" + g_SimMinVec_Refs_map_cnt_funcs++ + ",");                
                return true; //done so we return true
            }//if
            return false;
        }//Process_SimMin

        /// <summary>
        /// @brief static method that processes VoseSimMax(...) formulas to f* format 
        /// and then params can be calculated by an embed parallel code
        /// </summary>
        /// <param name="strRef">the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">the content of the cell that has only the (assumed) custom VoseSimMax function with one param</param>
        /// <param name="newFormula">the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VoseSimMax in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_SimMax(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimMax
            if (strFormula.IndexOf(sVoseSimMax, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_SIMMAX;
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimMax, "MRSmMa(" + g_SimMaxVec_Refs_map_cnt_funcs++ + ",");               
                return true; //done so we return true
            }//if
            return false;
        }//Process_SimMax

        /// <summary>
        /// @brief static method that processes VoseSimMSE(...) formulas to f* format 
        /// and then params can be calculated by an embed parallel code
        /// </summary>
        /// <param name="strRef">the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">the content of the cell that has only the (assumed) custom VoseSimMSE function with one param</param>
        /// <param name="newFormula">the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VoseSimMSE in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_SimMSE(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimMSE
            if (strFormula.IndexOf(sVoseSimMSE, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_SIMMSE;
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimMSE, "MRSmMs(" + g_SimMSEVec_Refs_map_cnt_funcs++ + ",");              
                return true; //done so we return true
            }//if
            return false;
        }//Process_SimMSE

        /// <summary>
        /// @brief static method that processes VoseSimMean(...) formulas to f* format 
        /// and then params can be calculated by an embed parallel code
        /// </summary>
        /// <param name="strRef">the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">the content of the cell that has only the (assumed) custom VoseSimMean function with one param</param>
        /// <param name="newFormula">the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VoseSimMean in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_SimMean(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimMean
            if (strFormula.IndexOf(sVoseSimMean, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_SIMMEAN;
                // The mean counter is also advanced by SimMoments. Mean and moments call sites
                // therefore share one index sequence.
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimMean, "MRSmMn(" + g_SimMeanVec_Refs_map_cnt_funcs++ + ",");               
                return true; //done so we return true
            }//if
            return false;
        }//Process_SimMean

        public static bool Process_SimMeanDeviation(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimMeanDeviation
            if (strFormula.IndexOf(sVoseSimMeanDeviation, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_SIMMDEV;
                // Mean deviation uses the shared slot counter, unlike SimMean.
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimMeanDeviation, "MRSmMD(" + g_SimPercentile_cnt_funcs++ + ",");
                return true; //done so we return true
            }//if
            return false;
        }//Process_SimMeanDeviation

        /// <summary>
        /// @brief static method that processes VoseSimStdev(...) formulas to f* format 
        /// and then params can be calculated by an embed parallel code
        /// </summary>
        /// <param name="strRef">the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">the content of the cell that has only the (assumed) custom VoseSimStdev function with one param</param>
        /// <param name="newFormula">the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VoseSimStdev in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_SimStdev(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimStdev
            if (strFormula.IndexOf(sVoseSimStdev, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_SIM_STDEV;
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimStdev, "MRSmStd(" + g_SimStdevVec_Refs_map_cnt_funcs++ + ",");               
                return true; //done so we return true
            }//if
            return false;
        }//Process_SimStdev

        /// <summary>
        /// @brief static method that processes VoseSimSkewness(...) formulas to f* format 
        /// and then params can be calculated by an embed parallel code
        /// </summary>
        /// <param name="strRef">the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">the content of the cell that has only the (assumed) custom VoseSimSkewness function with one param</param>
        /// <param name="newFormula">the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VoseSimSkewness in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_SimSkewness(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimSkewness
            if (strFormula.IndexOf(sVoseSimSkewness, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_SIM_SKEW;
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimSkewness, "MRSmSk(" + g_SimSkewnessVec_Refs_map_cnt_funcs++ + ",");               
                return true; //done so we return true
            }//if
            return false;
        }//Process_SimSkewness

        /// <summary>
        /// @brief static method that processes VoseSimSemiVariance(...) formulas to f* format 
        /// and then params can be calculated by an embed parallel code
        /// </summary>
        /// <param name="strRef">the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">the content of the cell that has only the (assumed) custom VoseSimSemiVariance function with one param</param>
        /// <param name="newFormula">the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VoseSimSemiVariance in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_SimSemiVariance(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimSemiVariance
            if (strFormula.IndexOf(sVoseSimSemiVariance, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_SIM_SEMI_VARIANCE;
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimSemiVariance, "MRSmSeVr(" + g_SimSemiVarianceVec_Refs_map_cnt_funcs++ + ",");              
                return true; //done so we return true
            }//if
            return false;
        }//Process_SimSemiVariance

        /// <summary>
        /// @brief static method that processes VoseSimSemiStdev(...) formulas to f* format 
        /// and then params can be calculated by an embed parallel code
        /// </summary>
        /// <param name="strRef">the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">the content of the cell that has only the (assumed) custom VoseSimSemiStdev function with one param</param>
        /// <param name="newFormula">the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VoseSimSemiStdev in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_SimSemiStdev(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimSemiStdev
            if (strFormula.IndexOf(sVoseSimSemiStdev, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_SIM_SEMI_STDEV;
                // Takes its index from the semi-variance counter. Semi-stdev and semi-variance
                // call sites therefore share one index sequence.
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimSemiStdev, "MRSmSeSt(" + g_SimSemiVarianceVec_Refs_map_cnt_funcs++ + ",");                
                return true; //done so we return true
            }//if
            return false;
        }//Process_SimSemiStdev


        /// <summary>
        /// @brief static method that processes VoseSimTable(...) formulas to f* format 
        /// and then params can be calculated by an embed parallel code
        /// </summary>
        /// <param name="strRef">the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">the content of the cell that has only the (assumed) custom VoseSimTable function with one param</param>
        /// <param name="newFormula">the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VoseSimTable in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_SimTable(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimTable
            if (strFormula.IndexOf(sVoseSimTable, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_SIM_TABLE;
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimTable, "MRSmTb(" + g_SimTableVec_Refs_map_cnt_funcs++ + ",");              
                return true; //done so we return true
            }//if
            return false;
        }//Process_SimTable

        /// <summary>
        /// @brief static method that processes VoseSimVariance(...) formulas to f* format 
        /// and then params can be calculated by an embed parallel code
        /// </summary>
        /// <param name="strRef">the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">the content of the cell that has only the (assumed) custom VoseSimVariance function with one param</param>
        /// <param name="newFormula">the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VoseSimVariance in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_SimVariance(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimVariance
            if (strFormula.IndexOf(sVoseSimVariance, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_SIM_VARIANCE;
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimVariance, "MRSmVr(" + g_SimVarianceVec_Refs_map_cnt_funcs++ + ",");                
                return true; //done so we return true
            }//if
            return false;
        }//Process_SimVariance

        /// <summary>
        /// @brief static method that processes VoseSimValue(...) formulas to f* format 
        /// and then params can be calculated by an embed parallel code
        /// </summary>
        /// <param name="strRef">the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">the content of the cell that has only the (assumed) custom VoseSimValue function with one param</param>
        /// <param name="newFormula">the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VoseSimValue in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_SimValue(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimValue
            if (strFormula.IndexOf(sVoseSimValue, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_SIM_VALUE;
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimValue, "MRSmVl(" + g_SimValueVec_Refs_map_cnt_funcs++ + ",");                
                return true; //done so we return true
            }//if
            return false;
        }//Process_SimValue

        /// <summary>
        /// @brief static method that processes VoseSimMoments(...) formulas to f* format 
        /// and then params can be calculated by an embed parallel code
        /// </summary>
        /// <param name="strRef">the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">the content of the cell that has only the (assumed) custom VoseSimMoments function with one param</param>
        /// <param name="newFormula">the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VoseSimMoments in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_SimMoments(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimMoments
            if (strFormula.IndexOf(sVoseSimMoments, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_SIMMOMENTS;
                // Takes one index from each of the mean, variance, skewness and kurtosis counters.
                // Those four sequences advance together with the single-statistic rewrites.
                // Example: counters 2,0,1,0 give "MRSmMoments(2,0,1,0,", and afterwards they stand
                // at 3,1,2,1.
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimMoments, "MRSmMoments(" +
                    g_SimMeanVec_Refs_map_cnt_funcs++ + "," +
                    g_SimVarianceVec_Refs_map_cnt_funcs++ + "," +
                    g_SimSkewnessVec_Refs_map_cnt_funcs++ + "," +
                    g_SimKurtosisVec_Refs_map_cnt_funcs++ + ",");                
                return true; //done so we return true
            }//if
            return false;
        }//Process_SimMoments

        /// <summary>
        /// @brief scans forward from an open paren to find its matching close
        /// paren while skipping quoted strings. Returns -1 if the call is not
        /// terminated inside this cell.
        /// </summary>
        private static int CopulaCallEnd(string s, int iOpen)
        {
            // Opening parens and braces both raise the depth, so an array literal like {1,0;0,1}
            // inside the call is nested correctly.
            int depth = 0;
            // iOpen must point at the call's "(". The first character then raises depth to 1.
            for (int i = iOpen; i < s.Length; i++)
            {
                char c = s[i];
                // Text between matching quotes is skipped, so a paren inside a string or a quoted
                // sheet name does not count. An unmatched quote ends the scan with -1.
                if (c == '"' || c == '\'')
                {
                    int q = s.IndexOf(c, i + 1);
                    if (q < 0) return -1;
                    i = q;
                }
                else if (c == '(' || c == '{')
                {
                    depth++;
                }
                else if (c == ')' || c == '}')
                {
                    // When the depth returns to 0 the call is closed. If it closes with "}"
                    // instead of ")", the brackets do not match and the call is rejected.
                    if (--depth == 0) return c == ')' ? i : -1;
                }
            }
            // Reached when the text ends before depth returns to 0, or when the start was not an
            // opening bracket.
            return -1;
        }

        /// <summary>
        /// @brief true if the argument text contains a nested function call or a
        /// quoted string.
        /// </summary>
        private static bool CopulaArgsHaveExpression(string args)
        {
            for (int i = 0; i < args.Length; i++)
            {
                char c = args[i];
                if (c == '"' || c == '\'')
                {
                    int q = args.IndexOf(c, i + 1);
                    if (q < 0) return true;
                    i = q;
                }
                else if (c == '(')
                {
                    return true;
                }
            }
            return false;
        }

        // true if the matrix argument is a braced literal, an A1 reference or a name
        private static bool CopulaMatrixIsReadable(string arg)
        {
            // Surrounding spaces are dropped before the checks, so " A1:C3 " is accepted.
            arg = arg.Trim();
            // A braced literal is accepted as a whole without checking its contents. It needs at
            // least the two braces, so "{}" passes but "{" alone does not.
            if (arg.Length > 1 && arg[0] == '{' && arg[arg.Length - 1] == '}') return true;
            // Otherwise it must be a whole A1 reference or range, or a defined name, optionally
            // sheet-qualified. A nested call like OFFSET(...) is rejected.
            return s_rxCopulaA1Ref.IsMatch(arg) || s_rxCopulaName.IsMatch(arg);
        }

        private static List<string> CopulaSplitArgs(string args)
        {
            List<string> parts =
                new List<string>();
            // Only commas at depth 0 separate arguments. Commas inside parens, braces or quotes
            // stay inside one argument.
            int depth = 0, start = 0;
            for (int i = 0; i < args.Length; i++)
            {
                char c = args[i];
                // A quoted run is skipped whole. If the quote is never closed, the scan stops and
                // the rest of the text becomes the last argument.
                if (c == '"' || c == '\'')
                {
                    int q = args.IndexOf(c, i + 1);
                    if (q < 0) break;
                    i = q;
                    continue;
                }
                if (c == '(' || c == '{') depth++;
                else if (c == ')' || c == '}') depth--;
                else if (c == ',' && depth == 0)
                {
                    parts.Add(args.Substring(start, i - start));
                    start = i + 1;
                }
            }
            // The last argument is always added. An empty string therefore yields one empty part,
            // and "a,b" yields two parts.
            parts.Add(args.Substring(start));
            return parts;
        }

        /// <summary>
        /// @brief static method that processes VoseCopulaMultiNormal formulas to
        /// the f* format: VoseCopulaMultiNormal(corrMatrix) becomes MRCpMN(k), or
        /// MRCpMN_MultiSim(k,corrMatrix) in a vectorized run.
        /// </summary>
        /// <param name="strRef">the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">the content of the cell that starts with the (assumed) custom VoseCopulaMultiNormal function call</param>
        /// <param name="newFormula">the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VoseCopulaMultiNormal in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_CopulaMultiNormal(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_CopulaMultiNormal
            // The position of the whole call is kept, because unlike the other handlers this one
            // cuts the call out by position instead of using Replace.
            int iKey = strFormula.IndexOf(sVoseCopulaMultiNormal, StringComparison.OrdinalIgnoreCase);
            if (iKey > -1)
            {
                const string FUNC_NAME = "VoseCopulaMultiNormal";
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_COPULA_MULTINORMAL;
                // The key ends with "(", so the name length without it lands exactly on the
                // opening paren. Example: in "=VoseCopulaMultiNormal(A1:C3)+1", iKey is 1 and
                // iOpen is 22.
                int iOpen = iKey + FUNC_NAME.Length; //the opening paren of the call
                // In the example, iClose is 28, the ")" that closes this call. A later ")" in the
                // cell is not used.
                int iClose = CopulaCallEnd(strFormula, iOpen);
                if (iClose == -1) return false; //unterminated call
                // The text strictly between the parens: "A1:C3" in the example.
                string args = strFormula.Substring(iOpen + 1, iClose - iOpen - 1);
                // A matrix argument that is not a literal, reference or name leaves the formula
                // unchanged, and no index is used up.
                if (!CopulaMatrixIsReadable(args)) return false;
                string prefix = strFormula.Substring(0, iKey);
                // The suffix starts at the closing paren, so the generated call is closed with it.
                // Example: ")+1".
                string suffix = strFormula.Substring(iClose);
                // The index is taken only after every check has passed, so a rejected call leaves
                // no gap in the sequence.
                int map = g_CopulaMultiNormal_Refs_map_cnt_funcs++;
                if (g_SimsCount > 1)
                {
                    // vectorized: the multiple-output form also receives the arguments
                    newFormula = prefix + "MRCpMN_MultiSim(" + map + "," + args + suffix;
                }
                else
                {
                    // Example: "=VoseCopulaMultiNormal(A1:C3)+1" with index 0 becomes
                    // "=MRCpMN(0)+1". Only the first call in the cell is rewritten.
                    newFormula = prefix + "MRCpMN(" + map + suffix;
                }
                return true;
            }
            return false;
        }//Process_CopulaMultiNormal

        /// <summary>
        /// @brief static method that processes VoseCopulaMultiT formulas to the f*
        /// format: VoseCopulaMultiT(dof, corrMatrix) becomes MRCpMT(k), or
        /// MRCpMT_MultiSim(k,dof,corrMatrix) in a vectorized run.
        /// </summary>
        /// <param name="strRef">the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">the content of the cell that starts with the (assumed) custom VoseCopulaMultiT function call</param>
        /// <param name="newFormula">the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VoseCopulaMultiT in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_CopulaMultiT(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_CopulaMultiT
            int iKey = strFormula.IndexOf(sVoseCopulaMultiT, StringComparison.OrdinalIgnoreCase);
            if (iKey > -1)
            {
                const string FUNC_NAME = "VoseCopulaMultiT";
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_COPULA_MULTIT;
                // Same position logic as MultiNormal. The name without "(" has length 16, so iOpen
                // is iKey + 16.
                int iOpen = iKey + FUNC_NAME.Length; //the opening paren of the call
                int iClose = CopulaCallEnd(strFormula, iOpen);
                if (iClose == -1) return false; //unterminated call
                List<string> parts =
                    CopulaSplitArgs(strFormula.Substring(iOpen + 1, iClose - iOpen - 1));
                // Exactly two top-level arguments are required. One or three arguments leave the
                // formula unchanged.
                if (parts.Count != 2) return false; //T copula needs dof AND the matrix
                // dof is a plain number or an Excel reference (possibly named).
                string dof = parts[0].Trim();
                // The degrees-of-freedom argument must be a number, an A1 reference or a name. An
                // expression like 2*A1 is rejected.
                if (!s_rxCopulaNumber.IsMatch(dof)
                    && !s_rxCopulaA1Ref.IsMatch(dof)
                    && !s_rxCopulaName.IsMatch(dof))
                    return false;
                // The matrix argument follows the same rules as for MultiNormal.
                if (!CopulaMatrixIsReadable(parts[1])) return false;
                string prefix = strFormula.Substring(0, iKey);
                string suffix = strFormula.Substring(iClose);
                // Reached only when every check has passed, so the MultiT indices stay
                // consecutive.
                int map = g_CopulaMultiT_Refs_map_cnt_funcs++;
                if (g_SimsCount > 1)
                {
                    // vectorized: see Process_CopulaMultiNormal
                    string originalArgs = strFormula.Substring(iOpen + 1, iClose - iOpen - 1);
                    // The arguments are passed on unchanged. Example: "VoseCopulaMultiT(5,A1:C3)"
                    // with index 0 becomes "MRCpMT_MultiSim(0,5,A1:C3)".
                    newFormula = prefix + "MRCpMT_MultiSim(" + map + "," + originalArgs + suffix;
                }
                else
                {
                    // In a single-replication run only the index is kept: "MRCpMT(0)".
                    newFormula = prefix + "MRCpMT(" + map + suffix;
                }
                return true;
            }
            return false;
        }//Process_CopulaMultiT

        /// <summary>
        /// @brief static method that processes VosePrecisionProbability(...) formulas to f* format 
        /// and then params can be calculated by an embed parallel code
        /// </summary>
        /// <param name="strRef">the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">the content of the cell that has only the (assumed) custom VosePrecisionProbability function call with five params</param>
        /// <param name="newFormula">the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VosePrecisionProbability in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_PrecisionProbability(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_PrecisionProbability
            if (strFormula.IndexOf(sVosePrecisionProbability, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_VOSEPRECISIONPROBABILITY;
                // Precision functions take their index from the shared slot counter.
                newFormula = strFormula.ReplaceIgnoreCase(sVosePrecisionProbability, "MRSmPrecPr(" + g_SimPercentile_cnt_funcs++ + ",");             
                return true;
            }//if
            return false;
        }//Process_PrecisionProbability

        /// <summary>
        /// @brief static method that processes VosePrecisionPercentile(...) formulas to f* format 
        /// and then params can be calculated by an embed parallel code
        /// </summary>
        /// <param name="strRef">the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">the content of the cell that has only the (assumed) custom VosePrecisionPercentile function call with five params</param>
        /// <param name="newFormula">the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VosePrecisionPercentile in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_PrecisionPercentile(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_PrecisionPercentile
            if (strFormula.IndexOf(sVosePrecisionPercentile, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_VOSEPRECISIONPERCENTILE;
                newFormula = strFormula.ReplaceIgnoreCase(sVosePrecisionPercentile, "MRSmPrecP(" + g_SimPercentile_cnt_funcs++ + ",");              
                return true;
            }//if
            return false;
        }//Process_PrecisionPercentile

        /// <summary>
        /// @brief static method that processes VoseSimSensitivityMean(...) formulas to f* format 
        /// and then params can be calculated by an embed parallel code
        /// </summary>
        /// <param name="strRef">the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">the content of the cell that has only the (assumed) custom VoseSimSensitivityMean function call with two params</param>
        /// <param name="newFormula">the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VoseSimSensitivityMean in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_SimSensitivityMean(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimSensitivityMean
            if (strFormula.IndexOf(sVoseSimSensitivityMean, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_VOSE_SIM_SENSITIVITYMEAN; 
                // Sensitivity functions take their index from the shared slot counter.
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimSensitivityMean, "MRSmSnsMn(" + g_SimPercentile_cnt_funcs++ + ",");               
                return true; //done so we return true
            }//if
            return false;
        }//Process_SimSensitivityMean

        /// <summary>
        /// @brief static method that processes VoseSimSensitivityPercentile(...) formulas to f* format 
        /// and then params can be calculated by an embed parallel code
        /// </summary>
        /// <param name="strRef">the address of the cell where the processed formula came from</param>
        /// <param name="strFormula">the content of the cell that has only the (assumed) custom VoseSimSensitivityPercentile function call with two params</param>
        /// <param name="newFormula">the reinterpreted formula that can be compiled to he IL image</param>
        /// <param name="TypeOfProcessedFunction">the type of the function that identifies that VoseSimSensitivityPercentile in the formula string</param>
        /// <returns>true if the formula was modified</returns>
        public static bool Process_SimSensitivityPercentile(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimSensitivityPercentile
            if (strFormula.IndexOf(sVoseSimSensitivityPercentile, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_VOSE_SIM_SENSITIVITYPERCENTILE;
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimSensitivityPercentile, "MRSmSnsP(" + g_SimPercentile_cnt_funcs++ + ",");                
                return true; //done so we return true
            }//if
            return false;
        }//Process_SimSensitivityPercentile

        public static bool Process_SixSigmaDefectPPM(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SixSigmaDefectPPM
            if (strFormula.IndexOf(sVoseSixSigmaDefectPPM, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_VOSE_SIXSIGMADEFECTPPM;
                // All six-sigma rewrites take their index from the shared slot counter.
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSixSigmaDefectPPM, "MRSxSgDPPM(" + g_SimPercentile_cnt_funcs++ + ",");               
                return true; //done so we return true
            }//if
            return false;
        }//Process_SixSigmaDefectPPM

        public static bool Process_SixSigmaProbDefectShift(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SixSigmaProbDefectShift
            if (strFormula.IndexOf(sVoseSixSigmaProbDefectShift, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_VOSE_SIXSIGMAPROBDEFECTSHIFT;
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSixSigmaProbDefectShift, "MRSxSgPrDSh(" + g_SimPercentile_cnt_funcs++ + ",");               
                return true; //done so we return true
            }//if
            return false;
        }//Process_SixSigmaProbDefectShift

        public static bool Process_SixSigmaProbDefectShiftLower(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SixSigmaProbDefectShiftLower
            if (strFormula.IndexOf(sVoseSixSigmaProbDefectShiftLower, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_VOSE_SIXSIGMAPROBDEFECTSHIFTLOWER;
                // "VoseSixSigmaProbDefectShift(" is not found inside this name, because the "("
                // follows "Lower". Each of the two handlers matches only its own call.
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSixSigmaProbDefectShiftLower, "MRSxSgPrDShL(" + g_SimPercentile_cnt_funcs++ + ",");               
                return true; //done so we return true
            }//if
            return false;
        }//Process_SixSigmaProbDefectShiftLower

        public static bool Process_SixSigmaProbDefectShiftUpper(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SixSigmaProbDefectShiftUpper
            if (strFormula.IndexOf(sVoseSixSigmaProbDefectShiftUpper, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_VOSE_SIXSIGMAPROBDEFECTSHIFTUPPER;
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSixSigmaProbDefectShiftUpper, "MRSxSgPrDShU(" + g_SimPercentile_cnt_funcs++ + ",");              
                return true; //done so we return true
            }//if
            return false;
        }//Process_SixSigmaProbDefectShiftUpper

        public static bool Process_SixSigmaDefectShiftPPMLower(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SixSigmaDefectShiftPPMLower
            if (strFormula.IndexOf(sVoseSixSigmaDefectShiftPPMLower, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_VOSE_SIXSIGMADEFECTSHIFTPPMLOWER;
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSixSigmaDefectShiftPPMLower, "MRSxSgDShPPML(" + g_SimPercentile_cnt_funcs++ + ",");                
                return true; //done so we return true
            }//if
            return false;
        }//Process_SixSigmaDefectShiftPPMLower

        public static bool Process_SixSigmaDefectShiftPPMUpper(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SixSigmaDefectShiftPPMUpper
            if (strFormula.IndexOf(sVoseSixSigmaDefectShiftPPMUpper, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_VOSE_SIXSIGMADEFECTSHIFTPPMUPPER;
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSixSigmaDefectShiftPPMUpper, "MRSxSgDShPPMU(" + g_SimPercentile_cnt_funcs++ + ",");               
                return true; //done so we return true
            }//if
            return false;
        }//Process_SixSigmaDefectShiftPPMUpper

        public static bool Process_SixSigmaSigmaLevel(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SixSigmaSigmaLevel
            if (strFormula.IndexOf(sVoseSixSigmaSigmaLevel, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_VOSE_SIXSIGMASIGMALEVEL;
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSixSigmaSigmaLevel, "MRSxSgLv(" + g_SimPercentile_cnt_funcs++ + ",");               
                return true; //done so we return true
            }//if
            return false;
        }//Process_SixSigmaSigmaLevel

        public static bool Process_SixSigmaYield(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SixSigmaYield
            if (strFormula.IndexOf(sVoseSixSigmaYield, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_VOSE_SIXSIGMASIGMAYIELD;
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSixSigmaYield, "MRSxSgY(" + g_SimPercentile_cnt_funcs++ + ",");                
                return true; //done so we return true
            }//if
            return false;
        }//Process_SixSigmaYield

        public static bool Process_SixSigmaDefectShiftPPM(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SixSigmaDefectShiftPPM
            if (strFormula.IndexOf(sVoseSixSigmaDefectShiftPPM, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_VOSE_SIXSIGMADEFECTSHIFTPPM;
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSixSigmaDefectShiftPPM, "MRSxSgDShPPM(" + g_SimPercentile_cnt_funcs++ + ",");                
                return true; //done so we return true
            }//if
            return false;
        }//Process_SixSigmaDefectShiftPPM

        public static bool Process_SimPercentileD(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimPercentileD
            if (strFormula.IndexOf(sVoseSimPercentileD, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_PERCENTILED; //set the type of the function handler for this formula
                // "VoseSimPercentile(" does not occur inside "VoseSimPercentileD(", so this call
                // is handled only here.
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimPercentileD, "MRSmPD(" + g_SimPercentile_cnt_funcs++ + ",");                
                return true; //done so we return true
            }//if
            return false;
        }//Process_SimPercentileD

        public static bool Process_SimProbabilityD(ref string strRef, ref string strFormula, ref string newFormula, ref int TypeOfProcessedFunction)
        {//Process_SimProbabilityD
            if (strFormula.IndexOf(sVoseSimProbabilityD, StringComparison.OrdinalIgnoreCase) > -1)
            {
                TypeOfProcessedFunction = (int)TBFuncHandlerType.FB_PROBABILITYD; //set the type of the function handler for this formula
                newFormula = strFormula.ReplaceIgnoreCase(sVoseSimProbabilityD, "MRSmPrD(" + g_SimPercentile_cnt_funcs++ + ",");              
                return true; //done so we return true
            }//if
            return false;
        }//Process_SimProbabilityD


    }//class
}//ns
