using System;

namespace XLReaderLib.Example
{
    /// <summary>
    /// @brief Caller of the formula handlers: rewrites one formula of one cell and prints the result
    /// Usage: XLReaderLib.Example.exe "Sheet1!$B$2:$D$4" "=VoseSimCorrelationMatrix(A1:C100)"
    /// </summary>
    internal static class Program
    {
        private static int Main(string[] args)
        {
            if (args.Length != 2)
            {
                Console.Error.WriteLine("usage: XLReaderLib.Example <cell reference> <formula>");
                return 1;
            }
            string strRef = args[0];
            string strFormula = args[1];
            CSimFunctionsProcessor.InitFormulalHandlers();
            foreach (var handler in CSimFunctionsProcessor.g_FormulaProcessors)
            {
                if (strFormula.IndexOf(handler.Key, StringComparison.OrdinalIgnoreCase) < 0)
                {
                    continue;
                }
                string newFormula = strFormula;
                int type = -1;
                if (handler.Value(ref strRef, ref strFormula, ref newFormula, ref type))
                {
                    strFormula = newFormula; //carry the rewritten formula on to the next handler
                }
            }
            Console.WriteLine(strFormula);
            Console.WriteLine(CSimFunctionsProcessor.GetCountersSnapshot());
            return 0;
        }
    }
}
