using System;

namespace jp.co.teldanex.fiscannerManager.Agent
{
    /// <summary>
    /// Process-wide holder of the status flags and pending notices that the remote interface reads
    /// and clears on behalf of the desktop companion.
    /// </summary>
    internal class UIEventTask
    {
        private FMEventInfo eventInfo;                      // サーバからのメッセージ情報
        private bool isUserLogon;                           // ユーザーログオン、ログオフ
        private FMSendEventStatus sendHardErrorOccured;     // ハードエラー発生フラグ
        private static UIEventTask instance;                // UIEventTask自身のインスタンス

        // 【関 数 名】  GetInstance 
        // 【機能概要】  クラス自身のインスタンスを取得する
        // 【注意事項】  なし
        // 【引    数】  なし
        // 【戻 り 値】  結果
        internal static UIEventTask GetInstance()
        {
            // The first call creates the shared instance; every later call returns that same
            // object, so all callers see one set of statuses and notices.
            if (instance == null)
            {
                instance = new UIEventTask();
            }

            return instance;
        }

        // 【関 数 名】  UIEventTask 
        // 【機能概要】  コンストラクタ
        // 【注意事項】  なし
        // 【引    数】  なし 
        // 【戻 り 値】  なし
        internal UIEventTask()
        {
            // EventInfo is created here and never reassigned, so the status properties below can
            // dereference it without a null check.
            this.eventInfo = new FMEventInfo();
        }
        #region プロパティ
        /// <summary>
        /// サーバからのメッセージ情報取得用
        /// </summary>
        internal FMEventInfo EventInfo
        {
            get
            {
                return eventInfo;
            }
        }
        /// <summary>
        /// The status properties keep no copy of their own. Each reads and writes the matching
        /// field of eventInfo, so a change is visible to the next clone taken by GetEventInfoList.
        /// </summary>
        internal FMAgentOccured ScannerConnectStatus
        {
            get
            {
                return this.eventInfo.ScannerConnectStatus;
            }
            set
            {
                this.eventInfo.ScannerConnectStatus = value;
            }
        }
        internal FMAgentOccured NetworkErrorStatus
        {
            get
            {
                return this.eventInfo.NetworkErrorStatus;
            }
            set
            {
                this.eventInfo.NetworkErrorStatus = value;
            }
        }
        internal FMAgentOccured SendMailStatus
        {
            get
            {
                return this.eventInfo.SendMailStatus;
            }
            set
            {
                this.eventInfo.SendMailStatus = value;
            }
        }
        internal FMAgentOccured SendTrapStatus
        {
            get
            {
                return this.eventInfo.SendTrapStatus;
            }
            set
            {
                this.eventInfo.SendTrapStatus = value;
            }
        }
        internal FMAgentOccured ServerConnectStatus
        {
            get
            {
                return this.eventInfo.ServerConnectStatus;
            }
            set
            {
                this.eventInfo.ServerConnectStatus = value;
            }
        }
        internal FMAgentOccured UpdateStatus
        {
            get
            {
                return this.eventInfo.UpdateStatus;
            }
            set
            {
                this.eventInfo.UpdateStatus = value;
            }
        }
        /// <summary>
        /// Logon state and the hard-error flag are held on this class rather than in eventInfo, so
        /// they are not part of the clone handed to the companion.
        /// </summary>
        internal bool IsUserLogon
        {
            get
            {
                return isUserLogon;
            }
            set
            {
                isUserLogon = value;
            }
        }
        internal FMSendEventStatus SendHardErrorOccured
        {
            get
            {
                return sendHardErrorOccured;
            }
            set
            {
                sendHardErrorOccured = value;
            }
        }

        #endregion

        // 【関 数 名】  SetMessageBoxInfo
        // 【機能概要】  メッセージ情報を格納する
        // 【注意事項】  なし
        // 【引    数】  eventTime 時刻
        //               level    レベル
        //               message  メッセージ
        // 【戻 り 値】  なし
        internal void SetMessageBoxInfo(DateTime eventTime, int level, string message)
        {
            // Stores a pending message-box notice. It stays until RemoveMessageBoxInfo clears it,
            // which GetEventInfoList does right after copying.
            lock (eventInfo)
            {
                eventInfo.SetMessageBoxInfo(eventTime, level, message);
            }
        }

        // 【関 数 名】  RemoveMessageBoxInfo
        // 【機能概要】  メッセージ情報をクリアする
        // 【注意事項】  なし
        // 【引    数】  なし
        // 【戻 り 値】  なし
        internal void RemoveMessageBoxInfo()
        {
            eventInfo.RemoveMessageBoxInfo();
        }

        // 【関 数 名】  SetBalloonInfo
        // 【機能概要】  バブル情報を格納する
        // 【注意事項】  なし
        // 【引    数】  level    レベル
        //               message  メッセージ
        // 【戻 り 値】  なし
        internal void SetBalloonInfo(int level, string message)
        {
            // The callee is spelled SetBallonInfo on FMEventInfo, and the call must match that
            // name.
            lock (eventInfo)
            {
                eventInfo.SetBallonInfo(level, message);
            }
        }

        // 【関 数 名】  RemoveBalloonInfo
        // 【機能概要】  バルーン情報をクリアする
        // 【注意事項】  なし
        // 【引    数】  なし
        // 【戻 り 値】  なし
        internal void RemoveBalloonInfo()
        {
            eventInfo.RemoveBalloonInfo();
        }
    }
}
