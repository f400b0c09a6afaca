/*
 * Shared trace log for the agent. The first write creates an AMTrace on Logs\FMATrace.log under
 * the agent folder, limited to 1 MiB per file with three generations, and each entry uses the log
 * type name as its source.
 */
using jp.co.teldanex.AriesManager.AriesUtil;

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// 共通トレースログ(logs\FMATrace.log)
	/// </summary>
	internal static class FMATrace
	{
		/// <summary>
		/// トレース種別
		/// </summary>
		internal enum TraceLogType
		{
			TRACE_LOG,
			MEASURE_LOG
		}

		private const int TRACE_SIZE = 1024 * 1024;
		private const int TRACE_GENERATION = 3;
		private static readonly object lockObject = new object();
		private static AMTrace trace;

		/// <summary>
		/// トレースログを書き込む
		/// </summary>
		internal static void TraceLogWrite(TraceLogType type, string msg)
		{
			lock (lockObject)
			{
				// Creating the instance under the lock means concurrent first writers make only
				// one AMTrace.
				if (trace == null)
				{
					trace = new AMTrace(FMACommonLib.GetAgentCommonAppLocation() + "Logs\\FMATrace.log", AMTrace.Priotity.Info, TRACE_SIZE, TRACE_GENERATION);
				}
			}
			trace.Info(type.ToString(), msg);
		}
	}
}
