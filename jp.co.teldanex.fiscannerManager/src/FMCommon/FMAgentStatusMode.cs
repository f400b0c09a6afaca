namespace jp.co.teldanex.fiscannerManager.FMCommon
{
	/// <summary>
	/// エージェント動作状態の設定モード
	/// </summary>
	public enum FMAgentStatusMode
	{
		/// <summary>起動開始</summary>
		START_FUNCTION,
		/// <summary>起動終了</summary>
		END_FUNCTION
	}
}
