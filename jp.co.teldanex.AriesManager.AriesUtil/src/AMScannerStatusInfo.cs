using System;
using System.Globalization;

namespace jp.co.teldanex.AriesManager.AriesUtil {
	/// <summary>
	/// スキャナ動作制御
	/// </summary>
	/// NO_CONTROL comes first, so a status whose action was never set does not claim a stopped
	/// scanner.
	public enum AMScannerAction { NO_CONTROL, SPEC_STOP, SLEEP }

	/// <summary>
	/// スキャナエラー状態
	/// </summary>
	public enum AMErrorStatus { NORMAL, HARD_ERROR }

	/// <summary>
	/// スキャナ状態情報クラス
	/// </summary>
	public class AMScannerStatusInfo {
		private const String DATE_FORMAT = "yyyy/MM/dd HH:mm:ss";

		/// <summary>スキャナ動作制御</summary>
		public AMScannerAction ScannerAction { get; set; }

		/// <summary>エラー状態</summary>
		public AMErrorStatus ErrStatus { get; set; }

		/// <summary>最終スキャン日時</summary>
		public DateTime LastScanDateTime { get; set; }

		/// <summary>ユニークID</summary>
		public String UniqueID { get; set; }

		/// <summary>ログ種別</summary>
		public String LogType { get; set; }

		/// <summary>
		/// スキャナ状態情報クラス コンストラクタ
		/// </summary>
		public AMScannerStatusInfo() {
		}

		/// <summary>
		/// スキャナ状態情報クラス コンストラクタ
		/// </summary>
		/// <param name="lines">Export()の形式の行("key=value")</param>
		public AMScannerStatusInfo(String[] lines) {
			foreach (String line in lines) {
				// Split at the first '=' only; lines without one and unknown keys are ignored.
				int i = line.IndexOf('=');
				if (i < 0) {
					continue;
				}
				String value = line.Substring(i + 1);
				switch (line.Substring(0, i)) {
					case "ScannerAction":
						this.ScannerAction = (AMScannerAction)Enum.Parse(typeof(AMScannerAction), value);
						break;
					case "ErrStatus":
						this.ErrStatus = (AMErrorStatus)Enum.Parse(typeof(AMErrorStatus), value);
						break;
					case "LastScanDateTime":
						this.LastScanDateTime = DateTime.ParseExact(value, DATE_FORMAT, CultureInfo.InvariantCulture);
						break;
					case "UniqueID":
						this.UniqueID = value;
						break;
					case "LogType":
						this.LogType = value;
						break;
				}
			}
		}

		/// <summary>
		/// "key=value"形式の行に出力
		/// </summary>
		public String[] Export() {
			return new String[] {
				"ScannerAction=" + this.ScannerAction,
				"ErrStatus=" + this.ErrStatus,
				"LastScanDateTime=" + this.LastScanDateTime.ToString(DATE_FORMAT, CultureInfo.InvariantCulture),
				"UniqueID=" + this.UniqueID,
				"LogType=" + this.LogType
			};
		}
	}
}
