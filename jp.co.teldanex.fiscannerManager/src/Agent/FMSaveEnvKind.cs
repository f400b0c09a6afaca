namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// スキャナドライバ種別
	/// </summary>
    public enum FMSaveEnvKind
	{
		/// <summary>SOP</summary>
		SOP,
		/// <summary>PaperStreamIP(TWAIN)</summary>
		PaperStreamIP_TWAIN,
		/// <summary>PaperStreamIP(ISIS)</summary>
		PaperStreamIP_ISIS,
		/// <summary>PaperStreamCapture</summary>
		PaperStreamCapture,
		/// <summary>ScandAll PRO</summary>
		ScandAllPRO,
		/// <summary>エージェント</summary>
		AGENT
	}
}
