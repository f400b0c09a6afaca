/*
 * Tests one request type each, driving FMExecReqTask through AgentTest's Run. Each test checks
 * what the run leaves behind: the send queue files, the MIB information, the managed-state and
 * update files, the inventories the stub server stored, the received mail and the shared UI event
 * state.
 */
using System;
using System.IO;
using System.Linq;
using jp.co.teldanex.AriesManager.AriesUtil;
using jp.co.teldanex.fiscannerManager.Agent;
using Xunit;

/// <summary>要求の種類ごとに1件</summary>
[Collection("Agent")]
public class RequestTests : AgentTest {
	public RequestTests(Servers srv) : base(srv) { }

	/// <summary>
	/// The statistics as AMStatistics writes them back, compared with both the queued inventory and
	/// the saved file.
	/// </summary>
	static readonly String Saved = new AMStatistics(Stat).ToString();

	[Fact]
	public void InventoryWhenManagedOrSpecStopIsQueuedWithSavedStatistics() {
		foreach (String action in new[] { "SLEEP", "SPEC_STOP" }) {
			Scanner(action);
			// SLEEP is tried with the scanner marked managed and SPEC_STOP with it unmanaged, and
			// both cases queue an inventory.
			Managed(action == "SLEEP" ? 1 : 0);
			File.WriteAllText(Dir + "FMAStatistics.txt", Saved);
			Run(Req(1, "Inventory", -1));
			Assert.Contains("SerialNo=SN1", Read("InventoryInfo.log"));
			Assert.Contains("Statistics=" + Saved, Read("InventoryInfo.log"));
			// The saved statistics go out with the inventory and the file is then deleted. Two
			// passes of the loop give two blocks in the inventory queue.
			Assert.False(File.Exists(Dir + "FMAStatistics.txt"));
		}
		Assert.Equal(2, Blocks("InventoryInfo.log"));
	}

	[Fact]
	public void ManualUpdateSendsInventoryRecordsReleasesAndStartsUpdate() {
		Scanner("SLEEP");
		Managed(1);
		// One release with type 1, ID 101, a name, an MD5 and options, tab-separated in the way
		// FMServer.FindAllTask splits them.
		File.WriteAllText(Dir + "ms/releases.txt", "1\t101\tDriver 2.0\tabc\t/quiet\n");
		Run(Req(1, "ManualUpdate", -1));
		Assert.Contains("SerialNo=SN1", File.ReadAllText(Directory.GetFiles(Dir + "ms/inventories").Single()));
		// The release is recorded against the driver as waiting to update, with ID 101.
		UpdateProductInfo driver = new FMAUpdateStateXml(null).UpdateProduct_Info[(int)FMAUpdateProductId.DRIVER];
		Assert.Equal(FMAUpdateState.WAIT_UPDATE, driver.state);
		Assert.Equal(101, driver.releaseId);
		Assert.True(Wait(() => Read("FMAUpdate.log").Contains("(/manual)")));
		// While the update runs, another manual update gets the level-1 "already running" notice and
		// an auto update is skipped.
		Run(Req(2, "ManualUpdate", -1), Req(3, "AutoUpdate", -1));
		// There is still only one stored inventory, because FMServer throws before any server
		// access while an update is running.
		Assert.Single(Directory.GetFiles(Dir + "ms/inventories"));
		Assert.Equal(1, Ui.EventInfo.MessageBoxLevel);
		Assert.Equal(FMACommonLib.GetMessage("Cause_ALREADY_RUNNING", null), Ui.EventInfo.MessageBoxMessage);
	}

	[Fact]
	public void ManualUpdateWithoutServerGivesLevel0NoticeAndRecordsNoConnection() {
		Managed(1);
		// With no server registered, FMServer cannot be built. The notice is level 0, unlike the
		// level-1 notice for an update that is already running.
		Server("", true);
		Run(Req(1, "ManualUpdate", -1));
		Assert.Equal(0, Ui.EventInfo.MessageBoxLevel);
		Assert.Equal(FMACommonLib.GetMessage("Cause_UPDATE_UNMANAGED_STATUS", null), Ui.EventInfo.MessageBoxMessage);
		Assert.Contains("<DRIVER>NON_SERVER_CONNECT</DRIVER>", Read("FMAUpdateReleaseState.xml"));
	}

	[Fact]
	public void AutoUpdateIsPutOffWhileUpdateRunsElseStartsIt() {
		Scanner("SLEEP");
		Managed(1);
		File.WriteAllText(Dir + "ms/releases.txt", "1\t101\tDriver 2.0\tabc\t/quiet\n");
		// In the update mode the companion set, the server connection finds an update under way:
		// the request is queued again for later.
		Ui.UpdateStatus = FMAgentOccured.UPDATE_WAIT;
		FMExecReqTask task = Start(Req(1, "AutoUpdate", -1));
		try {
			// The request is put back due more than 59 minutes from now. Its ID 2 shows it was
			// added while request 1 was still in the file, since RequestTask takes the highest ID
			// plus one.
			Assert.True(Wait(() => Tasks().Cast<RequestTaskItem>().Any(t => t.TaskID == 2 && t.TaskTime > DateTime.Now.AddMinutes(59))));
		} finally {
			Stop(task);
		}
		// Only the re-queued request is left, so the original was removed.
		Assert.Equal(FMOperateReqFile.FuncType.AutoUpdate, ((RequestTaskItem)Tasks().ToArray().Single()).FuncType);
		// No inventory was sent and no notice was shown: the auto update was put off silently.
		Assert.False(Directory.Exists(Dir + "ms/inventories"));
		Assert.Null(Ui.EventInfo.MessageBoxMessage);
		// With the mode cleared, the same request runs, sends the inventory and starts an auto
		// update.
		Ui.UpdateStatus = FMAgentOccured.UPDATE_NONE;
		Run(Req(1, "AutoUpdate", -1));
		Assert.Single(Directory.GetFiles(Dir + "ms/inventories"));
		Assert.True(Wait(() => Read("FMAUpdate.log").Contains("(/auto)")));
	}

	[Fact]
	public void SendStatusFromScannerWritesMibAndUiAndSpecStopMakesManaged() {
		Scanner("SPEC_STOP");
		// No user logged on: the status is taken as SLEEP.
		Run(Req(1, "SendStatus", -1));
		Assert.Contains("OperatingStatus=SLEEP", Read("FMAMibInfo.txt"));
		Assert.Equal(FMAgentOccured.AGENT_ERROR, Ui.ScannerConnectStatus);
		// While the status counts as SLEEP, nothing is marked managed and nothing is queued.
		Assert.Equal("", Read("FMAManagedStatus.txt") + Read("ScannerStatus.log"));
		Ui.IsUserLogon = true;
		Run(Req(2, "SendStatus", -1));
		Assert.Equal(FMAgentOccured.SCANNER_ERROR, Ui.ScannerConnectStatus);
		// SPEC_STOP seen with a user logged on marks the scanner managed and queues its status.
		Assert.Equal("1", Read("FMAManagedStatus.txt"));
		Assert.Contains("ScannerAction=SPEC_STOP", Read("ScannerStatus.log"));
	}

	[Fact]
	public void SendStatusReplaysStatusDataAtItsTaskTime() {
		Managed(1);
		// No scanner file exists here, so the status comes from the request's own data items.
		String line = Req(1, "SendStatus", -5, "ScannerAction=SPEC_STOP", "ErrStatus=HARD_ERROR", "UniqueID=U9", "LogType=Error");
		Run(line);
		// The queued block's header is the request's due time, five seconds in the past, not the
		// time of writing.
		Assert.StartsWith("[" + line.Split('\t')[2] + "]", Read("ScannerStatus.log"));
		Assert.Contains("UniqueID=U9", Read("ScannerStatus.log"));
		Assert.Contains("OperatingStatus=SPEC_STOP", Read("FMAMibInfo.txt"));
		Assert.Equal(FMAgentOccured.SCANNER_ERROR, Ui.ScannerConnectStatus);
	}

	[Fact]
	public void SopHardErrorThenJobEndWritesErrorAndClearOtherRecordDropped() {
		Scanner("SLEEP");
		Managed(1);
		// The first event is reported as a hard error, with the event time as its last scan time
		// and the raw bytes in the trap.
		Run(Req(1, "SOPEvent", -1, "EventDateTime=2026/01/02 03:04:05", "SopEventData=01AB"));
		String status = Read("ScannerStatus.log");
		Assert.Contains("ErrStatus=HARD_ERROR", status);
		Assert.Contains("LogType=Error", status);
		Assert.Contains("LastScanDateTime=2026/01/02 03:04:05", status);
		Assert.Contains("TrapEvent=HARD_ERROR 01AB", Read("FMAMibInfo.txt"));
		Assert.Equal(FMSendEventStatus.Occured, Ui.SendHardErrorOccured);
		// Event 0200 clears the error with a NORMAL record at its own time, while 0900 adds no
		// record, so there are two blocks in all.
		Run(Req(2, "SOPEvent", -1, "EventDateTime=2026/01/02 03:04:09", "SopEventData=0200"),
			Req(3, "SOPEvent", -1, "EventDateTime=2026/01/02 03:04:10", "SopEventData=0900"));
		// The statistics read from the scanner at the clearing event are saved.
		Assert.Equal(Saved, Read("FMAStatistics.txt"));
		// Only the text appended after the first record is checked.
		status = Read("ScannerStatus.log").Substring(status.Length);
		Assert.Contains("ErrStatus=NORMAL", status);
		Assert.Contains("LastScanDateTime=2026/01/02 03:04:09", status);
		Assert.Equal(2, Blocks("ScannerStatus.log"));
		// NeedErrorClear means the clearing still has to be reported.
		Assert.Equal(FMSendEventStatus.NeedErrorClear, Ui.SendHardErrorOccured);
	}

	[Fact]
	public void ScannerBootWritesStatusAndResetsErrorStateAndTrap() {
		Ui.SendHardErrorOccured = FMSendEventStatus.Occured;
		// The MIB file holds an earlier trap; the BOOT event empties the trap line and keeps the
		// other lines.
		File.WriteAllLines(Dir + "FMAMibInfo.txt", new[] { "OperatingStatus=SLEEP", "TrapEvent=HARD_ERROR 01" });
		// SerialNo goes to the event's inventory lines, not to the event fields.
		Run(Req(1, "ScannerEvent", -1, "EventType=BOOT", "EventDateTime=2026/01/02 03:04:05", "SerialNo=SN1"));
		Assert.Contains("LogType=BOOT", Read("ScannerStatus.log"));
		Assert.Contains("LastScanDateTime=2026/01/02 03:04:05", Read("ScannerStatus.log"));
		Assert.Equal(FMSendEventStatus.Normal, Ui.SendHardErrorOccured);
		Assert.Equal(new[] { "OperatingStatus=SLEEP", "TrapEvent=" }, File.ReadAllLines(Dir + "FMAMibInfo.txt"));
	}

	[Fact]
	public void CheckServerInfoWritesNextCheckOnlyWhenManaged() {
		// Without a managed-status file nothing is written; once the scanner is managed, one
		// server-check task is queued.
		Run(Req(1, "CheckServerInfo", -1));
		Assert.False(File.Exists(Dir + "NextCheckInfo.log"));
		Managed(1);
		Run(Req(2, "CheckServerInfo", -1));
		Assert.Equal(1, Blocks("NextCheckInfo.log"));
	}

	[Fact]
	public void SendMailReachesSmtpServerAtRequestAddressUnlessNotificationOff() {
		User(false);
		// With mail notification off nothing is sent, and this address must not appear in any
		// later mail either.
		Run(Req(1, "SendMailScannerInfo", -1, "MailAddress=off@test.local", "ScannerAction=SPEC_STOP", "ComputerName=PC1"));
		User(true);
		Run(Req(2, "SendMailScannerInfo", -1, "MailAddress=to@test.local", "ScannerAction=SPEC_STOP", "ComputerName=PC1", "SerialNo=SN1"));
		// Mail arrives asynchronously, so the collected server output is polled; on failure the
		// message shows all the mail received.
		Assert.True(Wait(() => Srv.Mail.Contains("To: to@test.local")), Srv.Mail);
		Assert.Contains("Scanner action: Stopped", Srv.Mail);
		// Only the items set for this address are shown.
		Assert.DoesNotContain("Serial number", Srv.Mail);
		Assert.DoesNotContain("off@test.local", Srv.Mail);
	}

	[Fact]
	public void NotifySupportStatusGivesBalloonNamingUnsupportedModule() {
		// A module ending in True is supported. The second run adds Driver 1.0, which ends in
		// False.
		String[] data = { "EventType=BOOT", "EventDateTime=2026/01/02 03:04:05", "UpdateModule=Agent,2.0,True" };
		Run(Req(1, "NotifySupportStatus", -1, data));
		// With every module supported, no balloon is set.
		Assert.Null(Ui.EventInfo.BalloonMessage);
		Run(Req(2, "NotifySupportStatus", -1, data.Concat(new[] { "UpdateModule=Driver,1.0,False" }).ToArray()));
		Assert.Equal(1, Ui.EventInfo.BalloonLevel);
		// The balloon names only the unsupported module, by name and version.
		Assert.Contains("Driver 1.0", Ui.EventInfo.BalloonMessage);
		Assert.DoesNotContain("Agent", Ui.EventInfo.BalloonMessage);
	}
}
