/*
 * Windows service that hosts the agent. OnStart starts the request task and then publishes a
 * single shared FMRemoteInterface on an IPC channel for the companion. OnStop asks that task to
 * exit and waits for its thread. Logon and logoff session changes set the logon flag on the
 * UIEventTask instance. InternalsVisibleTo lets the test assembly reach the internal types.
 */
using System.Runtime.CompilerServices;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Ipc;
using System.ServiceProcess;

using jp.co.teldanex.fiscannerManager.FMEventManager;

[assembly: InternalsVisibleTo("FMAService.Tests")]

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// エージェントサービスクラス
	/// </summary>
	internal class FMAService : ServiceBase
	{
		/// <summary>IPCポート名(クライアントは ipc://FMAService/FMRemoteInterface を使用する)</summary>
		private const string IPC_PORT_NAME = "FMAService";
		private const string REMOTE_OBJECT_URI = "FMRemoteInterface";

		private FMExecReqTask execReqTask;

		/// <summary>
		/// コンストラクタ
		/// </summary>
		internal FMAService()
		{
			ServiceName = "FMAService";
			// Without this flag the service control manager never calls OnSessionChange, so the
			// logon flag would never change.
			CanHandleSessionChangeEvent = true;
		}

		/// <summary>
		/// サービス開始
		/// </summary>
		protected override void OnStart(string[] args)
		{
			// The request task is running before the remote object is published, so it already
			// exists when the first call from the companion arrives.
			execReqTask = new FMExecReqTask();
			execReqTask.Start();

			// The companion reaches the one shared FMRemoteInterface over this channel.
			IpcChannel channel = new IpcChannel(IPC_PORT_NAME);
			ChannelServices.RegisterChannel(channel, false);
			RemotingConfiguration.RegisterWellKnownServiceType(typeof(FMRemoteInterface), REMOTE_OBJECT_URI, WellKnownObjectMode.Singleton);
		}

		/// <summary>
		/// サービス停止
		/// </summary>
		protected override void OnStop()
		{
			// Exit only signals the task to stop, and ThreadJoin then waits for its thread to end.
			// OnStop relies on OnStart having created execReqTask.
			execReqTask.Exit();
			execReqTask.ThreadJoin();
		}

		/// <summary>
		/// セッション変更(ログオン、ログオフ)
		/// </summary>
		protected override void OnSessionChange(SessionChangeDescription changeDescription)
		{
			// Any other reason, such as lock or unlock, leaves the logon flag as it was.
			switch (changeDescription.Reason)
			{
				case SessionChangeReason.SessionLogon:
					UIEventTask.GetInstance().IsUserLogon = true;
					break;
				case SessionChangeReason.SessionLogoff:
					UIEventTask.GetInstance().IsUserLogon = false;
					break;
			}
		}
	}
}
