namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// ベンダ種別
	/// </summary>
	internal enum FMVendorType { UNKNOWN, OTHER, SUPPORT }
}
