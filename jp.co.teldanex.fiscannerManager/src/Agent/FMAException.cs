using System;

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// 例外種別
	/// </summary>
	internal enum FMAExceptionType
	{
		/// <summary>警告</summary>
		WARNING,
		/// <summary>エラー</summary>
		ERROR
	}

	/// <summary>
	/// 例外要因
	/// </summary>
	internal enum FMAExceptionCause
	{
		/// <summary>未管理状態、またはアップデート対象なし</summary>
		UPDATE_UNMANAGED_STATUS,
		/// <summary>アップデート処理が実行中</summary>
		ALREADY_RUNNING,
		/// <summary>サーバ情報なし</summary>
		NONE_SERVERINFO,
		/// <summary>プロセス起動失敗</summary>
		PROCESS_CREATE_ERROR,
		/// <summary>不明</summary>
		UNKNOWN
	}

	/// <summary>
	/// エージェント例外クラス
	/// </summary>
	internal class FMAException : Exception
	{
		private FMAExceptionCause cause;

		/// <summary>
		/// コンストラクタ
		/// </summary>
		internal FMAException(FMAExceptionType type, FMAExceptionCause cause)
			: base(string.Format("{0}: {1}", type, cause))
		{
			this.cause = cause;
		}

		/// <summary>
		/// 例外要因
		/// </summary>
		internal FMAExceptionCause Cause
		{
			get { return cause; }
		}

		/// <summary>
		/// 要因メッセージを取得する
		/// </summary>
		internal string GetCauseString()
		{
			// The text comes from the agent's messages in the thread's UI culture.
			return FMACommonLib.GetMessage("Cause_" + cause, null);
		}
	}

	/// <summary>
	/// 終了要求による中断例外クラス
	/// </summary>
	internal class FMAInterruptedException : FMAException
	{
		/// <summary>
		/// コンストラクタ
		/// </summary>
		internal FMAInterruptedException(FMAExceptionType type, FMAExceptionCause cause)
			: base(type, cause)
		{
		}
	}
}
