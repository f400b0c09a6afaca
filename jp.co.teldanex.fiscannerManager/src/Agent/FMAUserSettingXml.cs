/*
 * Reads user settings from FMAUserSetting.xml: the registration and SNMP flags, the
 * mail-notification values, and the per-recipient lists of mail body items. The file is parsed
 * once in the constructor, and each property reads its element from that tree, so a new instance
 * is needed to see later file changes. Missing elements give defaults: false, empty text, port 25,
 * code page 65001 and LCID 1033.
 */
using System;
using System.Collections.Generic;
using System.Xml;

using jp.co.teldanex.AriesManager.AriesUtil;

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// ユーザー設定(FMAUserSetting.xml)
	/// </summary>
	/// One child element of the root per property, named as the property, plus one
	/// SendScannerInfoMail element per mail recipient. A missing file or element gives the default.
	internal class FMAUserSettingXml : FMASettingXml
	{
		/// <summary>
		/// コンストラクタ
		/// </summary>
		internal FMAUserSettingXml() : this(null)
		{
		}

		internal FMAUserSettingXml(AMTrace trace) : base("FMAUserSetting.xml", trace)
		{
		}

		/// <summary>運用管理サーバへの登録</summary>
		internal bool Central_Registration { get { return GetBool("Central_Registration"); } }
		internal bool SNMPAgentSetting_ValidSnmpAgent { get { return GetBool("SNMPAgentSetting_ValidSnmpAgent"); } }
		internal bool MailNotification_MailNotifyControl { get { return GetBool("MailNotification_MailNotifyControl"); } }
		internal string MailNotification_SMTPAddress { get { return Get("MailNotification_SMTPAddress", ""); } }
		/// <summary>
		/// GetInt throws a FormatException when the element text is not an integer, and GetBool
		/// does the same for text other than true or false.
		/// </summary>
		internal int MailNotification_SMTPPortNumber { get { return GetInt("MailNotification_SMTPPortNumber", 25); } }
		internal bool MailNotification_NeedSrvAuthority { get { return GetBool("MailNotification_NeedSrvAuthority"); } }
		internal string MailNotification_AuthorityUserID { get { return Get("MailNotification_AuthorityUserID", ""); } }
		internal string MailNotification_AuthorityPassword { get { return Get("MailNotification_AuthorityPassword", ""); } }
		internal string MailNotification_FromMailAddress { get { return Get("MailNotification_FromMailAddress", ""); } }
		/// <summary>
		/// 65001 is the UTF-8 code page, so the default and the zero case in FMAEmail both send
		/// UTF-8.
		/// </summary>
		internal int MailNotification_CharCodePage { get { return GetInt("MailNotification_CharCodePage", 65001); } }
		/// <summary>
		/// 1033 is the LCID of English (United States).
		/// </summary>
		internal int MailNotification_parentLCID { get { return GetInt("MailNotification_parentLCID", 1033); } }

		/// <summary>
		/// 宛先ごとのスキャナ情報メールの表示項目(未設定時は空配列: 全項目)
		/// </summary>
		internal string[] GetSendScannnerInfoMailSettings(string address)
		{
			// Every SendScannerInfoMail element anywhere under the root whose Address attribute
			// matches case-insensitively adds its Item texts, trimmed. Two matching elements
			// therefore merge into one list.
			List<string> items = new List<string>();
			// The root is null when the file was missing, which yields an empty list.
			if (root != null)
			{
				foreach (XmlElement mail in root.GetElementsByTagName("SendScannerInfoMail"))
				{
					if (string.Equals(mail.GetAttribute("Address"), address, StringComparison.OrdinalIgnoreCase))
					{
						foreach (XmlElement item in mail.GetElementsByTagName("Item"))
						{
							items.Add(item.InnerText.Trim());
						}
					}
				}
			}
			// Never null. An empty array tells FMAEmail to show all sections, and the item names
			// it checks are ScannerAction, ErrorOccurred and Inventory.
			return items.ToArray();
		}
	}
}
