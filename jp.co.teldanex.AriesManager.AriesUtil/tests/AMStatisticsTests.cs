/*
 * Checks AMStatistics by its behaviour: parsing comma-separated stat_ text as the device sends it,
 * printing it back, cloning, the model-name and serial length limits, and ordering by last scan.
 */
using System;
using System.Linq;
using jp.co.teldanex.AriesManager.AriesUtil;
using Xunit;

public class AMStatisticsTests {
	const String Device = "stat_scannertypename=MODEL-A,stat_serialno=A0001,stat_adftotalthroughput=120,"
		+ "stat_fbtotalthroughput=7,stat_lastscandatetime=2026-12-01T18:05:00Z";

	/// <summary>
	/// Splitting on commas and sorting the pieces lets two texts match even when their fields come
	/// out in a different order.
	/// </summary>
	static String[] Sorted(String text) {
		return text.Split(',').OrderBy(x => x).ToArray();
	}

	[Fact]
	public void DeviceTextGivesFieldsAndTextForm() {
		AMStatistics s = new AMStatistics(Device);
		Assert.Equal("MODEL-A", s.ScannerTypeName);
		Assert.Equal("A0001", s.SerialNo);
		Assert.Equal(120, s.AdfTotalThroughput);
		Assert.Equal(7, s.FbTotalThroughput);
		Assert.Equal(new DateTime(2026, 12, 1, 18, 5, 0, DateTimeKind.Utc), s.LastScanDatetime.ToUniversalTime());
		Assert.Equal(Sorted(Device), Sorted(s.ToString()));
	}

	[Fact]
	public void RepeatedKeyKeepsLastEmptyPiecesSkippedUnsetCounterIsMinusOne() {
		// Expects the later stat_serialno to win and the empty piece and the surrounding spaces to
		// be ignored. Counters never given should read -1.
		AMStatistics s = new AMStatistics(" stat_serialno=A,,stat_serialno=B, ");
		Assert.Equal("B", s.SerialNo);
		Assert.Equal("stat_serialno=B", s.ToString());
		Assert.Equal(-1, s.AdfTotalThroughput);
		Assert.Equal(-1, s.FbTotalThroughput);
	}

	[Fact]
	public void RecordWithoutModelOrLastScanPrintsClonesAndSortsFirst() {
		Assert.Equal("", new AMStatistics().ToString());
		Assert.Equal("", new AMStatistics("").ToString());
		AMStatistics bare = new AMStatistics("stat_serialno=S");
		Assert.Equal(DateTime.MinValue, bare.LastScanDatetime);
		// The clone's text lists both counters at -1 and the serial, with no model or last-scan
		// entry.
		Assert.Equal(new[] { "stat_adftotalthroughput=-1", "stat_fbtotalthroughput=-1", "stat_serialno=S" }, Sorted(bare.Clone().ToString()));
		AMStatistics dated = new AMStatistics(Device);
		AMStatistics[] list = { dated, bare };
		Array.Sort(list);
		// A record with no last scan (DateTime.MinValue) sorts before a dated one.
		Assert.Same(bare, list[0]);
	}

	[Fact]
	public void ModelNameAndSerialLengthLimits() {
		AMStatistics s = new AMStatistics();
		s.ScannerTypeName = new String('M', 64);
		s.SerialNo = new String('S', 16);
		// 64 and 16 characters are accepted; one more, or an empty model name, throws AMException.
		Assert.Throws<AMException>(() => s.ScannerTypeName = new String('M', 65));
		Assert.Throws<AMException>(() => s.ScannerTypeName = "");
		Assert.Throws<AMException>(() => s.SerialNo = new String('S', 17));
		// A null serial reads back as "". The failed assignments above left the 64-character model
		// name unchanged.
		s.SerialNo = null;
		Assert.Equal("", s.SerialNo);
		Assert.Equal(64, s.ScannerTypeName.Length);
	}

	[Fact]
	public void LastScanSurvivesTextRoundTripAndClone() {
		// The millisecond part must survive both the text round trip and Clone.
		DateTime t = new DateTime(2026, 12, 16, 10, 0, 0, 123, DateTimeKind.Local);
		AMStatistics s = new AMStatistics("M", "S", 1, 2, t);
		Assert.Equal(t, new AMStatistics(s.ToString()).LastScanDatetime);
		Assert.Equal(t, s.Clone().LastScanDatetime);
	}

	[Fact]
	public void CompareToOrdersByLastScanAndRefusesNullAndOtherTypes() {
		AMStatistics older = new AMStatistics("Z", "1", 0, 0, new DateTime(2026, 1, 1));
		AMStatistics newer = new AMStatistics("A", "2", 0, 0, new DateTime(2026, 6, 1));
		AMStatistics[] list = { newer, older };
		Array.Sort(list);
		Assert.Same(older, list[0]);
		Assert.Equal(0, older.CompareTo(older.Clone()));
		// CompareTo throws instead of returning a value for null or for an argument that is not
		// AMStatistics.
		Assert.Throws<AMException>(() => older.CompareTo(null));
		Assert.Throws<AMException>(() => older.CompareTo("x"));
	}
}
