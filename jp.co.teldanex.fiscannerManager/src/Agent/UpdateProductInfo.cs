namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// アップデート製品情報
	/// </summary>
	internal class UpdateProductInfo
	{
		/// <summary>アップデート状態</summary>
		public FMAUpdateState state = FMAUpdateState.NOT_UPDATED;
		/// <summary>リリース種別</summary>
		public int releaseType;
		/// <summary>リリースID</summary>
		public int releaseId;
		/// <summary>MD5</summary>
		public string md5 = "";
		/// <summary>オプション</summary>
		public string options = "";
	}
}
