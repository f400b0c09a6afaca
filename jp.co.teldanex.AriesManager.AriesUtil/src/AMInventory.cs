/*
 * Holds one scanner's inventory record and converts it to and from key=value lines. Export writes
 * the six string properties first. It then writes an UpdateModule line for each module as
 * name,version,flag, and a Statistics line only when statistics are set. The String[] constructor
 * reads the same lines back, and the tests expect exporting a parsed record to give the identical
 * lines.
 */
using System;
using System.Collections.Generic;

namespace jp.co.teldanex.AriesManager.AriesUtil {
	/// <summary>
	/// インベントリ情報クラス
	/// </summary>
	public class AMInventory {
		/// <summary>コンピュータ名</summary>
		public String ComputerName { get; set; }

		/// <summary>ユニークID</summary>
		public String UniqueID { get; set; }

		/// <summary>スキャナ型名</summary>
		public String ScannerType { get; set; }

		/// <summary>シリアル番号</summary>
		public String SerialNo { get; set; }

		/// <summary>ベンダ</summary>
		public String Vendor { get; set; }

		/// <summary>インベントリ種別</summary>
		public String InventoryType { get; set; }

		/// <summary>統計情報(要求時のみ)</summary>
		public AMStatistics Statistics { get; set; }

		/// <summary>更新モジュール情報</summary>
		public AMInventoryUpdate invUpdate { get; private set; }

		/// <summary>
		/// インベントリ情報クラス コンストラクタ
		/// </summary>
		public AMInventory() {
			// invUpdate has only a private setter and is created here. The parsing constructor
			// chains to this one, so invUpdate exists before any UpdateModule line adds to it.
			this.invUpdate = new AMInventoryUpdate();
		}

		/// <summary>
		/// インベントリ情報クラス コンストラクタ
		/// </summary>
		/// <param name="lines">Export()の形式の行("key=value")</param>
		public AMInventory(String[] lines) : this() {
			foreach (String line in lines) {
				// Split at the first '=' only, so the statistics text keeps its own '=' signs.
				int i = line.IndexOf('=');
				if (i < 0) {
					continue;
				}
				// A key with nothing after '=' stores "" rather than null; "ComputerName=" gives
				// "".
				String value = line.Substring(i + 1);
				// Keys match case-sensitively. Unknown keys are skipped, a repeated plain key
				// overwrites the earlier value, and each UpdateModule line appends another module.
				switch (line.Substring(0, i)) {
					case "ComputerName": this.ComputerName = value; break;
					case "UniqueID": this.UniqueID = value; break;
					case "ScannerType": this.ScannerType = value; break;
					case "SerialNo": this.SerialNo = value; break;
					case "Vendor": this.Vendor = value; break;
					case "InventoryType": this.InventoryType = value; break;
					case "Statistics": this.Statistics = new AMStatistics(value); break;
					case "UpdateModule":
						// "ui,2.1,False" becomes AddModule("ui", "2.1", false). Fewer than three
						// pieces throws at m[1] or m[2], and a flag that is not True/False throws
						// in bool.Parse.
						String[] m = value.Split(',');
						this.invUpdate.AddModule(m[0], m[1], bool.Parse(m[2]));
						break;
				}
			}
		}

		/// <summary>
		/// "key=value"形式の行に出力
		/// </summary>
		public String[] Export() {
			List<String> lines = new List<String>();
			lines.Add("ComputerName=" + this.ComputerName);
			lines.Add("UniqueID=" + this.UniqueID);
			lines.Add("ScannerType=" + this.ScannerType);
			lines.Add("SerialNo=" + this.SerialNo);
			lines.Add("Vendor=" + this.Vendor);
			lines.Add("InventoryType=" + this.InventoryType);
			// Modules go out in insertion order. Their flag text comes from bool.ToString, which
			// bool.Parse reads back.
			foreach (String[] m in this.invUpdate.modules) {
				lines.Add("UpdateModule=" + String.Join(",", m));
			}
			if (this.Statistics != null) {
				lines.Add("Statistics=" + this.Statistics.ToString());
			}
			return lines.ToArray();
		}
	}

	/// <summary>
	/// 更新モジュール情報クラス
	/// </summary>
	public class AMInventoryUpdate {
		/// <summary>
		/// モジュール一覧(名前, バージョン, サポート可否)
		/// </summary>
		internal List<String[]> modules = new List<String[]>();

		/// <summary>
		/// モジュールの追加
		/// </summary>
		public void AddModule(String name, String version, bool supported) {
			// Keeping the flag as text lets Export join the triple with commas directly.
			this.modules.Add(new String[] { name, version, supported.ToString() });
		}

		/// <summary>
		/// サポート対象外モジュールの取得
		/// </summary>
		/// <returns>"名前 バージョン"の配列(なければ空配列)</returns>
		public String[] GetNotSupportUpdateModuleInfo() {
			List<String> list = new List<String>();
			foreach (String[] m in this.modules) {
				// Only modules whose flag parses as false are listed; AddModule("ui", "2.1",
				// false) yields "ui 2.1".
				if (!bool.Parse(m[2])) {
					list.Add(m[0] + " " + m[1]);
				}
			}
			return list.ToArray();
		}
	}
}
