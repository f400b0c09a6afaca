namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// インベントリ種別
	/// </summary>
	internal enum FMInventoryType { NOT_SUPPORT, SUPPORT }
}
