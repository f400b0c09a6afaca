using System;
using System.Globalization;
using System.IO;

namespace jp.co.teldanex.AriesManager.AriesUtil {
	/// <summary>
	/// トレースログ出力クラス
	/// </summary>
	public class AMTrace : IDisposable {
		/// <summary>
		/// トレース出力レベル
		/// </summary>
		public enum Priotity { Error, Warning, Info, Detail }

		/// <summary>
		/// ファイル書き込みの排他オブジェクト
		/// </summary>
		private static readonly object lockObj = new object();

		private String path;
		private Priotity priotity;
		// -1 means the log rotates by size and generation instead of by day.
		private int days = -1;
		private long size;
		private int generation;
		private String lastDayFile;

		/// <summary>
		/// 文字列からトレース出力レベルへの変換
		/// </summary>
		/// <param name="s">レベル名</param>
		/// <returns>トレース出力レベル(不明な場合はInfo)</returns>
		public static Priotity StringToProiority(String s) {
			foreach (Priotity p in Enum.GetValues(typeof(Priotity))) {
				if (String.Equals(p.ToString(), s, StringComparison.OrdinalIgnoreCase)) {
					return p;
				}
			}
			return Priotity.Info;
		}

		/// <summary>
		/// トレースログ出力クラス コンストラクタ(日単位)
		/// </summary>
		public AMTrace(String path, Priotity p, int days) {
			// Callers give Windows paths; '\' is a separator on every system, so each log keeps
			// the folder named in its path.
			this.path = path.Replace('\\', Path.DirectorySeparatorChar);
			this.priotity = p;
			this.days = days;
		}

		/// <summary>
		/// トレースログ出力クラス コンストラクタ(サイズ・世代単位)
		/// </summary>
		public AMTrace(String path, Priotity p, int size, int generation) {
			this.path = path.Replace('\\', Path.DirectorySeparatorChar);
			this.priotity = p;
			this.size = size;
			this.generation = generation;
		}

		/// <summary>エラー出力</summary>
		public void Error(String function, String message) {
			this.Write(Priotity.Error, function, message);
		}

		/// <summary>警告出力</summary>
		public void Warning(String function, String message) {
			this.Write(Priotity.Warning, function, message);
		}

		/// <summary>情報出力</summary>
		public void Info(String function, String message) {
			this.Write(Priotity.Info, function, message);
		}

		/// <summary>詳細出力</summary>
		public void Detail(String function, String message) {
			this.Write(Priotity.Detail, function, message);
		}

		/// <summary>例外出力</summary>
		public void Exception(String function, Exception e) {
			this.Write(Priotity.Error, function, e.ToString());
		}

		/// <summary>
		/// 終了処理
		/// </summary>
		public void Dispose() {
			// Each line opens and closes the file, so nothing stays open.
		}

		/// <summary>
		/// ログ出力
		/// </summary>
		private void Write(Priotity level, String function, String message) {
			if (this.priotity < level) {
				return;
			}
			lock (lockObj) {
				String file = this.path;
				String dir = Path.GetDirectoryName(Path.GetFullPath(file));
				Directory.CreateDirectory(dir);
				if (0 <= this.days) {
					// "x\name.log" becomes "x\name_yyyyMMdd.log"; old day files are removed once
					// per new day file.
					file = Path.Combine(dir, Path.GetFileNameWithoutExtension(this.path) + "_"
						+ DateTime.Now.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
						+ Path.GetExtension(this.path));
					if (file != this.lastDayFile) {
						this.lastDayFile = file;
						this.DeleteOldFiles(dir);
					}
				} else if (File.Exists(file) && this.size < new FileInfo(file).Length) {
					this.Rotate(file);
				}
				File.AppendAllText(file, String.Format("{0} [{1}] {2} : {3}{4}",
					DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss.fff", CultureInfo.InvariantCulture),
					level, function, message, Environment.NewLine));
			}
		}

		/// <summary>
		/// 保持日数を過ぎたログファイルの削除
		/// </summary>
		private void DeleteOldFiles(String dir) {
			String name = Path.GetFileNameWithoutExtension(this.path) + "_";
			String ext = Path.GetExtension(this.path);
			DateTime limit = DateTime.Today.AddDays(-this.days);
			foreach (String f in Directory.GetFiles(dir, name + "*" + ext)) {
				// The day is taken from the file name, not from the file's time stamps.
				String day = Path.GetFileName(f).Substring(name.Length);
				day = day.Substring(0, day.Length - ext.Length);
				DateTime date;
				if (DateTime.TryParseExact(day, "yyyyMMdd", CultureInfo.InvariantCulture,
					DateTimeStyles.None, out date) && date < limit) {
					File.Delete(f);
				}
			}
		}

		/// <summary>
		/// 世代ファイルの切り替え
		/// </summary>
		private void Rotate(String file) {
			// .(n-1) moves to .n down to file -> .1; the oldest generation is overwritten.
			for (int n = this.generation; 0 < n; n--) {
				String src = (n == 1) ? file : file + "." + (n - 1);
				String dst = file + "." + n;
				if (File.Exists(src)) {
					File.Delete(dst);
					File.Move(src, dst);
				}
			}
			// With no generations kept, the full file is simply dropped.
			File.Delete(file);
		}
	}
}
