using System;
using System.Xml;

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// リリースのネットワークエラー状態ファイル(FMAUpdateReleaseState.xml)操作クラス
	/// </summary>
	internal class FMAUpdateReleaseStateXML
	{
		private const string FILE_NAME = "FMAUpdateReleaseState.xml";

		/// <summary>
		/// コンストラクタ
		/// </summary>
		internal FMAUpdateReleaseStateXML()
		{
		}

		/// <summary>
		/// 製品のネットワークエラーをクリアする
		/// </summary>
		internal void ClearNetworkReleaseStatus(FMAUpdateProductId id)
		{
			Write(id.ToString(), NetworkErrorType.NONE);
		}

		/// <summary>
		/// 全製品にネットワークエラーを設定する
		/// </summary>
		internal void SetAllNetworkReleaseStatus(NetworkErrorType error)
		{
			Write(null, error);
		}

		/// <summary>
		/// 全製品のネットワークエラーをクリアする
		/// </summary>
		internal void ClearAllNetworkReleaseStatus()
		{
			Write(null, NetworkErrorType.NONE);
		}

		/// <summary>
		/// ネットワークエラーを書き込む (product null = 全製品)
		/// </summary>
		private void Write(string product, NetworkErrorType error)
		{
			// Layout: <FMAUpdateReleaseState><DRIVER>NONE</DRIVER>...</FMAUpdateReleaseState>;
			// a product without an element (or no file) has no error.
			XmlDocument doc = FMACommonLib.LoadXml(FILE_NAME, "FMAUpdateReleaseState");
			foreach (string name in Enum.GetNames(typeof(FMAUpdateProductId)))
			{
				if (product == null || product == name)
				{
					XmlElement node = doc.DocumentElement[name];
					if (node == null)
					{
						node = (XmlElement)doc.DocumentElement.AppendChild(doc.CreateElement(name));
					}
					node.InnerText = error.ToString();
				}
			}
			doc.Save(FMACommonLib.GetAgentCommonAppLocation() + FILE_NAME);
		}
	}
}
