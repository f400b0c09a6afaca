using System;
using jp.co.teldanex.AriesManager.AriesUtil;

// Short example of AriesUtil: two statistics texts as the device gives them are parsed, ordered
// by last scan, one is cloned, each is printed, and a too long model name is refused.
class Program {
	static void Main() {
		AMStatistics[] stats = {
			new AMStatistics("stat_scannertypename=MODEL-B,stat_serialno=B0002,stat_adftotalthroughput=1500,"
				+ "stat_fbtotalthroughput=40,stat_lastscandatetime=2026-12-16T09:30:00Z"),
			new AMStatistics("stat_scannertypename=MODEL-A,stat_serialno=A0001,stat_adftotalthroughput=120,"
				+ "stat_fbtotalthroughput=7,stat_lastscandatetime=2026-12-01T18:05:00Z,")
		};
		Array.Sort(stats);
		AMStatistics copy = stats[0].Clone();
		String[] names = { "oldest", "newest", "clone of oldest" };
		AMStatistics[] shown = { stats[0], stats[1], copy };
		for (int i = 0; i < shown.Length; i++) {
			AMStatistics s = shown[i];
			Console.WriteLine("{0}: {1} {2} ADF={3} FB={4} last={5:u}", names[i], s.ScannerTypeName, s.SerialNo,
				s.AdfTotalThroughput, s.FbTotalThroughput, s.LastScanDatetime.ToUniversalTime());
			Console.WriteLine("  text: " + s);
		}
		try {
			copy.ScannerTypeName = new String('X', 65);
		} catch (AMException e) {
			Console.WriteLine("refused: " + e.Message);
		}
	}
}
