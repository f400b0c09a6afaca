namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// メール種別
	/// </summary>
	internal enum FMAMailType
	{
		/// <summary>スキャナ情報通知メール</summary>
		SENDSCANNNERINFO_MAIL
	}

	/// <summary>
	/// カルチャ変換モード
	/// </summary>
	internal enum FMAConvCulMode
	{
		/// <summary>メール用の親カルチャへ変換</summary>
		FMA_TO_MAIL_LIB_PARENT
	}
}
