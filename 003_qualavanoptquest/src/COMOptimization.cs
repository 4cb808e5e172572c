/*
 * Adapts the engine's callbacks to OptQuestServer: each overridden hook passes its solution object
 * unchanged to the matching server event method. A null server throws when the first callback
 * arrives.
 */
namespace qualavan.optquest
{
	internal class COMOptimization : com.qualavan.optquest.COptQuestOptimization
	{
		private OptQuestServer server;

		public COMOptimization(OptQuestServer server)
		{
			this.server = server;
		}

		public override void Evaluate(com.qualavan.optquest.COptQuestSolution solution)
		{
			server.EvaluateEvent(solution);
		}

		public override void MonitorStatus(com.qualavan.optquest.COptQuestSolution solution)
		{
			server.MonitorStatusEvent(solution);
		}

		public override void EfficientFrontier(com.qualavan.optquest.COptQuestSolution solution)
		{
			server.EfficientFrontierEvent(solution);
		}
	}
}
