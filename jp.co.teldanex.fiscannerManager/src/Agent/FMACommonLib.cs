using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Resources;
using System.Threading;
using System.Xml;

using jp.co.teldanex.AriesManager.AriesUtil;

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// エージェント共通ライブラリ
	/// </summary>
	internal static class FMACommonLib
	{
		private const string UNIQUE_ID_FILE = "FMAUniqueID.txt";
		private static readonly object lockObject = new object();
		private static readonly ResourceManager messages =
			new ResourceManager(typeof(FMACommonLib).Namespace + ".FMAMessages", typeof(FMACommonLib).Assembly);

		/// <summary>
		/// エージェントのフォルダ(区切り文字で終わる)
		/// </summary>
		internal static string GetAgentCommonAppLocation()
		{
			string dir = AppDomain.CurrentDomain.BaseDirectory;
			return dir.EndsWith(Path.DirectorySeparatorChar.ToString()) ? dir : dir + Path.DirectorySeparatorChar;
		}

		/// <summary>
		/// ユニークIDを取得する(初回に作成して保存する)
		/// </summary>
		internal static string GetUniqueID()
		{
			string path = GetAgentCommonAppLocation() + UNIQUE_ID_FILE;
			lock (lockObject)
			{
				if (File.Exists(path))
				{
					return File.ReadAllText(path).Trim();
				}
				string id = Guid.NewGuid().ToString();
				File.WriteAllText(path, id);
				return id;
			}
		}

		/// <summary>
		/// コンピュータ名を取得する
		/// </summary>
		internal static string GetComputerName()
		{
			return Environment.MachineName;
		}

		/// <summary>
		/// リトライ間隔(秒)を取得する: interval + 0..range の乱数
		/// </summary>
		internal static int GetRetryInterval(int range, int interval, Random rnd)
		{
			return interval + rnd.Next(range + 1);
		}

		/// <summary>
		/// カルチャIDを変換する
		/// </summary>
		/// FMA_TO_MAIL_LIB_PARENT gives the parent culture's LCID; a culture whose parent is the
		/// invariant culture keeps its own LCID.
		internal static int ConvertCultureID(FMAConvCulMode mode, int lcid)
		{
			CultureInfo parent = new CultureInfo(lcid).Parent;
			if (mode != FMAConvCulMode.FMA_TO_MAIL_LIB_PARENT || parent.Equals(CultureInfo.InvariantCulture))
			{
				return lcid;
			}
			return parent.LCID;
		}

		/// <summary>
		/// OSのカルチャを取得する
		/// </summary>
		internal static CultureInfo GetOsCultureInfo()
		{
			return CultureInfo.InstalledUICulture;
		}

		/// <summary>
		/// メッセージを取得する(culture が null のときはスレッドの UI カルチャ)
		/// </summary>
		internal static string GetMessage(string name, CultureInfo culture)
		{
			return messages.GetString(name, culture ?? Thread.CurrentThread.CurrentUICulture);
		}

		/// <summary>
		/// 未サポートドライバの警告メッセージを取得する(全てサポート時は空文字)
		/// </summary>
		internal static string GetNotSupportDriverMessage(string[] modules, CultureInfo culture, AMTrace trace)
		{
			if (modules == null || modules.Length == 0)
			{
				return "";
			}
			return string.Format(GetMessage("NotSupportDriverMessage", culture), string.Join(", ", modules));
		}

		/// <summary>
		/// リリース種別からアップデート製品IDを取得する(1..n → 0..n-1)
		/// </summary>
		internal static bool GetUpdIdbyReleaseId(int releaseType, out FMAUpdateProductId id)
		{
			id = (FMAUpdateProductId)(releaseType - 1);
			return Enum.IsDefined(typeof(FMAUpdateProductId), id);
		}

		/// <summary>
		/// アップデートプロセスを起動する
		/// </summary>
		internal static bool StartUpdateProc(bool manual)
		{
			try
			{
				ProcessStartInfo info = new ProcessStartInfo(GetUpdateProcPath(), manual ? "/manual" : "/auto");
				info.UseShellExecute = false;
				Process.Start(info);
				return true;
			}
			catch (Exception e)
			{
				FMATrace.TraceLogWrite(FMATrace.TraceLogType.TRACE_LOG, "StartUpdateProc failed: " + e.Message);
				return false;
			}
		}

		/// <summary>
		/// アップデートプロセスの起動有無
		/// </summary>
		internal static bool ExistUpdateProc()
		{
			string name = Path.GetFileNameWithoutExtension(GetUpdateProcPath());
			if (Process.GetProcessesByName(name).Length > 0)
			{
				return true;
			}
			// Under Mono a managed exe runs as "mono" or "mono-sgen"; only its command line
			// names the exe.
			foreach (Process p in Process.GetProcesses())
			{
				try
				{
					if (!p.ProcessName.StartsWith("mono"))
					{
						continue;
					}
					foreach (string arg in File.ReadAllText("/proc/" + p.Id + "/cmdline").Split('\0'))
					{
						if (string.Equals(Path.GetFileNameWithoutExtension(arg.Replace('\\', '/')), name, StringComparison.OrdinalIgnoreCase))
						{
							return true;
						}
					}
				}
				catch (Exception)
				{
					// The process ended while being looked at.
				}
			}
			return false;
		}

		/// <summary>
		/// エージェントのフォルダの XML ファイルを読む(ファイルがなければ rootName だけの文書)
		/// </summary>
		internal static XmlDocument LoadXml(string fileName, string rootName)
		{
			string path = GetAgentCommonAppLocation() + fileName;
			XmlDocument doc = new XmlDocument();
			if (File.Exists(path))
			{
				doc.Load(path);
			}
			else
			{
				doc.AppendChild(doc.CreateElement(rootName));
			}
			return doc;
		}

		private static string GetUpdateProcPath()
		{
			string path = new FMAgentSettingXml().Update_ProcessPath;
			return Path.IsPathRooted(path) ? path : GetAgentCommonAppLocation() + path;
		}
	}
}
