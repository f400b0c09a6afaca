/*
 * Exposes the registered management server settings read from FMARegistedServerInfo.xml in the
 * agent folder. The two flags default to false and the address defaults to empty when the file or
 * an element is missing.
 */
using jp.co.teldanex.AriesManager.AriesUtil;

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// 登録運用管理サーバ情報(FMARegistedServerInfo.xml)
	/// </summary>
	internal class FMARegistedServerInfoXml : FMASettingXml
	{
		/// <summary>
		/// コンストラクタ
		/// </summary>
		internal FMARegistedServerInfoXml() : this(null)
		{
		}

		/// <summary>
		/// With the parameterless constructor the trace is null, so a missing file goes unreported.
		/// </summary>
		internal FMARegistedServerInfoXml(AMTrace trace) : base("FMARegistedServerInfo.xml", trace)
		{
		}

		/// <summary>サーバがエラー解決通知に対応しているか</summary>
		internal bool ServerInfo_IsErrorClearSupported { get { return GetBool("ServerInfo_IsErrorClearSupported"); } }
		/// <summary>サーバへステータスを送信するか</summary>
		internal bool ServerInfo_StatusSendMode { get { return GetBool("ServerInfo_StatusSendMode"); } }
		/// <summary>サーバのアドレス(空: 未登録)</summary>
		internal string ServerInfo_ServerAddress { get { return Get("ServerInfo_ServerAddress", ""); } }
	}
}
