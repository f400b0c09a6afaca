using System;
using System.Reflection;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Ipc;

using jp.co.teldanex.fiscannerManager.Agent;
using jp.co.teldanex.fiscannerManager.FMCommon;
using jp.co.teldanex.fiscannerManager.FMEventManager;

namespace FMACompanionExample
{
	/// <summary>
	/// コンパニオン(デスクトップ側)の例
	/// </summary>
	/// Starts update mode, prints what the agent reports (statuses and pending notices, which the
	/// agent clears once read) and ends update mode.
	internal static class Program
	{
		private static void Main()
		{
			ChannelServices.RegisterChannel(new IpcChannel(), false);
			FMRemoteInterface agent = (FMRemoteInterface)Activator.GetObject(typeof(FMRemoteInterface), "ipc://FMAService/FMRemoteInterface");

			Console.WriteLine("SetAgentStatus(UPDATE_MODE, START_FUNCTION) = {0}",
				agent.SetAgentStatus(FMAgentStatusType.UPDATE_MODE, FMAgentStatusMode.START_FUNCTION, false));

			FMEventInfo info = null;
			Console.WriteLine("GetEventInfoList = {0}", agent.GetEventInfoList(ref info));
			foreach (PropertyInfo p in typeof(FMEventInfo).GetProperties())
			{
				object value = p.GetValue(info, null);
				// FMAgentOccured names are aliases of 0 and 1, so the number is printed.
				Console.WriteLine("  {0} = {1}", p.Name, value is FMAgentOccured ? (object)Convert.ToInt32(value) : value ?? "(none)");
			}

			Console.WriteLine("SetAgentStatus(UPDATE_MODE, END_FUNCTION) = {0}",
				agent.SetAgentStatus(FMAgentStatusType.UPDATE_MODE, FMAgentStatusMode.END_FUNCTION, false));
		}
	}
}
