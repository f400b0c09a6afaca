/*
 * Splits scanner event key=value lines into the event type, the event time and an inventory built
 * from every other line.
 */
using System;
using System.Collections.Generic;
using System.Globalization;

using jp.co.teldanex.AriesManager.AriesUtil;

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// スキャナイベントログ情報クラス
	/// </summary>
	internal class ScannerEventLogInfo
	{
		/// <summary>イベント種別</summary>
		internal EVENT_TYPE EventType { get; private set; }

		/// <summary>イベント日時</summary>
		internal DateTime EventDateTime { get; private set; }

		/// <summary>インベントリ情報</summary>
		internal AMInventory Inventory { get; private set; }

		/// <summary>
		/// コンストラクタ
		/// </summary>
		/// <param name="lines">"key=value"形式の行(EventType, EventDateTime, 残りはインベントリ情報)</param>
		internal ScannerEventLogInfo(string[] lines)
		{
			List<string> inventoryLines = new List<string>();
			foreach (string line in lines)
			{
				int i = line.IndexOf('=');
				// A line without '=' is taken whole as its key.
				string key = i < 0 ? line : line.Substring(0, i);
				if (key == "EventType")
				{
					// Enum.Parse throws on a name that EVENT_TYPE does not define, so the type
					// must be given by name, such as BOOT.
					EventType = (EVENT_TYPE)Enum.Parse(typeof(EVENT_TYPE), line.Substring(i + 1));
				}
				else if (key == "EventDateTime")
				{
					EventDateTime = DateTime.ParseExact(line.Substring(i + 1), "yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture);
				}
				else
				{
					// Keys are matched case-sensitively. Everything else, SerialNo for example,
					// goes to the inventory in its original order.
					inventoryLines.Add(line);
				}
			}
			Inventory = new AMInventory(inventoryLines.ToArray());
		}
	}
}
