/*
 * Carries one send task: the queue file it goes to, its time header and its data lines.
 */
using System;

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// 送信タスク情報
	/// </summary>
	internal class TaskInfo
	{
		internal OperateTaskFile.SendMethod SendMethod { get; set; }
		internal DateTime LogDatetime { get; set; }
		/// <summary>データ行 "key=value"</summary>
		internal string[] TaskData { get; set; }
	}
}
