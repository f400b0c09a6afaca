using jp.co.teldanex.AriesManager.AriesUtil;

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// SOPイベントデータ解析クラス
	/// </summary>
	internal class Bin2SOPObj
	{
		/// <summary>
		/// SOPイベント種別
		/// </summary>
		internal enum TYPE { HARD_ERROR, JOBEND, INVENTORY, NOT_SELECT }

		/// <summary>SOPイベント種別</summary>
		internal TYPE dtype;

		/// <summary>
		/// コンストラクタ
		/// </summary>
		/// <param name="data">SOPイベントデータ</param>
		/// <param name="trace">トレース</param>
		internal Bin2SOPObj(byte[] data, AMTrace trace)
		{
			// The record's first byte gives its type: 1 hard error, 2 job end, 3 inventory.
			// Anything else, and an empty record, has no handler.
			dtype = TYPE.NOT_SELECT;
			if (data.Length > 0 && data[0] >= 1 && data[0] <= 3)
			{
				dtype = (TYPE)(data[0] - 1);
			}
			trace.Detail("Bin2SOPObj.Bin2SOPObj", string.Format("length={0} type={1}", data.Length, dtype));
		}
	}
}
