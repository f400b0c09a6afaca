namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// Webサービス呼出種別
	/// </summary>
	internal enum WebServiceFunctionType
	{
		/// <summary>接続(手動)</summary>
		CONNECT,
		/// <summary>自動</summary>
		AUTO
	}

	/// <summary>
	/// ネットワークエラー種別
	/// </summary>
	internal enum NetworkErrorType
	{
		/// <summary>エラーなし</summary>
		NONE,
		/// <summary>サーバ未接続</summary>
		NON_SERVER_CONNECT,
		/// <summary>その他(アップデート不可)</summary>
		OTHERS_CANNOT_UPDATE
	}

	/// <summary>
	/// アップデート製品ID (0..n-1、ALLは最後)
	/// </summary>
	internal enum FMAUpdateProductId
	{
		/// <summary>ドライバ</summary>
		DRIVER,
		/// <summary>エージェント</summary>
		AGENT,
		/// <summary>全体</summary>
		ALL
	}

	/// <summary>
	/// アップデート状態
	/// </summary>
	internal enum FMAUpdateState
	{
		/// <summary>アップデートなし</summary>
		NOT_UPDATED,
		/// <summary>アップデート待ち</summary>
		WAIT_UPDATE,
		/// <summary>アップデート完了</summary>
		FINISH
	}
}
