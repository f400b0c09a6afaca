using System;

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// サーバからのメッセージ情報
	/// </summary>
	/// Serializable, because a copy of it crosses the remoting channel to the companion.
	[Serializable]
	public class FMEventInfo
	{
		public FMAgentOccured ScannerConnectStatus { get; set; }
		public FMAgentOccured NetworkErrorStatus { get; set; }
		public FMAgentOccured SendMailStatus { get; set; }
		public FMAgentOccured SendTrapStatus { get; set; }
		public FMAgentOccured ServerConnectStatus { get; set; }
		public FMAgentOccured UpdateStatus { get; set; }
		public DateTime MessageBoxDateTime { get; set; }
		public int MessageBoxLevel { get; set; }
		/// <summary>null: メッセージボックス情報なし</summary>
		public string MessageBoxMessage { get; set; }
		public int BalloonLevel { get; set; }
		/// <summary>null: バルーン情報なし</summary>
		public string BalloonMessage { get; set; }

		/// <summary>
		/// メッセージボックス情報を格納する
		/// </summary>
		public void SetMessageBoxInfo(DateTime eventTime, int level, string message)
		{
			MessageBoxDateTime = eventTime;
			MessageBoxLevel = level;
			MessageBoxMessage = message;
		}

		/// <summary>
		/// メッセージボックス情報をクリアする
		/// </summary>
		public void RemoveMessageBoxInfo()
		{
			SetMessageBoxInfo(DateTime.MinValue, 0, null);
		}

		/// <summary>
		/// バルーン情報を格納する
		/// </summary>
		public void SetBallonInfo(int level, string message)
		{
			BalloonLevel = level;
			BalloonMessage = message;
		}

		/// <summary>
		/// バルーン情報をクリアする
		/// </summary>
		public void RemoveBalloonInfo()
		{
			SetBallonInfo(0, null);
		}

		/// <summary>
		/// 複製を作成する
		/// </summary>
		public FMEventInfo Clone()
		{
			return (FMEventInfo)MemberwiseClone();
		}
	}
}
