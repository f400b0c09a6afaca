namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// 重大なエラーの通知状態
	/// </summary>
	public enum FMSendEventStatus
	{
		/// <summary>未通知</summary>
		Normal,
		/// <summary>通知済み</summary>
		Occured,
		/// <summary>解決通知が必要</summary>
		NeedErrorClear
	}
}
