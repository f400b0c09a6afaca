using System;
using System.Collections;
using System.Net;
using System.Text;

using jp.co.teldanex.AriesManager.AriesUtil;

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// 管理サーバ通信クラス
	/// </summary>
	internal class FMServer
	{
		private string computerName;
		private string serverAddress;
		private AMTrace trace;

		/// <summary>
		/// コンストラクタ
		/// </summary>
		/// <param name="computerName">コンピュータ名</param>
		/// <param name="trace">トレース</param>
		internal FMServer(string computerName, AMTrace trace)
		{
			this.computerName = computerName;
			this.trace = trace;
			// An update already under way is checked first, before any server access: a running
			// update process, or the update mode that the companion set (UPDATE_WAIT). A manual
			// update then reports ALREADY_RUNNING, and an auto update is put off.
			if (FMACommonLib.ExistUpdateProc() || UIEventTask.GetInstance().UpdateStatus == FMAgentOccured.UPDATE_WAIT)
			{
				throw new FMAException(FMAExceptionType.WARNING, FMAExceptionCause.ALREADY_RUNNING);
			}
			serverAddress = new FMARegistedServerInfoXml(trace).ServerInfo_ServerAddress;
			if (string.IsNullOrEmpty(serverAddress))
			{
				throw new FMAException(FMAExceptionType.ERROR, FMAExceptionCause.NONE_SERVERINFO);
			}
		}

		/// <summary>
		/// インベントリ情報を通知する
		/// </summary>
		/// <param name="inventory">インベントリ情報(key=value行)</param>
		/// <param name="f">呼出種別</param>
		internal void InformInventory(string[] inventory, WebServiceFunctionType f)
		{
			string url = GetUrl("InformInventory", "computer=" + Uri.EscapeDataString(computerName), f);
			trace.Info("FMServer.InformInventory", url);
			using (WebClient client = new WebClient())
			{
				client.Encoding = Encoding.UTF8;
				client.UploadString(url, "POST", string.Join("\r\n", inventory));
			}
		}

		/// <summary>
		/// リリース情報をすべて取得する
		/// </summary>
		/// <param name="uniqueId">ユニークID</param>
		/// <param name="f">呼出種別</param>
		internal void FindAllTask(string uniqueId, WebServiceFunctionType f, out int[] releaseType, out int[] releaseId,
			out string[] idString, out string[] md5, out string[] options)
		{
			string url = GetUrl("FindAllTask", "uniqueId=" + Uri.EscapeDataString(uniqueId), f);
			trace.Info("FMServer.FindAllTask", url);
			string text;
			using (WebClient client = new WebClient())
			{
				client.Encoding = Encoding.UTF8;
				text = client.DownloadString(url);
			}
			// One release a line: releaseType, releaseId, idString, md5, options, tab-separated.
			// A line that does not parse fails the whole call.
			ArrayList lines = new ArrayList();
			foreach (string line in text.Split('\n'))
			{
				if (line.Trim().Length > 0)
				{
					lines.Add(line.TrimEnd('\r').Split('\t'));
				}
			}
			releaseType = new int[lines.Count];
			releaseId = new int[lines.Count];
			idString = new string[lines.Count];
			md5 = new string[lines.Count];
			options = new string[lines.Count];
			for (int i = 0; i < lines.Count; i++)
			{
				string[] items = (string[])lines[i];
				releaseType[i] = int.Parse(items[0]);
				releaseId[i] = int.Parse(items[1]);
				idString[i] = items[2];
				md5[i] = items[3];
				options[i] = items.Length > 4 ? items[4] : "";
			}
		}

		/// <summary>
		/// 要求URLを作成する
		/// </summary>
		private string GetUrl(string function, string query, WebServiceFunctionType f)
		{
			return string.Format("{0}/{1}?{2}&function={3}", serverAddress.TrimEnd('/'), function, query, f);
		}
	}
}
