// Stand-in for Excel: the host's list of loaded COM add-ins (Microsoft.Office.Core). A stand-in add-in lists itself
// with Application.COMAddIns.Add when it is loaded.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Microsoft.Office.Core
{
    public class COMAddIn
    {
        public COMAddIn(string progId, string description)
        {
            ProgId = progId; Description = description;
        }

        public string ProgId { get; }
        public string Description { get; set; }
        /// <summary>True while the add-in is loaded and running.</summary>
        public bool Connect { get; set; }
    }

    public class COMAddIns : IEnumerable
    {
        readonly List<COMAddIn> items = new List<COMAddIn>();

        public int Count => items.Count;

        /// <summary>An add-in by its position from 1 or by its ProgId.</summary>
        public COMAddIn this[object Index] =>
            (Index is string ? items.FirstOrDefault(a => string.Equals(a.ProgId, (string)Index, StringComparison.OrdinalIgnoreCase))
                : items.ElementAtOrDefault(Convert.ToInt32(Index) - 1))
            ?? throw new ArgumentException("No add-in " + Index + " is loaded.");

        public IEnumerator GetEnumerator() => items.ToArray().GetEnumerator();

        public COMAddIn Add(COMAddIn addIn)
        {
            items.Add(addIn);
            return addIn;
        }
    }
}
