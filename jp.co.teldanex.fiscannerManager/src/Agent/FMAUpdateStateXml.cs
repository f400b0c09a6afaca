/*
 * Reads and writes the update state of each product in FMAUpdateState.xml in the agent folder.
 * Every read of UpdateProduct_Info loads the file again, so changes saved elsewhere are seen at
 * once. A write loads the file, rebuilds only that product's element and saves the whole document,
 * so the entries of the other products are kept. Each write is logged to the trace passed in.
 */
using System;
using System.Xml;

using jp.co.teldanex.AriesManager.AriesUtil;

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// アップデート状態ファイル(FMAUpdateState.xml)操作クラス
	/// </summary>
	internal class FMAUpdateStateXml
	{
		private const string FILE_NAME = "FMAUpdateState.xml";
		private AMTrace trace;

		/// <summary>
		/// コンストラクタ
		/// </summary>
		internal FMAUpdateStateXml(AMTrace trace)
		{
			this.trace = trace;
		}

		/// <summary>
		/// 製品ごとのアップデート情報 (FMAUpdateProductIdの値で索引、ALLを含む)
		/// </summary>
		internal UpdateProductInfo[] UpdateProduct_Info
		{
			get
			{
				// Read on each access; no file (or no element of a product) means NOT_UPDATED.
				// Layout: <FMAUpdateState><DRIVER><state>..</state><releaseType>..</releaseType>
				// <releaseId>..</releaseId><md5>..</md5><options>..</options></DRIVER>...</FMAUpdateState>
				Array ids = Enum.GetValues(typeof(FMAUpdateProductId));
				// The array is indexed by (int)id, which works because the product IDs run 0..n-1
				// in declaration order: DRIVER 0, AGENT 1, ALL 2.
				UpdateProductInfo[] infos = new UpdateProductInfo[ids.Length];
				XmlDocument doc = FMACommonLib.LoadXml(FILE_NAME, "FMAUpdateState");
				foreach (FMAUpdateProductId id in ids)
				{
					UpdateProductInfo info = new UpdateProductInfo();
					XmlNode node = doc.DocumentElement[id.ToString()];
					// A product element that is present must contain all five children. If one is
					// missing the indexer returns null and the read fails.
					if (node != null)
					{
						// The state text must be an enum name such as WAIT_UPDATE, and releaseType
						// and releaseId must parse as integers.
						info.state = (FMAUpdateState)Enum.Parse(typeof(FMAUpdateState), node["state"].InnerText);
						info.releaseType = int.Parse(node["releaseType"].InnerText);
						info.releaseId = int.Parse(node["releaseId"].InnerText);
						info.md5 = node["md5"].InnerText;
						info.options = node["options"].InnerText;
					}
					infos[(int)id] = info;
				}
				return infos;
			}
		}

		/// <summary>
		/// 製品のアップデート情報を書き込む
		/// </summary>
		internal void WriteUpdateProductInfo(FMAUpdateProductId id, UpdateProductInfo info)
		{
			XmlDocument doc = FMACommonLib.LoadXml(FILE_NAME, "FMAUpdateState");
			XmlElement node = doc.DocumentElement[id.ToString()];
			if (node == null)
			{
				node = (XmlElement)doc.DocumentElement.AppendChild(doc.CreateElement(id.ToString()));
			}
			// Clearing the element first keeps a rewrite from adding a second set of children.
			node.RemoveAll();
			Add(node, "state", info.state.ToString());
			Add(node, "releaseType", info.releaseType.ToString());
			Add(node, "releaseId", info.releaseId.ToString());
			Add(node, "md5", info.md5);
			Add(node, "options", info.options);
			// The file is saved on every call, so each product write reaches disk at once.
			doc.Save(FMACommonLib.GetAgentCommonAppLocation() + FILE_NAME);
			trace.Info("FMAUpdateStateXml.WriteUpdateProductInfo", string.Format("{0}: state={1} releaseId={2}", id, info.state, info.releaseId));
		}

		private static void Add(XmlElement node, string name, string value)
		{
			// InnerText escapes markup characters, so md5 and option strings are stored as text.
			node.AppendChild(node.OwnerDocument.CreateElement(name)).InnerText = value;
		}
	}
}
