/*
 * Shared fixture and base class for the agent's request tests. Servers starts two local Python
 * processes: a management-server stub that keeps its files in the ms folder, and an aiosmtpd SMTP
 * server whose printed output is collected as the received mail. xUnit shares one Servers instance
 * across the Agent collection, and parallel runs are turned off because every test uses the same
 * data folder and the UIEventTask singleton. Each AgentTest constructor clears the data files and
 * UI state and writes fresh settings. A test then writes scanner and managed-state files, puts
 * request lines in the queue and runs FMExecReqTask until the queue is empty.
 */
using System;
using System.Collections;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using jp.co.teldanex.AriesManager.AriesUtil;
using jp.co.teldanex.fiscannerManager.Agent;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>テスト用のローカルサーバ(管理サーバの代替と SMTP サーバ)</summary>
public class Servers : IDisposable {
	public readonly int HttpPort = FreePort(), SmtpPort = FreePort();
	readonly StringBuilder mail = new StringBuilder();
	readonly Process http, smtp;

	public Servers() {
		// The stub script is found five folders up from the data folder, and the stub is told to
		// keep its files under Dir + "ms".
		String ms = Path.GetFullPath(AgentTest.Dir + "../../../../../stubs/ManagementServer/management_server.py");
		http = Python(String.Format("-u \"{0}\" --port {1} --dir \"{2}ms\"", ms, HttpPort, AgentTest.Dir), null);
		// -u keeps Python's output unbuffered, so each mail the SMTP server prints reaches the
		// mail buffer as soon as it arrives.
		smtp = Python("-u -m aiosmtpd -n -l 127.0.0.1:" + SmtpPort, mail);
		// Start-up is polled until both ports accept a TCP connection, for at most Wait's default
		// of 15 seconds.
		Assert.True(AgentTest.Wait(() => Listens(HttpPort) && Listens(SmtpPort)), "servers did not start");
	}

	/// <summary>
	/// The lock is needed because output lines are appended on the process's event thread.
	/// </summary>
	public String Mail { get { lock (mail) { return mail.ToString(); } } }

	Process Python(String args, StringBuilder output) {
		ProcessStartInfo info = new ProcessStartInfo("/usr/bin/python3", args) {
			UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
		Process p = Process.Start(info);
		p.OutputDataReceived += (s, e) => { if (output != null) lock (output) { output.AppendLine(e.Data); } };
		// Standard error is read but discarded, so a full error pipe cannot stall a server.
		p.ErrorDataReceived += (s, e) => { };
		p.BeginOutputReadLine();
		p.BeginErrorReadLine();
		return p;
	}

	/// <summary>
	/// Binding to port 0 lets the system pick a free loopback port, which is released again so a
	/// server can take it.
	/// </summary>
	static int FreePort() {
		TcpListener l = new TcpListener(System.Net.IPAddress.Loopback, 0);
		l.Start();
		int port = ((System.Net.IPEndPoint)l.LocalEndpoint).Port;
		l.Stop();
		return port;
	}

	static bool Listens(int port) {
		// A connection that succeeds counts as listening. A refused one throws SocketException and
		// counts as not yet.
		try { using (new TcpClient("127.0.0.1", port)) { return true; } } catch (SocketException) { return false; }
	}

	public void Dispose() {
		foreach (Process p in new[] { http, smtp }) {
			if (!p.HasExited) { p.Kill(); }
			p.WaitForExit(5000);
		}
	}
}

[CollectionDefinition("Agent")]
public class AgentCollection : ICollectionFixture<Servers> { }

/// <summary>
/// 共通処理: 設定とファイルを初期化し、要求をキューに置いて FMExecReqTask を動かす
/// </summary>
[Collection("Agent")]
public abstract class AgentTest {
	/// <summary>
	/// The agent and the tests read and write the same files in this common folder.
	/// </summary>
	public static readonly String Dir = FMACommonLib.GetAgentCommonAppLocation();
	/// <summary>
	/// This statistics text goes into each scanner state file and, re-written by AMStatistics, is
	/// what the tests compare the saved statistics against.
	/// </summary>
	public const String Stat = "stat_scannertypename=MODEL-1,stat_serialno=SN1,stat_adftotalthroughput=1200,stat_fbtotalthroughput=30,stat_lastscandatetime=2026-12-16T01:00:00Z";
	static readonly AMTrace trace = new AMTrace(Dir + "Logs/tests.log", AMTrace.Priotity.Error, 1 << 20, 1);
	protected readonly Servers Srv;
	/// <summary>
	/// The UI state is a singleton, so its values would carry over between tests unless the
	/// constructor resets them.
	/// </summary>
	private protected readonly UIEventTask Ui = UIEventTask.GetInstance();

	protected AgentTest(Servers srv) {
		Srv = srv;
		Environment.SetEnvironmentVariable("FMA_SCANNER_STATE", Dir + "scanner.txt");
		// Any update process left from an earlier test must end first, or FMServer would refuse
		// updates as already running.
		Assert.True(Wait(() => !FMACommonLib.ExistUpdateProc()), "update process still running");
		foreach (String f in new[] { "FMOperateReq.txt", "FMAManagedStatus.txt", "FMAStatistics.txt", "FMAMibInfo.txt", "InventoryInfo.log",
				"ScannerStatus.log", "NextCheckInfo.log", "FMAUpdateState.xml", "FMAUpdateReleaseState.xml", "FMAUpdate.log", "scanner.txt", "ms/releases.txt" }) {
			File.Delete(Dir + f);
		}
		if (Directory.Exists(Dir + "ms/inventories")) { Directory.Delete(Dir + "ms/inventories", true); }
		Directory.CreateDirectory(Dir + "ms");
		Ui.IsUserLogon = false;
		Ui.SendHardErrorOccured = FMSendEventStatus.Normal;
		Ui.RemoveMessageBoxInfo();
		Ui.RemoveBalloonInfo();
		// Every FMAgentOccured property starts at AGENT_ERROR. For example, SendStatus without a
		// logged-on user leaves ScannerConnectStatus at that value.
		foreach (PropertyInfo p in typeof(FMEventInfo).GetProperties().Where(p => p.PropertyType == typeof(FMAgentOccured))) {
			p.SetValue(Ui.EventInfo, FMAgentOccured.AGENT_ERROR);
		}
		Xml("FMAgentSetting", E("Task_RequestCheckInterval", 100) + E("Task_RequestThreadWaitTime", 5000)
			+ E("Maintenance_IntervalRange", 0) + E("Maintenance_Interval", 3600));
		User(true);
		// Registers the local management server and turns mail notification on, pointed at the
		// local SMTP server.
		Server("http://127.0.0.1:" + Srv.HttpPort + "/", true);
	}

	static String E(String name, object value) { return "<" + name + ">" + value + "</" + name + ">"; }

	static void Xml(String root, String inner) { File.WriteAllText(Dir + root + ".xml", "<" + root + ">" + inner + "</" + root + ">"); }

	protected void User(bool mail, int smtpPort = 0) {
		Xml("FMAUserSetting", E("Central_Registration", true) + E("MailNotification_MailNotifyControl", mail)
			+ E("MailNotification_SMTPAddress", "127.0.0.1") + E("MailNotification_SMTPPortNumber", smtpPort == 0 ? Srv.SmtpPort : smtpPort)
			+ E("MailNotification_FromMailAddress", "agent@test.local") + E("MailNotification_CharCodePage", 20127)
			+ "<SendScannerInfoMail Address=\"to@test.local\"><Item>ScannerAction</Item></SendScannerInfoMail>");
	}

	/// <summary>
	/// An empty address makes FMServer throw NONE_SERVERINFO.
	/// </summary>
	protected static void Server(String address, bool clearSupported) {
		Xml("FMARegistedServerInfo", E("ServerInfo_IsErrorClearSupported", clearSupported)
			+ E("ServerInfo_StatusSendMode", true) + E("ServerInfo_ServerAddress", address));
	}

	protected static void Scanner(String action, String vendor = "SUPPORT", String invType = "SUPPORT", String serial = "SN1") {
		File.WriteAllLines(Dir + "scanner.txt", new[] { "Action=" + action, "Model=MODEL-1", "Serial=" + serial, "Vendor=" + vendor,
			"InventoryType=" + invType, "Module=Driver,1.0,True", "Statistics=" + Stat });
	}

	/// <summary>
	/// 1 means managed and 0 means not, as FMManagedStatusInfo reads it.
	/// </summary>
	protected static void Managed(int status) { File.WriteAllText(Dir + "FMAManagedStatus.txt", status.ToString()); }

	protected static String T(DateTime t) { return t.ToString("yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture); }

	/// <summary>要求の1行: seconds 秒後に期限(負 = 期限済み)</summary>
	protected static String Req(int id, String type, int seconds, params String[] data) {
		// Builds a line in FMOperateReqFile's format; for example, Req(1, "Inventory", -1) is
		// request 1, due one second ago, with no data items.
		return String.Join("\t", new[] { id.ToString(), type, T(DateTime.Now.AddSeconds(seconds)) }.Concat(data));
	}

	protected static String Read(String file) { return File.Exists(Dir + file) ? File.ReadAllText(Dir + file) : ""; }

	/// <summary>送信キューファイルの件数("[時刻]" の行数)</summary>
	protected static int Blocks(String file) { return Read(file).Split('\n').Count(l => l.StartsWith("[")); }

	protected static ArrayList Tasks() {
		ArrayList list = new ArrayList();
		// The queue is read the way the agent reads it, so lines that cannot be parsed are not
		// counted.
		new FMOperateReqFile(trace).GetAllTask(ref list);
		return list;
	}

	public static bool Wait(Func<bool> done, int ms = 15000) {
		// Checks every 50 ms until done returns true or ms milliseconds have passed, and returns
		// the outcome for the caller to assert.
		for (Stopwatch sw = Stopwatch.StartNew(); sw.ElapsedMilliseconds < ms; Thread.Sleep(50)) {
			if (done()) { return true; }
		}
		return false;
	}

	/// <summary>
	/// 要求を置いて開始する。キューは開始前に書く: 同じプロセス内で書き込みが重なると Mono は共有違反にする。
	/// </summary>
	private protected static FMExecReqTask Start(params String[] lines) {
		File.WriteAllLines(Dir + "FMOperateReq.txt", lines);
		FMExecReqTask task = new FMExecReqTask();
		task.Start();
		return task;
	}

	private protected static void Stop(FMExecReqTask task) {
		task.Exit();
		task.ThreadJoin();
	}

	/// <summary>要求をすべて処理させて止める</summary>
	protected static void Run(params String[] lines) {
		FMExecReqTask task = Start(lines);
		// An empty queue means every request was handled and removed. The task is stopped even
		// when the wait fails.
		try { Assert.True(Wait(() => Tasks().Count == 0), "requests left in the queue"); } finally { Stop(task); }
	}
}
