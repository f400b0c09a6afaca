/*
 * Tests the agent's task rules and its remote interface: timed tasks, stopping, dropping data from
 * unmanaged or unsupported scanners, clearing the hard-error state, event notices and update mode.
 * Most tests set up the scanner and settings through base-class helpers, run requests, then check
 * the files under Dir and the fields of Ui. Ui and those files are shared between tests, and xUnit
 * runs tests of one collection one after another, not in parallel.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using jp.co.teldanex.fiscannerManager.Agent;
using jp.co.teldanex.fiscannerManager.FMCommon;
using jp.co.teldanex.fiscannerManager.FMEventManager;
using Xunit;

/// <summary>リモート呼び出しと処理規則</summary>
[Collection("Agent")]
public class RuleTests : AgentTest {
	/// <summary>
	/// xUnit supplies the shared Servers fixture, which the base class receives.
	/// </summary>
	public RuleTests(Servers srv) : base(srv) { }

	/// <summary>
	/// Yields null once the task has left the queue; SingleOrDefault throws if two queued tasks
	/// share an id.
	/// </summary>
	RequestTaskItem Task(int id) { return Tasks().Cast<RequestTaskItem>().SingleOrDefault(t => t.TaskID == id); }

	[Fact]
	public void TaskIsDueOnlyAfterItsTimeAndWaitsQueuedTillThen() {
		// IsTimeToDo is private, so reflection reaches it; if it were renamed, GetMethod would
		// return null and Invoke would throw.
		MethodInfo isTimeToDo = typeof(FMExecReqTask).GetMethod("IsTimeToDo", BindingFlags.NonPublic | BindingFlags.Instance);
		DateTime now = DateTime.Now;
		Scanner("SLEEP");
		Managed(1);
		FMExecReqTask task = Start(Req(1, "CheckServerInfo", -1), Req(2, "CheckServerInfo", 3), Req(3, "Inventory", 3),
			Req(4, "NotifySupportStatus", 3, "UpdateModule=Driver,1.0,False"), Req(5, "SendMailScannerInfo", 3, "MailAddress=later@test.local"));
		try {
			// With equal times the task is not due; one tick later it is, so the second time must
			// be strictly later than the first.
			Assert.False((bool)isTimeToDo.Invoke(task, new object[] { now, now }));
			Assert.True((bool)isTimeToDo.Invoke(task, new object[] { now, now.AddTicks(1) }));
			// The inventory not yet due keeps a snapshot taken now; it is sent later as it was.
			Assert.True(Wait(() => Task(1) == null && Task(3).Data.Contains("SerialNo=SN1")));
			Assert.NotNull(Task(2));
			Assert.NotNull(Task(4));
			Assert.NotNull(Task(5));
			// One block so far, from task 1; task 2 adds the second block after the scanner
			// changes.
			Assert.Equal(1, Blocks("NextCheckInfo.log"));
			// Changing the scanner state lets the queued tasks run and the queue empty.
			Scanner("SLEEP", serial: "SN2");
			Assert.True(Wait(() => Tasks().Count == 0));
		} finally {
			// Stopping in finally ends the task thread even when an assertion fails.
			Stop(task);
		}
		Assert.Equal(2, Blocks("NextCheckInfo.log"));
		// The log holds SN1 although the scanner now reports SN2.
		Assert.Contains("SerialNo=SN1", Read("InventoryInfo.log"));
		Assert.True(Wait(() => Srv.Mail.Contains("To: later@test.local")));
	}

	[Fact]
	public void StopWhileAHandlerOutlastsTheWaitLetsTheThreadEndCleanly() {
		// Port 0 lets the system pick a free port; the listener accepts but never sends anything.
		TcpListener silent = new TcpListener(IPAddress.Loopback, 0);
		silent.Start();
		User(true, ((IPEndPoint)silent.LocalEndpoint).Port);
		FMExecReqTask task = Start(Req(1, "SendMailScannerInfo", -1, "MailAddress=to@test.local"));
		// The mail waits for a greeting that never comes, past the stop's wait.
		using (silent.AcceptTcpClient()) {
			Stop(task);
		}
		silent.Stop();
		// The end line may be logged after Stop returns, so the test polls for it.
		Assert.True(Wait(() => Read("Logs/execreqtask.log").TrimEnd().EndsWith("ExecEventTaskThread : end.")));
	}

	[Fact]
	public void UnmanagedInventoryIsDiscardedKeepingStatistics() {
		Scanner("SLEEP");
		File.WriteAllText(Dir + "FMAStatistics.txt", Stat);
		// No Managed call here, so the inventory is dropped while the statistics file stays.
		Run(Req(1, "Inventory", -1));
		Assert.False(File.Exists(Dir + "InventoryInfo.log"));
		Assert.True(File.Exists(Dir + "FMAStatistics.txt"));
	}

	[Fact]
	public void EventsOfUnsupportedScannerAreDroppedButBootIsNot() {
		Managed(1);
		Scanner("SLEEP", vendor: "OTHER");
		Run(Req(1, "SOPEvent", -1, "EventDateTime=2026/01/02 03:04:05", "SopEventData=01"),
			Req(2, "ScannerEvent", -1, "EventType=SOP_SCAN_FAIL", "EventDateTime=2026/01/02 03:04:05"));
		Scanner("SLEEP", invType: "NOT_SUPPORT");
		Run(Req(3, "SOPEvent", -1, "EventDateTime=2026/01/02 03:04:05", "SopEventData=01"));
		// Both reads must give empty text: no status or MIB data was written for the three events.
		Assert.Equal("", Read("ScannerStatus.log") + Read("FMAMibInfo.txt"));
		Assert.Equal(FMSendEventStatus.Normal, Ui.SendHardErrorOccured);
		Run(Req(4, "ScannerEvent", -1, "EventType=BOOT", "EventDateTime=2026/01/02 03:04:05"));
		Assert.Contains("LogType=BOOT", Read("ScannerStatus.log"));
	}

	[Fact]
	public void ClearEventFollowsHardErrorState() {
		Managed(1);
		Scanner("SLEEP");
		String jobEnd = "SopEventData=02";
		// Normal: nothing to clear.
		Run(Req(1, "SOPEvent", -1, jobEnd));
		Assert.False(File.Exists(Dir + "ScannerStatus.log"));
		// Occured, but no channel carries a clear (server, SNMP and mail off): state kept.
		Ui.SendHardErrorOccured = FMSendEventStatus.Occured;
		Server("", false);
		User(false);
		Run(Req(2, "SOPEvent", -1, jobEnd));
		Assert.False(File.Exists(Dir + "ScannerStatus.log"));
		Assert.Equal(FMSendEventStatus.Occured, Ui.SendHardErrorOccured);
		// NeedErrorClear: the second clear resets the state and the trap event.
		Server("", true);
		Ui.SendHardErrorOccured = FMSendEventStatus.NeedErrorClear;
		// The trap event is set beforehand so that its clearing can be seen afterwards.
		File.WriteAllLines(Dir + "FMAMibInfo.txt", new[] { "OperatingStatus=SLEEP", "TrapEvent=HARD_ERROR 01" });
		Run(Req(3, "SOPEvent", -1, jobEnd));
		Assert.Contains("ErrStatus=NORMAL", Read("ScannerStatus.log"));
		Assert.Equal(FMSendEventStatus.Normal, Ui.SendHardErrorOccured);
		// The TrapEvent key stays, with an empty value.
		Assert.Contains("TrapEvent=" + Environment.NewLine, Read("FMAMibInfo.txt"));
	}

	[Fact]
	public void GetEventInfoListReturnsThenClearsNotices() {
		Ui.SetMessageBoxInfo(DateTime.Now, 2, "box");
		Ui.SetBalloonInfo(1, "balloon");
		Ui.ScannerConnectStatus = FMAgentOccured.SCANNER_ERROR;
		FMEventInfo info = null;
		Assert.Equal(0, new FMRemoteInterface().GetEventInfoList(ref info));
		Assert.Equal(new object[] { 2, "box", 1, "balloon" }, new object[] { info.MessageBoxLevel, info.MessageBoxMessage, info.BalloonLevel, info.BalloonMessage });
		// A second call gets no messages, so each call clears them, but the connection status is
		// kept.
		Assert.Equal(0, new FMRemoteInterface().GetEventInfoList(ref info));
		Assert.Null(info.MessageBoxMessage);
		Assert.Null(info.BalloonMessage);
		Assert.Equal(FMAgentOccured.SCANNER_ERROR, info.ScannerConnectStatus);
	}

	[Fact]
	public void SetAgentStatusStartsAndEndsUpdateMode() {
		FMRemoteInterface remote = new FMRemoteInterface();
		Assert.Equal(0, remote.SetAgentStatus(FMAgentStatusType.UPDATE_MODE, FMAgentStatusMode.START_FUNCTION, false));
		Assert.Equal(FMAgentOccured.UPDATE_WAIT, Ui.UpdateStatus);
		Assert.Equal(0, remote.SetAgentStatus(FMAgentStatusType.UPDATE_MODE, FMAgentStatusMode.END_FUNCTION, false));
		Assert.Equal(FMAgentOccured.UPDATE_NONE, Ui.UpdateStatus);
	}

	[Fact]
	public void SetAgentStatusWithWorkInProgressWaitsOnlyWhenAsked() {
		FMRemoteInterface remote = new FMRemoteInterface();
		// While SendMailStatus is 1, a start that does not wait leaves UpdateStatus at
		// UPDATE_NONE.
		Ui.SendMailStatus = (FMAgentOccured)1;
		Assert.Equal(0, remote.SetAgentStatus(FMAgentStatusType.UPDATE_MODE, FMAgentStatusMode.START_FUNCTION, false));
		Assert.Equal(FMAgentOccured.UPDATE_NONE, Ui.UpdateStatus);
		// SEND_END arrives after about 300 ms, so the waiting call below can only return
		// UPDATE_WAIT after that.
		new Thread(() => { Thread.Sleep(300); Ui.SendMailStatus = FMAgentOccured.SEND_END; }).Start();
		Assert.Equal(0, remote.SetAgentStatus(FMAgentStatusType.UPDATE_MODE, FMAgentStatusMode.START_FUNCTION, true));
		Assert.Equal(FMAgentOccured.UPDATE_WAIT, Ui.UpdateStatus);
	}
}
