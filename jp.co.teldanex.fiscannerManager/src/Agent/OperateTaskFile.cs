using System;
using System.Globalization;
using System.IO;
using System.Text;

using jp.co.teldanex.AriesManager.AriesUtil;

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// 送信タスクファイル操作クラス
	/// </summary>
	/// Appends each task to the file of its send method, read by a sender outside this program:
	/// "[time]", the data lines, an empty line.
	internal class OperateTaskFile
	{
		/// <summary>
		/// 送信方法
		/// </summary>
		internal enum SendMethod
		{
			/// <summary>インベントリ送信(InventoryInfo.log)</summary>
			SEND_INVENTORY,
			/// <summary>スキャナ状態送信(ScannerStatus.log)</summary>
			SEND_SCANNER_STATUS,
			/// <summary>サーバ情報確認(NextCheckInfo.log)</summary>
			CHK_SERVER_INFO
		}

		private static readonly string[] FILE_NAMES = { "InventoryInfo.log", "ScannerStatus.log", "NextCheckInfo.log" };
		private static readonly object lockObject = new object();
		private readonly AMTrace trace;

		/// <summary>
		/// コンストラクタ
		/// </summary>
		internal OperateTaskFile(AMTrace trace)
		{
			this.trace = trace;
		}

		/// <summary>
		/// 送信タスクを書き込む
		/// </summary>
		internal void WriteTask(TaskInfo task)
		{
			StringBuilder text = new StringBuilder();
			text.AppendLine("[" + task.LogDatetime.ToString(FMOperateReqFile.TIME_FORMAT, CultureInfo.InvariantCulture) + "]");
			foreach (string line in task.TaskData ?? new string[0])
			{
				text.AppendLine(line);
			}
			text.AppendLine();
			string path = FMACommonLib.GetAgentCommonAppLocation() + FILE_NAMES[(int)task.SendMethod];
			lock (lockObject)
			{
				File.AppendAllText(path, text.ToString());
			}
			trace.Info("OperateTaskFile.WriteTask", string.Format("{0} written to {1}", task.SendMethod, path));
		}
	}
}
