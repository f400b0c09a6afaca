// Stand-in for the scanner's driver and the scanner behind it (a device), which the agent asks
// for the scanner's state. No scanner is attached here: the state is read from the text file
// named by the environment variable FMA_SCANNER_STATE, one key=value a line (Action, Model,
// Serial, Vendor, InventoryType, Statistics, and Module once per update module).
// No variable or no file = no scanner connected.
using System;
using System.Collections.Generic;
using System.IO;

namespace ScannerDriverStub
{
	/// <summary>
	/// スキャナドライバの代替
	/// </summary>
	public class ScannerDriver
	{
		private const string STATE_VARIABLE = "FMA_SCANNER_STATE";
		private readonly Dictionary<string, string> values = new Dictionary<string, string>();
		private readonly List<string> modules = new List<string>();

		/// <summary>
		/// スキャナに接続する(未接続ならnull)
		/// </summary>
		public static ScannerDriver Open()
		{
			string path = Environment.GetEnvironmentVariable(STATE_VARIABLE);
			if (string.IsNullOrEmpty(path) || !File.Exists(path))
			{
				return null;
			}
			ScannerDriver driver = new ScannerDriver();
			foreach (string line in File.ReadAllLines(path))
			{
				// Split at the first '=', so the statistics text keeps its own '=' signs.
				int i = line.IndexOf('=');
				if (i < 0)
				{
					continue;
				}
				string key = line.Substring(0, i).Trim();
				string value = line.Substring(i + 1).Trim();
				if (key == "Module")
				{
					driver.modules.Add(value);
				}
				else
				{
					driver.values[key] = value;
				}
			}
			return driver;
		}

		private string Get(string key)
		{
			string value;
			return values.TryGetValue(key, out value) ? value : null;
		}

		/// <summary>動作状態(SLEEP, SPEC_STOP, NO_CONTROL)</summary>
		public string Action { get { return Get("Action"); } }

		/// <summary>スキャナ型名</summary>
		public string Model { get { return Get("Model"); } }

		/// <summary>シリアル番号</summary>
		public string Serial { get { return Get("Serial"); } }

		/// <summary>ベンダ種別(SUPPORT, OTHER)</summary>
		public string Vendor { get { return Get("Vendor"); } }

		/// <summary>インベントリ種別(SUPPORT, NOT_SUPPORT)</summary>
		public string InventoryType { get { return Get("InventoryType"); } }

		/// <summary>更新モジュール("名前,バージョン,True|False")</summary>
		public string[] Modules { get { return modules.ToArray(); } }

		/// <summary>statisticsコマンドの応答文字列</summary>
		public string Statistics { get { return Get("Statistics"); } }
	}
}
