/*
 * Tests AMTrace's level filter, its size-and-generation rotation and its day-file cleanup in fresh
 * temp folders. Also tests the text round trips of AMScannerStatusInfo and AMInventory through
 * Export and their line constructors.
 */
using System;
using System.Globalization;
using System.IO;
using jp.co.teldanex.AriesManager.AriesUtil;
using Xunit;

public class AMTraceAndDataTests {
	static String NewDir() {
		return Path.Combine(Path.GetTempPath(), "amtrace_" + Guid.NewGuid().ToString("N"));
	}

	[Fact]
	public void LevelFilterAndSizeGenerationRotation() {
		Assert.Equal(AMTrace.Priotity.Detail, AMTrace.StringToProiority("detail"));
		// Name matching ignores case, and an unknown name falls back to Info.
		Assert.Equal(AMTrace.Priotity.Info, AMTrace.StringToProiority("x"));
		// The sub folder does not exist yet; the first write that passes the level filter creates
		// it.
		String dir = NewDir(), file = Path.Combine(dir, "sub", "t.log");
		AMTrace trace = new AMTrace(file, AMTrace.Priotity.Info, 10, 2);
		trace.Detail("F", "hidden");
		// Detail is above the Info threshold, so Write returns before creating either the folder
		// or the file.
		Assert.False(File.Exists(file));
		for (int i = 1; i <= 4; i++) {
			trace.Info("F", "m" + i);
		}
		// Every line passes 10 bytes, so each write after the first rotates: m4 in file, m3 in .1, m2 in .2.
		Assert.Contains("[Info] F : m4", File.ReadAllText(file));
		Assert.Contains("m3", File.ReadAllText(file + ".1"));
		Assert.Contains("m2", File.ReadAllText(file + ".2"));
		// Two generations are kept, so no .3 ever appears.
		Assert.False(File.Exists(file + ".3"));
		Directory.Delete(dir, true);
	}

	[Fact]
	public void DayFilesOlderThanDaysAreDeleted() {
		String dir = NewDir();
		Directory.CreateDirectory(dir);
		Func<DateTime, String> day = d => Path.Combine(dir, "x_" + d.ToString("yyyyMMdd", CultureInfo.InvariantCulture) + ".log");
		// The limit is today minus 3 days. The file from 4 days ago is earlier than the limit and
		// is deleted. The file from 3 days ago equals the limit, so it is kept.
		String old = day(DateTime.Today.AddDays(-4)), kept = day(DateTime.Today.AddDays(-3));
		File.WriteAllText(old, "");
		File.WriteAllText(kept, "");
		// The first write picks today's day file, which differs from the unset lastDayFile, so the
		// cleanup runs.
		new AMTrace(Path.Combine(dir, "x.log"), AMTrace.Priotity.Error, 3).Error("F", "e");
		Assert.False(File.Exists(old));
		Assert.True(File.Exists(kept));
		Assert.EndsWith("[Error] F : e" + Environment.NewLine, File.ReadAllText(day(DateTime.Today)));
		Directory.Delete(dir, true);
	}

	[Fact]
	public void ScannerStatusExportRoundTrip() {
		AMScannerStatusInfo s = new AMScannerStatusInfo {
			ScannerAction = AMScannerAction.SLEEP, ErrStatus = AMErrorStatus.HARD_ERROR,
			LastScanDateTime = new DateTime(2026, 12, 16, 10, 0, 0), UniqueID = "U1", LogType = "Error" };
		String[] lines = s.Export();
		// Lines come in a fixed order, so index 2 is the time. The invariant format keeps '/' and
		// ':' whatever the current culture.
		Assert.Equal("LastScanDateTime=2026/12/16 10:00:00", lines[2]);
		Assert.Equal(lines, new AMScannerStatusInfo(lines).Export());
	}

	[Fact]
	public void InventoryExportRoundTripAndUnsupportedModules() {
		AMInventory inv = new AMInventory { ComputerName = "PC", UniqueID = "U", ScannerType = "M",
			SerialNo = "S", Vendor = "V", InventoryType = "SUPPORT" };
		// A new inventory starts with an empty module list.
		Assert.Empty(inv.invUpdate.GetNotSupportUpdateModuleInfo());
		inv.invUpdate.AddModule("drv", "1.0", true);
		inv.invUpdate.AddModule("ui", "2.1", false);
		inv.Statistics = new AMStatistics("stat_serialno=S");
		String[] lines = inv.Export();
		Assert.Contains("UpdateModule=ui,2.1,False", lines);
		Assert.Contains("Statistics=stat_serialno=S", lines);
		AMInventory back = new AMInventory(lines);
		// Parsing the exported lines and exporting again must give the identical array, order
		// included.
		Assert.Equal(lines, back.Export());
		Assert.Equal(new[] { "ui 2.1" }, back.invUpdate.GetNotSupportUpdateModuleInfo());
	}
}
