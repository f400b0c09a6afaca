/*
 * Builds and sends one scanner-information mail. The caller sets the properties and then calls
 * SendMail, which does nothing while NotifyControl is false. The subject and header are resource
 * strings named after the mail type, and the body sections come from further resource strings, all
 * looked up in Culture. ToMailSettings chooses which of the three body sections appear. The
 * encoding, recipients and optional SMTP credentials are applied to a fresh MailMessage and
 * SmtpClient, which are disposed after the single Send.
 */
using System;
using System.Globalization;
using System.Net;
using System.Net.Mail;
using System.Text;

using jp.co.teldanex.AriesManager.AriesUtil;

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// メール送信クラス
	/// </summary>
	internal class FMAEmail
	{
		/// <summary>
		/// Used only as a prefix for resource names, so each mail type needs its own _Subject and
		/// _Header strings.
		/// </summary>
		private FMAMailType mailType;

		/// <summary>
		/// コンストラクタ
		/// </summary>
		/// <param name="mailType">メール種別</param>
		internal FMAEmail(FMAMailType mailType)
		{
			this.mailType = mailType;
		}

		/// <summary>メール通知するかどうか</summary>
		internal bool NotifyControl { get; set; }
		/// <summary>SMTPサーバアドレス</summary>
		internal string SmtpAddress { get; set; }
		/// <summary>SMTPポート番号</summary>
		internal int SmtpPortNumber { get; set; }
		/// <summary>SMTP認証が必要かどうか</summary>
		internal bool NeedSrvAuthority { get; set; }
		/// <summary>認証ユーザID</summary>
		internal string AuthorityUserID { get; set; }
		/// <summary>認証パスワード</summary>
		internal string AuthorityPassword { get; set; }
		/// <summary>送信元メールアドレス</summary>
		internal string FromMailAddress { get; set; }
		/// <summary>送信先メールアドレス</summary>
		internal string[] ToMailAddress { get; set; }
		/// <summary>文字コードページ (0 = UTF-8)</summary>
		internal int CharCodePage { get; set; }
		/// <summary>インベントリ情報</summary>
		internal AMInventory Inventory { get; set; }
		/// <summary>スキャナ動作状態</summary>
		internal AMScannerAction ScannerAction { get; set; }
		/// <summary>エラー発生有無</summary>
		internal bool ErrorOccurred { get; set; }
		/// <summary>メールのカルチャ</summary>
		internal CultureInfo Culture { get; set; }
		/// <summary>本文に載せる項目 (ScannerAction, ErrorOccurred, Inventory。空 = すべて)</summary>
		internal string[] ToMailSettings { get; set; }

		/// <summary>
		/// メールを送信する
		/// </summary>
		internal void SendMail()
		{
			// Returning here means none of the other properties needs to be set when notification
			// is off.
			if (!NotifyControl)
			{
				return;
			}
			// A positive code page is used as given, and zero or a negative value falls back to
			// UTF-8. The user-setting default of 65001 is itself UTF-8.
			Encoding encoding = CharCodePage > 0 ? Encoding.GetEncoding(CharCodePage) : Encoding.UTF8;
			// Both objects are disposed when the block ends, whether Send succeeds or throws;
			// exceptions are not caught here and reach the caller.
			using (MailMessage message = new MailMessage())
			using (SmtpClient client = new SmtpClient(SmtpAddress, SmtpPortNumber))
			{
				message.From = new MailAddress(FromMailAddress);
				// Each entry is added as a separate recipient, so ToMailAddress must be set before
				// this loop runs.
				foreach (string to in ToMailAddress)
				{
					message.To.Add(to);
				}
				message.SubjectEncoding = encoding;
				message.BodyEncoding = encoding;
				// Resource names are prefixed with the mail type, e.g. SENDSCANNNERINFO_MAIL_Subject.
				message.Subject = string.Format(Text(mailType + "_Subject"), Inventory.ComputerName);
				message.Body = GetBody();
				// Without authority the client sends with no credentials set, and the user ID and
				// password are ignored.
				if (NeedSrvAuthority)
				{
					client.Credentials = new NetworkCredential(AuthorityUserID, AuthorityPassword);
				}
				client.Send(message);
			}
		}

		/// <summary>
		/// 本文を作成する
		/// </summary>
		private string GetBody()
		{
			StringBuilder body = new StringBuilder();
			// Sections always come out in this fixed order (action, error, inventory), whatever
			// the order of ToMailSettings.
			body.AppendLine(string.Format(Text(mailType + "_Header"), Inventory.ComputerName));
			body.AppendLine();
			if (Shows("ScannerAction"))
			{
				// The action text is looked up by enum name, so a NO_CONTROL action reads the
				// resource Mail_Action_NO_CONTROL.
				body.AppendLine(string.Format(Text("Mail_ScannerAction"), Text("Mail_Action_" + ScannerAction)));
			}
			if (Shows("ErrorOccurred"))
			{
				body.AppendLine(string.Format(Text("Mail_ErrorOccurred"), Text(ErrorOccurred ? "Mail_Yes" : "Mail_No")));
			}
			if (Shows("Inventory"))
			{
				body.AppendLine(string.Format(Text("Mail_ComputerName"), Inventory.ComputerName));
				body.AppendLine(string.Format(Text("Mail_UniqueID"), Inventory.UniqueID));
				body.AppendLine(string.Format(Text("Mail_ScannerType"), Inventory.ScannerType));
				body.AppendLine(string.Format(Text("Mail_SerialNo"), Inventory.SerialNo));
				body.AppendLine(string.Format(Text("Mail_Vendor"), Inventory.Vendor));
				body.AppendLine(string.Format(Text("Mail_InventoryType"), Inventory.InventoryType));
			}
			return body.ToString();
		}

		/// <summary>
		/// A null or empty list shows every section; otherwise only the exactly matching,
		/// case-sensitive names are shown. For example, {"Inventory"} gives the header, a blank
		/// line and the six inventory lines only.
		/// </summary>
		private bool Shows(string item)
		{
			return ToMailSettings == null || ToMailSettings.Length == 0 || Array.IndexOf(ToMailSettings, item) >= 0;
		}

		/// <summary>
		/// A null Culture makes GetMessage use the thread's UI culture.
		/// </summary>
		private string Text(string name)
		{
			return FMACommonLib.GetMessage(name, Culture);
		}
	}
}
