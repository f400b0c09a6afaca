/*
 * Reads a SOP event's time and raw bytes from key=value lines. Lines without '=' and unknown keys
 * are skipped, and a repeated key overwrites the earlier value.
 */
using System;
using System.Globalization;

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// SOPイベント情報クラス
	/// </summary>
	internal class SOPEventInfo
	{
		/// <summary>イベント日時</summary>
		internal DateTime EventDateTime { get; private set; }

		/// <summary>SOPイベントデータ</summary>
		internal byte[] SopEventData { get; private set; }

		/// <summary>
		/// コンストラクタ
		/// </summary>
		/// <param name="lines">"key=value"形式の行(EventDateTime, SopEventData(16進))</param>
		internal SOPEventInfo(string[] lines)
		{
			foreach (string line in lines)
			{
				int i = line.IndexOf('=');
				if (i < 0)
				{
					continue;
				}
				string value = line.Substring(i + 1);
				switch (line.Substring(0, i))
				{
					case "EventDateTime":
						// A time that is not in exactly this format throws, and the whole
						// constructor fails with it.
						EventDateTime = DateTime.ParseExact(value, "yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture);
						break;
					case "SopEventData":
						// Two hex digits per byte, without separators.
						SopEventData = new byte[value.Length / 2];
						for (int n = 0; n < SopEventData.Length; n++)
						{
							SopEventData[n] = Convert.ToByte(value.Substring(n * 2, 2), 16);
						}
						break;
				}
			}
		}
	}
}
