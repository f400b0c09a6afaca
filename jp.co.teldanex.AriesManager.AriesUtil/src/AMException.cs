using System;

namespace jp.co.teldanex.AriesManager.AriesUtil {
	/// <summary>
	/// 例外種別
	/// </summary>
	public enum AMExceptionType {
		/// <summary>エラー</summary>
		Error
	}

	/// <summary>
	/// 例外原因
	/// </summary>
	public enum AMExceptionCause {
		/// <summary>不正な値</summary>
		InvalidValue
	}

	/// <summary>
	/// AriesUtil の例外クラス
	/// </summary>
	public class AMException : Exception {
		/// <summary>
		/// 例外クラス コンストラクタ
		/// </summary>
		/// <param name="type">例外種別</param>
		/// <param name="cause">例外原因</param>
		/// <param name="message">メッセージ</param>
		public AMException(AMExceptionType type, AMExceptionCause cause, String message)
			: base(message) {
		}
	}
}
