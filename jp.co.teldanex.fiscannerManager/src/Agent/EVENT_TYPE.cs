namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// スキャナイベント種別
	/// </summary>
	internal enum EVENT_TYPE { BOOT, SOP_SCAN_FAIL }
}
