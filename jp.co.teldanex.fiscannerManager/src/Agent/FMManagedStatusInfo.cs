using System.Globalization;
using System.IO;

using jp.co.teldanex.AriesManager.AriesUtil;

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// 管理状態情報(FMAManagedStatus.txt)
	/// </summary>
	/// 1 = managed (the scanner was seen stopped by the specification), 0 = not yet.
	internal class FMManagedStatusInfo
	{
		private const string FILE_NAME = "FMAManagedStatus.txt";
		private readonly AMTrace trace;
		private readonly string path;

		/// <summary>
		/// コンストラクタ(保存された管理状態を読む、未保存は 0)
		/// </summary>
		internal FMManagedStatusInfo(AMTrace trace)
		{
			this.trace = trace;
			path = FMACommonLib.GetAgentCommonAppLocation() + FILE_NAME;
			if (File.Exists(path))
			{
				ManagedStatus = int.Parse(File.ReadAllText(path).Trim(), CultureInfo.InvariantCulture);
			}
		}

		internal int ManagedStatus { get; set; }

		/// <summary>
		/// 管理状態を保存する
		/// </summary>
		internal void SaveManagedStatus()
		{
			File.WriteAllText(path, ManagedStatus.ToString(CultureInfo.InvariantCulture));
			trace.Info("FMManagedStatusInfo.SaveManagedStatus", "ManagedStatus=" + ManagedStatus);
		}
	}
}
