/*
 * Turns scanner events into scanner status records and queues them for sending. SendSopError
 * builds a HARD_ERROR record for a SOP event and also writes a trap event to the MIB information.
 * SendErrAndCosumableInfo builds a NORMAL record whose log type is the scanner event's type. Both
 * pass through WriteStatus, which wraps the exported status in a TaskInfo stamped with the current
 * time and appends it to the scanner status queue through OperateTaskFile. The written task is
 * handed back to the caller through the ref parameter.
 */
using System;

using jp.co.teldanex.AriesManager.AriesUtil;

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// スキャナイベント出力クラス
	/// </summary>
	internal class FMOutputScannerEvent
	{
		private AMTrace trace;

		/// <summary>
		/// コンストラクタ
		/// </summary>
		internal FMOutputScannerEvent(AMTrace trace)
		{
			this.trace = trace;
		}

		/// <summary>
		/// 重大なハード障害を送信キューとMIB情報に書き込む
		/// </summary>
		/// <param name="sopData">SOPイベントデータ</param>
		/// <param name="eventDateTime">イベント日時</param>
		/// <param name="inventory">インベントリ情報</param>
		/// <param name="task">書き込んだタスク</param>
		internal void SendSopError(byte[] sopData, DateTime eventDateTime, AMInventory inventory, ref TaskInfo task)
		{
			AMScannerStatusInfo status = new AMScannerStatusInfo();
			status.ErrStatus = AMErrorStatus.HARD_ERROR;
			status.LogType = "Error";
			status.LastScanDateTime = eventDateTime;
			status.UniqueID = inventory.UniqueID;
			task = WriteStatus(status);

			// The trap event names the error and carries the record in hex.
			FMClientInfo client = new FMClientInfo(trace);
			// BitConverter gives "01-AB" for the bytes 0x01 and 0xAB, so with the dashes removed
			// the trap text is "HARD_ERROR 01AB".
			client.WriteMibInfoTrapEvent(AMErrorStatus.HARD_ERROR + " " + BitConverter.ToString(sopData).Replace("-", ""));
			trace.Info("FMOutputScannerEvent.SendSopError", "end.");
		}

		/// <summary>
		/// スキャナイベントの状態を送信キューに書き込む
		/// </summary>
		/// <param name="info">スキャナイベントログ情報</param>
		/// <param name="eventDateTime">イベント日時</param>
		/// <param name="task">書き込んだタスク</param>
		internal void SendErrAndCosumableInfo(ScannerEventLogInfo info, DateTime eventDateTime, ref TaskInfo task)
		{
			AMScannerStatusInfo status = new AMScannerStatusInfo();
			status.ErrStatus = AMErrorStatus.NORMAL;
			status.LogType = info.EventType.ToString();
			status.LastScanDateTime = eventDateTime;
			// The SOP error takes the unique ID from the inventory it is given, but this record
			// takes it from FMACommonLib.
			status.UniqueID = FMACommonLib.GetUniqueID();
			task = WriteStatus(status);
			trace.Info("FMOutputScannerEvent.SendErrAndCosumableInfo", "end. EventType=" + info.EventType);
		}

		private TaskInfo WriteStatus(AMScannerStatusInfo status)
		{
			TaskInfo task = new TaskInfo();
			task.SendMethod = OperateTaskFile.SendMethod.SEND_SCANNER_STATUS;
			// LogDatetime is the time of writing and becomes the block's "[time]" header, while
			// LastScanDateTime keeps the event's own time.
			task.LogDatetime = DateTime.Now;
			task.TaskData = status.Export();
			OperateTaskFile operateTask = new OperateTaskFile(trace);
			operateTask.WriteTask(task);
			return task;
		}
	}
}
