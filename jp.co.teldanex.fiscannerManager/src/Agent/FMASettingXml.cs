using System.Globalization;
using System.IO;
using System.Xml;

using jp.co.teldanex.AriesManager.AriesUtil;

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// 設定ファイル(XML)の基底クラス
	/// </summary>
	/// One child element of the root per property, named as the property. A missing file or
	/// element gives the default.
	internal abstract class FMASettingXml
	{
		protected readonly XmlElement root;

		/// <summary>
		/// コンストラクタ(エージェントのフォルダの fileName を読む)
		/// </summary>
		protected FMASettingXml(string fileName, AMTrace trace)
		{
			string path = FMACommonLib.GetAgentCommonAppLocation() + fileName;
			if (File.Exists(path))
			{
				XmlDocument doc = new XmlDocument();
				doc.Load(path);
				root = doc.DocumentElement;
			}
			else if (trace != null)
			{
				trace.Warning(GetType().Name, "not found, defaults used: " + path);
			}
		}

		protected string Get(string name, string defaultValue)
		{
			XmlElement e = root == null ? null : root[name];
			return e == null ? defaultValue : e.InnerText.Trim();
		}

		protected int GetInt(string name, int defaultValue)
		{
			return int.Parse(Get(name, defaultValue.ToString(CultureInfo.InvariantCulture)), CultureInfo.InvariantCulture);
		}

		protected bool GetBool(string name)
		{
			return bool.Parse(Get(name, "false"));
		}
	}
}
