/*
 * Declares the COM callback interface that a client implements and passes to AddListener.
 */
using System.Runtime.InteropServices;

namespace qualavan.optquest
{
	[ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface IOptQuestEvents
	{
		void EvaluateEvent(int solutionID);
		void MonitorStatusEvent(int solutionID);
		void EfficientFrontierEvent(int solutionID);
	}
}
