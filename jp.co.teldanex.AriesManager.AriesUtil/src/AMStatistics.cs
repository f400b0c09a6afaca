/*
 * Holds one scanner's throughput statistics as string key/value pairs in a Hashtable, filled
 * either by parsing a device string of the form "key=value,key=value" or through the typed
 * properties. The typed getters convert the stored text back into strings, counts and a local
 * DateTime, and ToString writes the table back out in the same comma and equals format the string
 * constructor reads. Clone rebuilds a copy through the validating setters, and CompareTo orders
 * instances by last scan time.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Globalization;

namespace jp.co.teldanex.AriesManager.AriesUtil {
	/// <summary>
	/// statisticsコマンドによって取得するスキャナスループット統計情報クラス
	/// </summary>
	public class AMStatistics : IComparable {

		/// <summary>
		/// スキャナ型名を表すキー名
		/// </summary>
		private const string KEY_SCANNERTYPENAME = "stat_scannertypename";

		/// <summary>
		/// デバイスシリアル番号を表すキー名
		/// </summary>
		private const string KEY_SERIALNO = "stat_serialno";

		/// <summary>
		/// ADF側累積画数を表すキー名
		/// </summary>
		private const string KEY_ADF_TOTALTHROUGHPUT = "stat_adftotalthroughput";

		/// <summary>
		/// FB側累積画数を表すキー名
		/// </summary>
		private const string KEY_FB_TOTALTHROUGHPUT = "stat_fbtotalthroughput";

		/// <summary>
		/// 最終スキャン日時を表すキー名
		/// </summary>
		private const string KEY_LASTSCANDATETIME = "stat_lastscandatetime";

		/// <summary>
		/// スキャナスループット統計情報を表すHashTable
		/// </summary>
		private Hashtable statisticsValue = new Hashtable();

		/// <summary>
		/// スキャナスループット統計情報クラス コンストラクタ
		/// </summary>
		public AMStatistics() {
		}

		/// <summary>
		/// スキャナスループット統計情報クラス コンストラクタ
		/// </summary>
		/// <param name="statInfo">統計情報文字列(デバイスから取得したもの)</param>
		public AMStatistics(String statInfo) {
			if (!String.IsNullOrEmpty(statInfo)) {
				statInfo = statInfo.Trim();

				// Each comma-separated item is one pair; empty items, such as one left by a
				// trailing comma, are skipped. Keys are stored as given and bypass the property
				// setters' length checks.
				String[] statList = statInfo.Split(',');
				foreach (String statit in statList) {
					if (!String.IsNullOrEmpty(statit)) {
						String[] statParam = statit.Split('=');
						// A key repeated in the device string keeps its last value, because
						// SetValue replaces the earlier entry.
						this.SetValue(statParam[0], statParam[1]);
					}
				}
			}
		}

		/// <summary>
		/// スキャナスループット統計情報クラス コンストラクタ
		/// </summary>
		/// <param name="scannerTypeName">スキャナ型名</param>
		/// <param name="serialNo">デバイスシリアル番号</param>
		/// <param name="adfTotalThroughput">ADF側累積画数</param>
		/// <param name="fbTotalThroughput">FB側累積画数</param>
		/// <param name="lastScanDatetime">最終スキャン日時</param>
		public AMStatistics(String scannerTypeName, String serialNo,
			int adfTotalThroughput, int fbTotalThroughput, DateTime lastScanDatetime) {
			// Assigning through the properties applies their checks, so an empty or
			// over-64-character type name, or a serial number over 16 characters, throws
			// AMException here.
			this.ScannerTypeName = scannerTypeName;
			this.SerialNo = serialNo;
			this.AdfTotalThroughput = adfTotalThroughput;
			this.FbTotalThroughput = fbTotalThroughput;
			this.LastScanDatetime = lastScanDatetime;
		}

		/// <summary>
		/// 統計情報を表すHashTableの設定を行う
		/// </summary>
		/// <param name="key">キー名</param>
		/// <param name="value">値</param>
		private void SetValue(String key, String value) {
			if (this.statisticsValue == null) {
				this.statisticsValue = new Hashtable();
			}

			// Hashtable.Add throws on an existing key, so the old entry is removed first to make
			// this an overwrite.
			if (this.statisticsValue.ContainsKey(key)) {
				this.statisticsValue.Remove(key);
			}
			this.statisticsValue.Add(key, value);
		}

		/// <summary>
		/// 統計情報を表すHashTableから値を取得
		/// </summary>
		/// <param name="key">キー名</param>
		/// <returns>値</returns>
		public String GetValue(String key) {
			if (this.statisticsValue == null) {
				return String.Empty;
			}

			// The indexer returns null for a missing key, and every stored value is a String
			// because SetValue only accepts strings. Both a missing key and an empty value
			// therefore come back as String.Empty.
			String val = (String)this.statisticsValue[key];
			if (String.IsNullOrEmpty(val)) {
				return String.Empty;

			} else {
				return val;
			}
		}

		/// <summary>
		/// スキャナ型名を表すキー名
		/// </summary>
		public String ScannerTypeName {
			get {
				return this.GetValue(KEY_SCANNERTYPENAME);
			}

			set {
				// 64文字以下
				if (String.IsNullOrEmpty(value)) {
					throw new AMException(
						AMExceptionType.Error,
						AMExceptionCause.InvalidValue,
						"ScannerTypeName is empty.");
				}
				if (64 < value.Length) {
					throw new AMException(
						AMExceptionType.Error,
						AMExceptionCause.InvalidValue,
						"ScannerTypeName " + value + " has invalid length.");
				}
				this.SetValue(KEY_SCANNERTYPENAME, value);
			}
		}

		/// <summary>
		/// デバイスシリアル番号を表すキー名
		/// </summary>
		public String SerialNo {
			get {
				return this.GetValue(KEY_SERIALNO);
			}

			set {
				// nullの場合
				if (String.IsNullOrEmpty(value)) {
					// Unlike ScannerTypeName, a null or empty serial number is accepted and stored
					// as an empty string.
					value = String.Empty;
				}
				// 16文字以下
				if (16 < value.Length) {
					throw new AMException(
						AMExceptionType.Error,
						AMExceptionCause.InvalidValue,
						"SerialNo " + value + " has invalid length.");
				}
				this.SetValue(KEY_SERIALNO, value);
			}
		}

		/// <summary>
		/// ADF側累積画数を表すキー名
		/// </summary>
		public int AdfTotalThroughput {
			get {
				String val = this.GetValue(KEY_ADF_TOTALTHROUGHPUT);
				// nullの場合
				if (String.IsNullOrEmpty(val)) {
					// -1 stands for a count that was never set. A stored value that is not an
					// integer makes int.Parse throw.
					return -1;
				} else {
					return int.Parse(val);
				}
			}

			set {
				this.SetValue(KEY_ADF_TOTALTHROUGHPUT, value.ToString());
			}
		}

		/// <summary>
		/// FB側累積画数を表すキー名
		/// </summary>
		public int FbTotalThroughput {
			get {
				String val = this.GetValue(KEY_FB_TOTALTHROUGHPUT);
				// nullの場合
				if (String.IsNullOrEmpty(val)) {
					return -1;
				} else {
					return int.Parse(val);
				}
			}

			set {
				this.SetValue(KEY_FB_TOTALTHROUGHPUT, value.ToString());
			}
		}

		/// <summary>
		/// 最終スキャン日時を表すキー名
		/// </summary>
		public DateTime LastScanDatetime {
			get {
				String val = this.GetValue(KEY_LASTSCANDATETIME);
				// nullの場合
				if (String.IsNullOrEmpty(val)) {
					// DateTime.MinValue marks a last scan that was never set, so such a record sorts
					// first.
					return DateTime.MinValue;
				}
				// A stored value ending in an offset or "Z" is parsed into local time. A value
				// with no offset is treated as UTC by ToLocalTime.
				return DateTime.Parse(val).ToLocalTime();
			}

			set {
				// Values are kept as UTC with the invariant culture, so the stored text does not
				// depend on the machine's time zone or regional settings.
				this.SetValue(KEY_LASTSCANDATETIME,
					value.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.FFFFFFFK",
						CultureInfo.InvariantCulture));
			}
		}

		/// <summary>
		/// イメージスキャナ情報の文字列化
		/// </summary>
		/// <returns>連結文字列</returns>
		public override String ToString() {
			ArrayList statList = new ArrayList();
			String statit = String.Empty;
			// Hashtable enumeration order is not defined, so the pair order in the output can
			// differ from the order in which values were set. An empty table yields an empty
			// string.
			foreach (String key in this.statisticsValue.Keys) {
				statit = key + "=" + this.GetValue(key);
				statList.Add(statit);
			}
			return String.Join(",", (String[])statList.ToArray(typeof(String)));
		}

		/// <summary>
		/// インスタンスの複製作成
		/// </summary>
		/// <returns>複製作成したインスタンス</returns>
		public AMStatistics Clone() {
			AMStatistics retStat = new AMStatistics();

			// Device text may lack the model name or the last scan; the clone then lacks it too.
			if (!String.IsNullOrEmpty(this.GetValue(KEY_SCANNERTYPENAME))) {
				retStat.ScannerTypeName = this.ScannerTypeName;
			}
			// Only the five known keys are copied; any other pairs read from a device string are
			// dropped. A missing count reads as -1, and the clone then stores "-1" explicitly.
			retStat.SerialNo = this.SerialNo;
			retStat.AdfTotalThroughput = this.AdfTotalThroughput;
			retStat.FbTotalThroughput = this.FbTotalThroughput;
			if (!String.IsNullOrEmpty(this.GetValue(KEY_LASTSCANDATETIME))) {
				retStat.LastScanDatetime = this.LastScanDatetime;
			}

			return retStat;
		}

		/// <summary>
		/// オブジェクトの比較
		/// </summary>
		/// <param name="obj">比較するオブジェクト</param>
		/// <returns>-1は自分が小さい、1は相手が小さい、0は等しい</returns>
		public int CompareTo(object obj) {
			// 型を確認する
			if (null == obj) {
				throw new AMException(
					AMExceptionType.Error,
					AMExceptionCause.InvalidValue,
					"Object of AMStatistics is null.");
			}

			// The types must match exactly, so an instance of a subclass is rejected as well.
			if (!GetType().Equals(obj.GetType())) {
				throw new AMException(
					AMExceptionType.Error,
					AMExceptionCause.InvalidValue,
					"Object is not AMStatistics.");
			}

			// Ordering uses only the last scan time, so two records with equal times compare as 0
			// even if their other values differ.
			return this.LastScanDatetime.CompareTo(((AMStatistics)obj).LastScanDatetime);
		}
	}
}
