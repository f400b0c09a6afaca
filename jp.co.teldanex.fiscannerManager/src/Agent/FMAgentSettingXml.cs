/*
 * Reads the agent's own settings from FMAgentSetting.xml: trace settings for the request task and
 * the remote service, task timing, the auto-update retry interval and the update program path.
 * Values come from the tree loaded in the constructor, and a missing element gives the default.
 * With the default retry values, GetRetryInterval returns 3600 + 0..600, that is 3600 to 4200
 * seconds.
 */
using jp.co.teldanex.AriesManager.AriesUtil;

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// エージェント設定(FMAgentSetting.xml)
	/// </summary>
	internal class FMAgentSettingXml : FMASettingXml
	{
		/// <summary>
		/// コンストラクタ
		/// </summary>
		internal FMAgentSettingXml() : this(null)
		{
		}

		/// <summary>
		/// The parameterless constructor passes a null trace, so when FMACommonLib reads
		/// Update_ProcessPath a missing file falls back to FMAUpdate.exe without a warning.
		/// </summary>
		internal FMAgentSettingXml(AMTrace trace) : base("FMAgentSetting.xml", trace)
		{
		}

		/// <summary>
		/// The priority is kept as text, defaulting to Info. Parsing it is left to the code that
		/// reads it.
		/// </summary>
		internal string RequestEventTaskTracePriority { get { return Get("RequestEventTaskTracePriority", "Info"); } }
		internal int RequestEventTaskTraceType { get { return GetInt("RequestEventTaskTraceType", 1); } }
		internal int RequestEventTaskTraceDays { get { return GetInt("RequestEventTaskTraceDays", 7); } }
		/// <summary>
		/// The default of 1048576 bytes is 1 MiB, the same file size FMATrace uses.
		/// </summary>
		internal int RequestEventTaskTraceSize { get { return GetInt("RequestEventTaskTraceSize", 1048576); } }
		/// <summary>
		/// The default of three generations matches FMATrace's TRACE_GENERATION.
		/// </summary>
		internal int RequestEventTaskTraceGeneration { get { return GetInt("RequestEventTaskTraceGeneration", 3); } }
		/// <summary>
		/// The remote service trace has the same five settings and defaults as the request task
		/// trace above.
		/// </summary>
		internal string ServiceRemoteTracePriority { get { return Get("ServiceRemoteTracePriority", "Info"); } }
		internal int ServiceRemoteTraceType { get { return GetInt("ServiceRemoteTraceType", 1); } }
		internal int ServiceRemoteTraceDays { get { return GetInt("ServiceRemoteTraceDays", 7); } }
		internal int ServiceRemoteTraceSize { get { return GetInt("ServiceRemoteTraceSize", 1048576); } }
		internal int ServiceRemoteTraceGeneration { get { return GetInt("ServiceRemoteTraceGeneration", 3); } }
		/// <summary>スレッド終了待ち時間(ms)</summary>
		internal int Task_RequestThreadWaitTime { get { return GetInt("Task_RequestThreadWaitTime", 10000); } }
		/// <summary>処理要求の確認間隔(ms)</summary>
		internal int Task_RequestCheckInterval { get { return GetInt("Task_RequestCheckInterval", 3000); } }
		/// <summary>自動アップデート再試行の乱数幅(秒)</summary>
		internal int Maintenance_IntervalRange { get { return GetInt("Maintenance_IntervalRange", 600); } }
		/// <summary>自動アップデート再試行の間隔(秒)</summary>
		internal int Maintenance_Interval { get { return GetInt("Maintenance_Interval", 3600); } }
		/// <summary>アップデートプログラム(相対パスはエージェントのフォルダから)</summary>
		internal string Update_ProcessPath { get { return Get("Update_ProcessPath", "FMAUpdate.exe"); } }
	}
}
