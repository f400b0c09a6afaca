namespace jp.co.teldanex.fiscannerManager.FMCommon
{
	/// <summary>
	/// エージェント動作状態の種別
	/// </summary>
	public enum FMAgentStatusType
	{
		/// <summary>アップデート</summary>
		UPDATE_MODE
	}
}
