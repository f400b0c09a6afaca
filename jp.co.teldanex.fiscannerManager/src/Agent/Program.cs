/*
 * Runs the process as a Windows service, handing one FMAService instance to ServiceBase.Run, which
 * blocks until the service control manager stops it.
 */
using System.ServiceProcess;
using jp.co.teldanex.AriesManager.AriesUtil;
using jp.co.teldanex.fiscannerManager.Agent;
using jp.co.teldanex.fiscannerManager.FMCommon;

namespace jp.co.teldanex.fiscannerManager.Agent
{
    static class Program
    {
        /// <summary>
        /// アプリケーションのメイン エントリ ポイントです。
        /// </summary>
        static void Main()
        {

            ServiceBase[] ServicesToRun;
            ServicesToRun = new ServiceBase[] 
			{ 
				new FMAService() 
			};
            ServiceBase.Run(ServicesToRun);
        }
    }
}
