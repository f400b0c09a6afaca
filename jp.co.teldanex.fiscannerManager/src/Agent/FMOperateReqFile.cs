using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;

using jp.co.teldanex.AriesManager.AriesUtil;

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// 処理要求通知ファイル操作クラス(FMOperateReq.txt)
	/// </summary>
	/// One task a line, tab-separated: TaskID, FuncType name, TaskTime ("yyyy/MM/dd HH:mm:ss"),
	/// then the data items "key=value". A line that cannot be read is skipped and kept.
	internal class FMOperateReqFile
	{
		/// <summary>
		/// 処理要求種別
		/// </summary>
		internal enum FuncType
		{
			Inventory,
			ManualUpdate,
			AutoUpdate,
			SendStatus,
			SOPEvent,
			ScannerEvent,
			CheckServerInfo,
			SendMailScannerInfo,
			NotifySupportStatus
		}

		internal const string TIME_FORMAT = "yyyy/MM/dd HH:mm:ss";
		private const string FILE_NAME = "FMOperateReq.txt";
		/// <summary>Shared by every writer of the file in this process.</summary>
		private static readonly object lockObject = new object();
		private readonly AMTrace trace;
		private readonly string path;

		/// <summary>
		/// コンストラクタ
		/// </summary>
		internal FMOperateReqFile(AMTrace trace)
		{
			this.trace = trace;
			path = FMACommonLib.GetAgentCommonAppLocation() + FILE_NAME;
		}

		/// <summary>
		/// 全ての処理要求を取得する
		/// </summary>
		internal void GetAllTask(ref ArrayList list)
		{
			foreach (string line in ReadLines())
			{
				RequestTaskItem item = Parse(line);
				if (item != null)
				{
					list.Add(item);
				}
			}
		}

		/// <summary>
		/// 処理要求を削除する
		/// </summary>
		internal void RemoveTask(int taskId)
		{
			Rewrite(taskId, null, true);
		}

		/// <summary>
		/// 処理要求のデータを設定する
		/// </summary>
		internal void SetTaskData(int taskId, string[] data)
		{
			Rewrite(taskId, data, false);
		}

		/// <summary>
		/// 処理要求を追加する(seconds 秒後に実行)
		/// </summary>
		internal void RequestTask(FuncType type, int seconds)
		{
			lock (lockObject)
			{
				int maxId = 0;
				List<string> lines = new List<string>(ReadLines());
				foreach (string line in lines)
				{
					RequestTaskItem item = Parse(line);
					if (item != null && item.TaskID > maxId)
					{
						maxId = item.TaskID;
					}
				}
				string text = Format(maxId + 1, type, DateTime.Now.AddSeconds(seconds), null);
				lines.Add(text);
				File.WriteAllLines(path, lines.ToArray());
				trace.Info("FMOperateReqFile.RequestTask", text);
			}
		}

		private string[] ReadLines()
		{
			lock (lockObject)
			{
				return File.Exists(path) ? File.ReadAllLines(path) : new string[0];
			}
		}

		/// <summary>
		/// The task's line is dropped (remove) or given the new data; every other line is kept as it is.
		/// </summary>
		private void Rewrite(int taskId, string[] data, bool remove)
		{
			lock (lockObject)
			{
				List<string> lines = new List<string>();
				foreach (string line in ReadLines())
				{
					RequestTaskItem item = Parse(line);
					if (item == null || item.TaskID != taskId)
					{
						lines.Add(line);
					}
					else if (!remove)
					{
						lines.Add(Format(taskId, item.FuncType, item.TaskTime, data));
					}
				}
				File.WriteAllLines(path, lines.ToArray());
			}
		}

		private static string Format(int taskId, FuncType type, DateTime time, string[] data)
		{
			string line = taskId + "\t" + type + "\t" + time.ToString(TIME_FORMAT, CultureInfo.InvariantCulture);
			return data == null || data.Length == 0 ? line : line + "\t" + string.Join("\t", data);
		}

		private RequestTaskItem Parse(string line)
		{
			if (line.Trim().Length == 0)
			{
				return null;
			}
			string[] fields = line.Split('\t');
			try
			{
				RequestTaskItem item = new RequestTaskItem();
				item.TaskID = int.Parse(fields[0], CultureInfo.InvariantCulture);
				item.FuncType = (FuncType)Enum.Parse(typeof(FuncType), fields[1]);
				if (!Enum.IsDefined(typeof(FuncType), item.FuncType))
				{
					throw new FormatException(fields[1]);
				}
				item.TaskTime = DateTime.ParseExact(fields[2], TIME_FORMAT, CultureInfo.InvariantCulture);
				item.Data = new string[fields.Length - 3];
				Array.Copy(fields, 3, item.Data, 0, item.Data.Length);
				return item;
			}
			catch (Exception)
			{
				trace.Detail("FMOperateReqFile.Parse", "invalid line skipped: " + line);
				return null;
			}
		}
	}
}
