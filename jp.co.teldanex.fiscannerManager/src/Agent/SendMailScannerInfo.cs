/*
 * Holds a mail-notification request parsed from key=value lines. The destination address and the
 * scanner action are taken out, and every other line builds the inventory. ErrorOccurred is the
 * only value that can be changed after construction.
 */
using System;
using System.Collections;

using jp.co.teldanex.AriesManager.AriesUtil;

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// スキャナ情報通知メールの要求データ
	/// </summary>
	internal class SendMailScannerInfo
	{
		private string mailAddress;
		private AMScannerAction scannerAction;
		private AMInventory inventory;
		private bool errorOccurred;

		/// <summary>
		/// コンストラクタ
		/// </summary>
		/// <param name="lines">要求データ(key=value行)</param>
		internal SendMailScannerInfo(string[] lines)
		{
			// MailAddress and ScannerAction are taken out; every other line is an inventory line.
			ArrayList rest = new ArrayList();
			foreach (string line in lines)
			{
				int pos = line.IndexOf('=');
				string key = pos < 0 ? line : line.Substring(0, pos);
				// A line without '=' gets an empty value. For ScannerAction, that empty name makes
				// Enum.Parse throw.
				string value = pos < 0 ? "" : line.Substring(pos + 1);
				if (key == "MailAddress")
				{
					// If MailAddress appears more than once, the last value wins. If it is absent,
					// the field stays null.
					mailAddress = value;
				}
				else if (key == "ScannerAction")
				{
					scannerAction = (AMScannerAction)Enum.Parse(typeof(AMScannerAction), value);
				}
				else
				{
					rest.Add(line);
				}
			}
			// ToArray(typeof(string)) yields the string[] that AMInventory takes. If no lines are
			// left, the array is empty.
			inventory = new AMInventory((string[])rest.ToArray(typeof(string)));
		}

		/// <summary>送信先メールアドレス</summary>
		internal string MailAddress
		{
			get { return mailAddress; }
		}

		/// <summary>スキャナ動作状態</summary>
		internal AMScannerAction ScannerAction
		{
			get { return scannerAction; }
		}

		/// <summary>インベントリ情報</summary>
		internal AMInventory Inventory
		{
			get { return inventory; }
		}

		/// <summary>エラー発生有無</summary>
		internal bool ErrorOccurred
		{
			get { return errorOccurred; }
			set { errorOccurred = value; }
		}
	}
}
