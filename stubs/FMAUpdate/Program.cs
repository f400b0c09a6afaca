// Stand-in for the update process, another program that the agent starts
// (FMACommonLib.StartUpdateProc). It only says that it started and how, then ends.
using System;
using System.IO;
using System.Threading;

namespace FMAUpdate
{
	/// <summary>
	/// アップデート処理の代替
	/// </summary>
	internal static class Program
	{
		private static void Main(string[] args)
		{
			string line = string.Format("{0:yyyy/MM/dd HH:mm:ss} FMAUpdate started ({1})",
				DateTime.Now, args.Length > 0 ? args[0] : "no argument");
			Console.WriteLine(line);
			File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FMAUpdate.log"), line + Environment.NewLine);
			// Stays a few seconds, so that the agent can see the process running.
			Thread.Sleep(5000);
		}
	}
}
