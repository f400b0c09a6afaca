namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// エージェント状態フラグ
	/// </summary>
	/// The names are aliases of two values: 0 = idle or nothing occurred, 1 = in progress or occurred.
	public enum FMAgentOccured
	{
		AGENT_ERROR = 0,
		SEND_END = 0,
		UPDATE_END = 0,
		UPDATE_NONE = 0,
		COMMUNICATION_END = 0,
		SCANNER_ERROR = 1,
		UPDATE_WAIT = 1
	}
}
