/*
 * Lets callers in another application domain or process reach the agent's shared UIEventTask
 * singleton; deriving from MarshalByRefObject gives them a proxy, so each call runs here against
 * the same state. GetEventInfoList returns a copy of the stored notices and then clears the
 * message box and balloon entries. SetAgentStatus changes the update status, using
 * IsChangeStartStatus to learn whether the mail, trap, update and server-connection work has
 * finished. All instances log through one static trace that CreateTrace builds on first use from
 * the agent settings; public methods return 0 on success and -1 on failure.
 */
using System;
using jp.co.teldanex.fiscannerManager.Agent;
using jp.co.teldanex.fiscannerManager.FMCommon;
using jp.co.teldanex.AriesManager.AriesUtil;


namespace jp.co.teldanex.fiscannerManager.FMEventManager
{
    /// <summary>
    /// リモートインターフェースクラス
    /// </summary>
    /// 以下の処理HOSTANAGENTへ通知するために使用する。
    /// コンストラクタ      ：MarshalByRefObject継承
    /// SetAgentStatus      ：エージェント動作状態設定
    /// GetEventInfoList    ：サーバからのメッセージ情報取得
    /// IsChangeStartStatus ：エージェント起動開始可能確認
    /// 
    public class FMRemoteInterface : MarshalByRefObject
    {
        /// <summary>
        /// Shared by every instance, so all remote calls write to one log; it stays null until the
        /// first CreateTrace call.
        /// </summary>
        static AMTrace staticTrace;

        /// <summary>
        /// The ref argument is replaced by a clone, so later changes to the shared info don't reach
        /// the caller; if EventInfo is null the argument is left as passed and 0 is still returned.
        /// </summary>
        public int GetEventInfoList(ref FMEventInfo eventInfo)
        {
            try
            {
                UIEventTask uiEventTask = UIEventTask.GetInstance();
                if (uiEventTask.EventInfo != null)
                {
                    // The lock keeps a notice stored by the service thread from falling between
                    // the copy and the removal.
                    lock (uiEventTask.EventInfo)
                    {
                        // メッセージ情報をコピーして返却する
                        eventInfo = uiEventTask.EventInfo.Clone();
                        // Because the clear happens inside the same lock as the copy, the next
                        // call returns only notices stored after this one.
                        uiEventTask.RemoveMessageBoxInfo();
                        uiEventTask.RemoveBalloonInfo();
                    }
                }
                return 0;
            }
            catch (Exception) {
                // エラーが発生
                return -1;
            }
        }


        public int SetAgentStatus(FMAgentStatusType statusType, FMAgentStatusMode statusMode, bool waitStatusFlag)
        {
            // トレース開始
            string functionName = "FMRemoteInterface.SetAgentStatus";
            // Declared outside the try so the catch can tell whether CreateTrace itself failed, in
            // which case trace is still null.
            AMTrace trace = null;
            try
            {
                trace = CreateTrace();
                trace.Info(functionName, string.Format("Start. statusType={0}, statusMode={1}", statusType, statusMode));

                UIEventTask uiEventTask = UIEventTask.GetInstance();
                // Only UPDATE_MODE is acted on; any other type changes nothing and the method
                // returns 0.
                switch (statusType)
                {
                    case FMAgentStatusType.UPDATE_MODE:

                        // アップデート（起動開始）状態設定
                        switch (statusMode)
                        {
                            // 起動開始状態設定
                            case FMAgentStatusMode.START_FUNCTION:
                                // Example: with waitStatusFlag false while SendMailStatus is not
                                // SEND_END, the check gives false, UpdateStatus keeps its old
                                // value and the method still returns 0; with true, this call
                                // blocks until the work ends.
                                if (IsChangeStartStatus(waitStatusFlag, trace))
                                {
                                    // 待ちメール、トラップ、アップデート処理、サーバとの接続処理がある場合は終了待ち
                                    uiEventTask.UpdateStatus = FMAgentOccured.UPDATE_WAIT;
                                }
                                break;
                            // 起動終了状態設定
                            default:
                                // Any mode other than START_FUNCTION clears the update state at
                                // once, without checking the other statuses.
                                uiEventTask.UpdateStatus = FMAgentOccured.UPDATE_NONE;
                                break;
                        }
                        break;
                
                    default:
                        break;
                }
             }
            catch (Exception ex)
            {
                if (trace != null)
                {
                    trace.Exception(functionName, ex);
                }

                // エラー発生
                return -1;
            }

            // 終了
            return 0;
        }

        /// <summary>
        /// IsChangeStartStatus  ：エージェントの起動開始可能状態を確認する（１：可、０：否）
        /// </summary>
        public bool IsChangeStartStatus(bool waitStatusFlag, AMTrace trace)
        {
            string functionName = "FMRemoteInterface.SetAgentStatus";
            trace.Detail(functionName, "Start.");
            try
            {
                // スリープ秒数
                int sleepTime = 1000;

                // With waitStatusFlag true there is no timeout: the loop ends only when all four
                // statuses hold their end values or an exception is thrown, polling every 1000 ms.
                while (true)
                {
                    UIEventTask uiEventTask = UIEventTask.GetInstance();

                    // メール、トラップ送信中のチェック
                    if (FMAgentOccured.SEND_END != uiEventTask.SendMailStatus
                        || FMAgentOccured.SEND_END != uiEventTask.SendTrapStatus
                        || FMAgentOccured.UPDATE_END != uiEventTask.UpdateStatus
                        || FMAgentOccured.COMMUNICATION_END != uiEventTask.ServerConnectStatus)
                    {
                        // メール、トラップ、アップデート処理、サーバとの接続処理実施中
                        if (waitStatusFlag)
                        {
                            // 待ちする場合はスリープして継続
                            System.Threading.Thread.Sleep(sleepTime);
                        }
                        else
                        {
                            trace.Detail(functionName, "End : result=False");
                            return false;
                        }
                    }
                    else
                    {
                        trace.Detail(functionName, "End : result=True");
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception ends the wait and counts as not ready.
                trace.Exception(functionName, ex);
            }

            // 異常判定時
            trace.Detail(functionName, "End : result=False");
            return false;
        }

        public AMTrace CreateTrace()
        {
            // Settings are read only on this first call; later calls return the cached trace.
            if ( null == staticTrace )
            {
                FMAgentSettingXml agentXml = new FMAgentSettingXml();
                AMTrace.Priotity priotity = AMTrace.StringToProiority(agentXml.ServiceRemoteTracePriority);
                string tracePath =
                   string.Format(
                   "{0}Logs\\FMAServiceRemote.log",
                   FMACommonLib.GetAgentCommonAppLocation()
                );
                // Trace type 2 selects the constructor taking a retention in days; any other value
                // selects the one taking a size and a generation count.
                if (agentXml.ServiceRemoteTraceType == 2)
                {
                    staticTrace
                    = new AMTrace(tracePath, priotity, agentXml.ServiceRemoteTraceDays);
                }
                else
                {
                    staticTrace
                    = new AMTrace
                        (
                        tracePath
                        , priotity
                        , agentXml.ServiceRemoteTraceSize
                        , agentXml.ServiceRemoteTraceGeneration
                        );
                }
            }

            return staticTrace;
        }
    }
}
