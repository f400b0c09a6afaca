using System;
using System.IO;

using jp.co.teldanex.AriesManager.AriesUtil;
using ScannerDriverStub;

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// クライアント(スキャナ)情報クラス
	/// </summary>
	/// Asks the scanner's driver for the connected scanner's state, keeps the saved statistics and
	/// writes the MIB information file that the SNMP extension reads.
	internal class FMClientInfo
	{
		private const string STATISTICS_FILE = "FMAStatistics.txt";
		private const string MIB_INFO_FILE = "FMAMibInfo.txt";
		private static readonly string[] MIB_KEYS = { "OperatingStatus=", "TrapEvent=" };
		private AMTrace trace;

		/// <summary>
		/// コンストラクタ
		/// </summary>
		internal FMClientInfo(AMTrace trace)
		{
			this.trace = trace;
		}

		/// <summary>
		/// スキャナ状態を取得する
		/// </summary>
		internal AMScannerStatusInfo GetScannerStatus()
		{
			ScannerDriver driver = ScannerDriver.Open();
			AMScannerStatusInfo status = new AMScannerStatusInfo();
			// Without a connected scanner there is nothing to control.
			status.ScannerAction = driver == null ? AMScannerAction.NO_CONTROL
				: (AMScannerAction)Enum.Parse(typeof(AMScannerAction), driver.Action);
			status.UniqueID = FMACommonLib.GetUniqueID();
			trace.Detail("FMClientInfo.GetScannerStatus", "ScannerAction=" + status.ScannerAction);
			return status;
		}

		/// <summary>
		/// インベントリ情報を取得する
		/// </summary>
		/// <param name="withStatistics">保存済み統計情報を含めるか</param>
		internal AMInventory GetInventory(bool withStatistics)
		{
			ScannerDriver driver = ScannerDriver.Open();
			FMInventoryType invType = FMInventoryType.NOT_SUPPORT;
			FMVendorType vendorType = FMVendorType.UNKNOWN;
			GetTypes(driver, ref invType, ref vendorType);

			AMInventory inventory = new AMInventory();
			inventory.ComputerName = FMACommonLib.GetComputerName();
			inventory.UniqueID = FMACommonLib.GetUniqueID();
			inventory.InventoryType = invType.ToString();
			inventory.Vendor = vendorType.ToString();
			if (driver != null)
			{
				inventory.ScannerType = driver.Model;
				inventory.SerialNo = driver.Serial;
				foreach (string module in driver.Modules)
				{
					string[] m = module.Split(',');
					inventory.invUpdate.AddModule(m[0], m[1], bool.Parse(m[2]));
				}
			}
			string path = FMACommonLib.GetAgentCommonAppLocation() + STATISTICS_FILE;
			if (withStatistics && File.Exists(path))
			{
				inventory.Statistics = new AMStatistics(File.ReadAllText(path));
			}
			trace.Detail("FMClientInfo.GetInventory", string.Format("ScannerType={0} withStatistics={1}", inventory.ScannerType, withStatistics));
			return inventory;
		}

		/// <summary>
		/// インベントリ種別とベンダ種別を取得する
		/// </summary>
		internal void GetInvTypeAndVenderType(ref FMInventoryType invType, ref FMVendorType vendorType)
		{
			GetTypes(ScannerDriver.Open(), ref invType, ref vendorType);
		}

		private static void GetTypes(ScannerDriver driver, ref FMInventoryType invType, ref FMVendorType vendorType)
		{
			// No scanner, or a type the driver does not report, gives NOT_SUPPORT and UNKNOWN.
			invType = FMInventoryType.NOT_SUPPORT;
			vendorType = FMVendorType.UNKNOWN;
			if (driver != null && !string.IsNullOrEmpty(driver.InventoryType))
			{
				invType = (FMInventoryType)Enum.Parse(typeof(FMInventoryType), driver.InventoryType);
			}
			if (driver != null && !string.IsNullOrEmpty(driver.Vendor))
			{
				vendorType = (FMVendorType)Enum.Parse(typeof(FMVendorType), driver.Vendor);
			}
		}

		/// <summary>
		/// 統計情報を取得して保存する
		/// </summary>
		internal void SetStatistics()
		{
			string FunctionName = "FMClientInfo.SetStatistics";
			ScannerDriver driver = ScannerDriver.Open();
			string text = driver == null ? null : driver.Statistics;
			// Nothing is saved when there is no scanner or it gives no statistics; the file
			// saved before stays.
			if (string.IsNullOrEmpty(text))
			{
				trace.Info(FunctionName, "no statistics.");
				return;
			}
			File.WriteAllText(FMACommonLib.GetAgentCommonAppLocation() + STATISTICS_FILE, new AMStatistics(text).ToString());
			trace.Info(FunctionName, "saved.");
		}

		/// <summary>
		/// 保存済み統計情報を削除する
		/// </summary>
		internal void DeleteStatistics()
		{
			File.Delete(FMACommonLib.GetAgentCommonAppLocation() + STATISTICS_FILE);
			trace.Info("FMClientInfo.DeleteStatistics", "deleted.");
		}

		/// <summary>
		/// MIB情報に動作状態を書き込む
		/// </summary>
		internal void WriteMibInfoOperatingStatus(AMScannerAction action)
		{
			WriteMibInfo(0, action.ToString());
		}

		/// <summary>
		/// MIB情報にトラップイベントを書き込む
		/// </summary>
		internal void WriteMibInfoTrapEvent(string eventText)
		{
			WriteMibInfo(1, eventText);
		}

		/// <summary>
		/// MIB情報のトラップイベントをクリアする
		/// </summary>
		internal void ClearMibInfoTrapEvent()
		{
			WriteMibInfo(1, string.Empty);
		}

		/// <summary>
		/// MIB情報ファイルの1行を書き換える(もう1行はそのまま)
		/// </summary>
		private void WriteMibInfo(int index, string value)
		{
			string path = FMACommonLib.GetAgentCommonAppLocation() + MIB_INFO_FILE;
			string[] lines = (string[])MIB_KEYS.Clone();
			if (File.Exists(path))
			{
				foreach (string line in File.ReadAllLines(path))
				{
					for (int i = 0; i < MIB_KEYS.Length; i++)
					{
						if (line.StartsWith(MIB_KEYS[i]))
						{
							lines[i] = line;
						}
					}
				}
			}
			lines[index] = MIB_KEYS[index] + value;
			File.WriteAllLines(path, lines);
			trace.Info("FMClientInfo.WriteMibInfo", lines[index]);
		}
	}
}
