/*
 * Runs a background thread that repeatedly reads the queued request tasks and hands each one, by
 * its function type, to a handler. The handlers gather inventory or scanner status, write send
 * tasks through OperateTaskFile, start updates, send mail or notify the UI. Start sets the shared
 * static run flag and launches the thread. Exit or ThreadJoin clears the flag and interrupts the
 * thread, and ThreadJoin then waits a configured time before releasing the shared trace. The
 * handlers share hard-error notification state through the UIEventTask singleton's
 * SendHardErrorOccured, which UpdateSendEventInfo and ResetSendEventInfo move between Normal,
 * Occured and NeedErrorClear. A task is due only when the pass's timestamp is strictly later than
 * its TaskTime, and most handlers remove a due task whether or not it succeeded.
 */
using System;
using System.IO;
using System.Threading;
using System.Collections;
using System.Management;
using System.Globalization;

using jp.co.teldanex.AriesManager.AriesUtil;

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// FM要求イベント処理クラス
	/// </summary>
    internal class FMExecReqTask
    {
        /// <summary>
        /// Relative trace path, combined in the constructor with the agent's common application
        /// folder to form the log file location.
        /// </summary>
        private const String TRACE_NAME_EXECREQTASK = "Logs\\execreqtask.log";
		/// <summary>
		/// Worker thread created by Start. Exit and ThreadJoin read it, so Start must run before
		/// either of them.
		/// </summary>
		private Thread thread;
		/// <summary>
		/// Loop condition of the worker. It is volatile so the worker thread sees a false written
		/// by Exit or ThreadJoin on another thread. It is static, so it is shared by every
		/// instance.
		/// </summary>
		private volatile static bool canThreadExecute;
        /// <summary>
        /// One trace shared by every instance and by the worker thread. Each constructor call
        /// replaces it, and ThreadJoin disposes it and sets it to null.
        /// </summary>
        private static AMTrace trace;

		/// <summary>
		/// コンストラクタ
		/// </summary>
		internal FMExecReqTask()
		{
            // Builds the shared trace from the agent settings. Any failure is rethrown unchanged,
            // so the constructor fails and the trace is not assigned by this call.
            try
            {
                string fileName = Path.Combine(FMACommonLib.GetAgentCommonAppLocation(), TRACE_NAME_EXECREQTASK);
                FMAgentSettingXml obj = new FMAgentSettingXml();
				AMTrace.Priotity priotity = AMTrace.StringToProiority(obj.RequestEventTaskTracePriority);
				// A trace type of 2 selects the AMTrace constructor that takes
				// RequestEventTaskTraceDays. Any other value selects the one that takes a size and
				// a generation count.
				if (obj.RequestEventTaskTraceType == 2)
				{
					trace = new AMTrace(fileName, priotity, obj.RequestEventTaskTraceDays);

				}
				else
				{
					trace = new AMTrace(fileName, priotity,obj.RequestEventTaskTraceSize,obj.RequestEventTaskTraceGeneration);
				}
            }
            catch (Exception)
            {
                throw;
            }
			string FunctionName = "ExecRequestTask.ExecRequestTask";
			trace.Info(FunctionName,"Constructor");
		}

		/// <summary>
		/// スレッド開始
		/// </summary>
		internal void Start()
		{
			string FunctionName = "ExecRequestTask.Start";
			trace.Info(FunctionName,"start");
			// The flag is set before the thread starts, so the worker's first check of the loop
			// condition passes.
			canThreadExecute = true;

			try
			{
				thread  = new Thread( new ThreadStart(ExecReqTaskThread) );
				// Gives the worker the caller's UI culture, so that culture-dependent text
				// produced on the worker matches the starting thread.
				thread.CurrentUICulture = Thread.CurrentThread.CurrentUICulture;
				thread.Start();
				trace.Info(FunctionName,"ThreadStart success");
			}
			catch(Exception e)
			{
				trace.Error(FunctionName,"ThreadStart failed");
				trace.Exception(FunctionName,e);
				// A thread that could not start is logged and the exception is passed to the
				// caller; the flag stays true in that case.
				throw;
			}
			trace.Info(FunctionName,"end.");
		}
    
		/// <summary>
		/// スレッド終了前処理
		/// </summary>
		internal void Exit()
		{
			string FunctionName = "ExecRequestTask.Exit";
			try
			{
				// The flag is cleared before the interrupt. Once the interrupt ends a Sleep or
				// another blocking call, the loop does not start another pass.
				canThreadExecute = false;
				trace.Info(FunctionName,"request interrupt");
			    // Interrupt raises ThreadInterruptedException in the worker when it is blocked in
			    // Sleep, or at its next blocking wait. The loop catches that exception and exits.
			    thread.Interrupt();
				trace.Info(FunctionName,"end.");
			}
			catch (Exception e)
			{
				// Failures here are only logged, so shutdown continues into ThreadJoin even if the
				// interrupt could not be delivered.
				trace.Info(FunctionName,string.Format("Exit(). message={0}",e.Message));
				trace.Exception(FunctionName,e);
			}
		}

		/// <summary>
		/// 子スレッドの終了待ち
		/// </summary>
		internal void ThreadJoin()
		{
			string FunctionName = "ExecRequestTask.ThreadJoin";
			try
			{
				try
				{
					// Interrupts only if Exit has not already cleared the flag, so the worker is
					// not interrupted a second time.
					if (canThreadExecute)
					{
						canThreadExecute = false;
						trace.Info(FunctionName,"request interrupt");
						thread.Interrupt();
					}
					
					// The wait limit comes from the agent settings and is passed to Thread.Join as
					// milliseconds.
					FMAgentSettingXml obj = new FMAgentSettingXml(trace);
					int threadStopLimit = obj.Task_RequestThreadWaitTime;
					trace.Info(FunctionName,string.Format("thread join and wait. threadStopLimit={0}",threadStopLimit));
					// Join waits at most the configured time. When it returns the thread may still
					// be running, and then it keeps the trace.
					thread.Join(threadStopLimit);
					trace.Info(FunctionName,"end.");
				}
				catch (Exception e)
				{
					// An exception during the join is treated as part of normal shutdown and is
					// only logged.
					trace.Info(FunctionName,"End : This isn't error.");
					trace.Exception(FunctionName,e);
				}
			}
			finally
			{
				// A thread still running after the wait goes on tracing, so the trace is released
				// only once the thread has ended.
				if (!thread.IsAlive)
				{
					trace.Dispose();
					trace = null;
				}
			}
		}
    
        /// <summary>
        /// メインスレッドメソッド
        /// </summary>
		private void ExecReqTaskThread()
		{
			string FunctionName = "ExecRequestTask.ExecEventTaskThread";
			// Runs on the worker thread until the run flag is cleared, an interrupt arrives, or
			// some other exception escapes the inner try.
			trace.Info(FunctionName,"start");

			try
			{
                // The request-file accessor, the task list and the polling interval are created
                // once for the life of the thread and reused on every pass.
                FMOperateReqFile operateReqFile = new FMOperateReqFile(trace);
                ArrayList reqTaskList = new ArrayList();
               	FMAgentSettingXml obj = new FMAgentSettingXml(trace);
				// Polling interval in milliseconds, used by Thread.Sleep when no queued task is
				// due.
				int checkIntervale = obj.Task_RequestCheckInterval;

				while (canThreadExecute)
				{
					try
					{
						// One timestamp per pass, so every task in the same pass is judged against
						// the same instant.
						DateTime currTime = DateTime.Now;
						// The list is emptied before GetAllTask fills it through the ref
						// parameter, so tasks from the previous pass are not handled twice.
						reqTaskList.Clear();
                       
						operateReqFile.GetAllTask(ref reqTaskList);
						// Sleeps only when nothing is due. If any task is due the whole list is
						// processed and the next pass starts at once. For example, with an
						// interval of 1000 and one task due at 10:00:00, a pass at 10:00:00.5
						// handles it, and the next pass sleeps only if nothing else is due.
						if( reqTaskList.Count == 0 || IsExistTaskToDo(reqTaskList,currTime) == false )
						{
							Thread.Sleep(checkIntervale);
							continue;
						}
						
						// Every queued task is dispatched, including tasks that are not due yet.
						// Each handler checks the due time itself and leaves tasks that are not
						// due in the queue.
						foreach( RequestTaskItem reqTask in reqTaskList)
						{
							switch(reqTask.FuncType)
							{
								case FMOperateReqFile.FuncType.Inventory:
									DoInventory(operateReqFile,reqTask,currTime);
									break;
								case FMOperateReqFile.FuncType.ManualUpdate:
									DoUpdate(operateReqFile,reqTask,currTime,true);
									break;
								case FMOperateReqFile.FuncType.AutoUpdate:
									DoUpdate(operateReqFile,reqTask,currTime,false);
									break;
								case FMOperateReqFile.FuncType.SendStatus:
									DoSendStatus(operateReqFile,reqTask,currTime);
									break;
								case FMOperateReqFile.FuncType.SOPEvent:
                                    // Fallback event time. GetSOPInfo overwrites it only when the
                                    // SOP data parses successfully.
                                    DateTime eventDateTime = DateTime.Now;
                                    Bin2SOPObj.TYPE sopType = GetSOPInfo(reqTask,ref eventDateTime);
                                    if( sopType == Bin2SOPObj.TYPE.HARD_ERROR )
                                    {
                                        DoSendHardError(operateReqFile,reqTask,currTime,eventDateTime);
                                    }
                                    else if( sopType == Bin2SOPObj.TYPE.JOBEND )
                                    {
                                        // Data is cleared so the job-end handler does not treat
                                        // the SOP bytes as its own payload.
                                        reqTask.Data = null;
                                        DoReadEndJobEvent(operateReqFile,reqTask,currTime,eventDateTime);
                                    }
                                    else if( sopType == Bin2SOPObj.TYPE.INVENTORY )
                                    {
                                        // With Data cleared, DoInventory collects a fresh
                                        // inventory instead of using the SOP bytes as inventory
                                        // data.
                                        reqTask.Data = null;
                                        DoInventory(operateReqFile,reqTask,currTime);
                                    }
                                    else
                                    {
                                        // Any other SOP type, including NOT_SELECT for missing or
                                        // unparsable data, is removed at once, whether or not it
                                        // is due.
                                        operateReqFile.RemoveTask( reqTask.TaskID );
									}
									break;
                                case FMOperateReqFile.FuncType.ScannerEvent:
                                    DoSendScannerEventLog(operateReqFile,reqTask,currTime);
									break;
                                case FMOperateReqFile.FuncType.CheckServerInfo:
									DoCheckServerInfo(operateReqFile,reqTask,currTime);
									break;
                                case FMOperateReqFile.FuncType.SendMailScannerInfo:
                                    DoSendMailScannerInfo(operateReqFile, reqTask, currTime);
									break;
                                case FMOperateReqFile.FuncType.NotifySupportStatus:
                                    DoNotifySupportStatus(operateReqFile, reqTask, currTime);
                                    break;
								default:
									// A task of an unknown type is not removed, so it stays queued
									// and is logged again on every pass.
									trace.Info(FunctionName,"Unknown function type. skip process");
									break;
							}
						}
					}
					catch(ThreadInterruptedException)
					{
						// Handlers rethrow this exception, and Sleep raises it on interrupt, so it
						// ends the loop. Any other exception from GetAllTask or a handler reaches
						// the outer catch and also ends the thread.
						trace.Info(FunctionName,"catch ThreadInterruptedException. exit this thread.");
						break;
						
					}
				}
			}
			catch (Exception e)
			{
				trace.Error(FunctionName,string.Format("catch Exception,Thread Exit message={0}",e.Message));
				trace.Exception(FunctionName,e);
			}
			trace.Info(FunctionName,"end.");

		}



		/// <summary>
		/// Returns true as soon as one task in the list is due, and false for an empty list.
		/// </summary>
		private bool IsExistTaskToDo( ArrayList reqTaskList , DateTime currTime)
		{
			foreach( RequestTaskItem reqTask in reqTaskList)
			{
				if(this.IsTimeToDo(reqTask.TaskTime,currTime))
				{
					return true;
				}
			}
			return false;
		}



		/// <summary>
		/// The comparison is strict, so a task is due only after its time. A task at 10:00:00
		/// checked at 10:00:00 is not due; checked at 10:00:00.001 it is.
		/// </summary>
		private bool IsTimeToDo( DateTime testTime, DateTime currTime)
		{
			bool ret = false;

			if( currTime.CompareTo(testTime) > 0 )
			{
				ret = true;
			}

			return ret;
		}



        /// <summary>
        /// 重大なエラー通知済みかどうかの判断
        /// </summary>
        /// <returns>
        /// true ：重大なエラーが通知済みの場合
        /// </returns>
        private bool IsSendHardErrorOccured()
        {
            // Any status other than Normal, which includes both Occured and NeedErrorClear, counts
            // as a hard error already notified.
            UIEventTask instance = UIEventTask.GetInstance();

            if (instance.SendHardErrorOccured != FMSendEventStatus.Normal)
            {
                return true;

            }
            return false;
        }
        /// <summary>
        /// 登録RezPC運用管理サーバがクリア通知に対応しているか判断する
        /// </summary>
        /// <returns>
        /// true ：カウンタ情報要求を行う
        /// </returns>
        private bool IsServerClearEventSupported()
        {
            // Reads, from the registered server information, whether the server accepts
            // error-clear events.
            FMARegistedServerInfoXml obj = new FMARegistedServerInfoXml(trace);
            return obj.ServerInfo_IsErrorClearSupported;
        }



        /// <summary>
        /// インベントリ情報を取得する(スレッド内)
        /// </summary>
        /// <param name="op">
        /// 処理要求通知ファイル操作オブジェクト
        /// </param>
		/// <param name="reqTask">
        /// 処理要求項目
        /// </param>
        /// <param name="currTime">
        /// 現在日時
        /// </param>
		private void DoInventory(FMOperateReqFile op, RequestTaskItem reqTask,DateTime currTime)
		{
			// Sends the inventory held in the task, or a freshly collected one, once the task is
			// due. Sending is skipped when the agent is unmanaged and the scanner is not in
			// SPEC_STOP.
			string FunctionName = "ExecRequestTask.DoInventory";
			AMInventory newInventory = null;
			
			OperateTaskFile operateTask = new OperateTaskFile(trace);
			TaskInfo task = new TaskInfo();

            bool isCreateNewInventory = false;

            // Empty or missing data means no inventory snapshot has been taken yet for this task.
            if ( reqTask.Data == null || reqTask.Data.Length == 0 )
            {
                isCreateNewInventory = true;
            }

            try
			{
				if(isCreateNewInventory)
				{
                    // The inventory is exported into reqTask.Data, so the rest of the method uses
                    // the same snapshot whether the task is due now or later.
                    FMClientInfo obj = new FMClientInfo(trace);
                    newInventory = obj.GetInventory(true);
                    reqTask.Data = newInventory.Export();
				}
			}
			catch(Exception e)
			{
				trace.Error(FunctionName,"GetInventory failed.");
				trace.Exception(FunctionName,e);

                // If collection fails, the task is dropped instead of being retried on a later
                // pass.
                op.RemoveTask( reqTask.TaskID );
				return;
            }

            if (IsTimeToDo(reqTask.TaskTime, currTime))
            {
                trace.Info(FunctionName,"start");

                FMClientInfo clientInfo = null;

                //走査時間が残っている状態で停止されたかを判断する
                FMManagedStatusInfo managedStatus = new FMManagedStatusInfo(trace);
                // Managed status 0 lets sending continue only if the scanner reports SPEC_STOP.
                // Any other action removes the task without writing anything.
                if (managedStatus.ManagedStatus == 0)
                {
                    clientInfo = new FMClientInfo(trace);
	                AMScannerStatusInfo scannerInfo = clientInfo.GetScannerStatus();
                    if (scannerInfo.ScannerAction != AMScannerAction.SPEC_STOP)
                    {
                        op.RemoveTask( reqTask.TaskID );
                        trace.Info(FunctionName, "end. Status = Unmanaged Status");
                        return;
                    }
                }

				// Builds an inventory send task stamped with the pass time and carrying the
				// exported inventory.
				task.SendMethod = OperateTaskFile.SendMethod.SEND_INVENTORY;
                task.LogDatetime = currTime;
                task.TaskData = reqTask.Data;

                // ログ(InventoyInfo)ファイルに書き込む
                operateTask.WriteTask(task);

				// Reuses the client created for the status check when there was one.
				if(clientInfo ==null)
				{
					clientInfo = new FMClientInfo(trace);
				}
				// Statistics are deleted only after the inventory task has been written, and the
				// request is removed afterwards.
				clientInfo.DeleteStatistics();
				op.RemoveTask( reqTask.TaskID );
				trace.Info(FunctionName,"end. GetInventory and Send success.");
            }
            else
            {
               if (isCreateNewInventory)
               {
                    // A task that is not due keeps its freshly collected inventory in the request
                    // file. A later pass then sends this snapshot instead of collecting again.
                    op.SetTaskData(reqTask.TaskID, reqTask.Data);
               }
            }
		}



        /// <summary>
        /// アップデートする(スレッド外)
        /// </summary>
        /// <param name="op">
        /// 処理要求通知ファイル操作オブジェクト
        /// </param>
		/// <param name="reqTask">
        /// 処理要求項目
        /// </param>
        /// <param name="currTime">
        /// 現在日時
        /// </param>
        /// <param name="isManual">
        /// 手動アップデートかどうか
        /// </param>
		private void DoUpdate(FMOperateReqFile op, RequestTaskItem reqTask,DateTime currTime,bool isManual)
		{
			// Starts a manual or automatic update once the task is due, and reports problems
			// either to the UI (manual) or by queuing a retry (automatic).
			string FunctionName = "ExecRequestTask.DoUpdate";
			if (IsTimeToDo(reqTask.TaskTime, currTime))
            {
				trace.Info(FunctionName,"start");
                try
                {
                    FMAUserSettingXml userSetting = new FMAUserSettingXml(trace);
                    // When central registration is off, nothing is attempted and the due task is
                    // simply removed below.
                    bool connectToServer = userSetting.Central_Registration;
                    if (connectToServer)
                    {
                        //走査時間が残っている状態で停止されたかを判断する
                        FMManagedStatusInfo managedStatus = new FMManagedStatusInfo(trace);
                        if (managedStatus.ManagedStatus == 0)
                        {
                            // Raised here so the FMAException handler below shows it as a level-0
                            // message for a manual update; for an automatic update it is only
                            // logged.
                            throw new FMAException(FMAExceptionType.WARNING, FMAExceptionCause.UPDATE_UNMANAGED_STATUS);
                        }

                        if (isManual)
                        {
                            // A non-null state marks a manual run inside StartUpdate. That run
                            // throws when no update process can be created, or when nothing is
                            // left to update.
                            StartUpdate(true,WebServiceFunctionType.CONNECT);// not delegate
                        }
                        else
                        {
                            // An automatic update is skipped while an update process already
                            // exists.
                            if(IsUpdating() == false)
                            {
                                StartUpdate(null, WebServiceFunctionType.AUTO);// not delegate
                            }
                        }
                    }
                }
                catch (FMAException ex)
                {
                    trace.Info(FunctionName, string.Format("Show Message. Messgae={0}", ex.GetCauseString()));
                    trace.Exception(FunctionName, ex);

                    // Manual updates map the cause to a UI level: UPDATE_UNMANAGED_STATUS gives 0,
                    // ALREADY_RUNNING gives 1 and any other cause gives 2.
                    if (isManual)
                    {
						if(ex.Cause == FMAExceptionCause.UPDATE_UNMANAGED_STATUS)
						{
							NotifyUIMessageBoxInfo(DateTime.Now, 0, ex.GetCauseString());
						}
						else if(ex.Cause == FMAExceptionCause.ALREADY_RUNNING)
						{
							NotifyUIMessageBoxInfo(DateTime.Now, 1, ex.GetCauseString());
						}
						else
						{
							NotifyUIMessageBoxInfo(DateTime.Now, 2,ex.GetCauseString());
						}
                    }
					else// auto
					{
						if (ex.Cause == FMAExceptionCause.ALREADY_RUNNING)
						{
							// An automatic update that finds another run in progress queues a new
							// AutoUpdate task after an interval from GetRetryInterval. The
							// interval is derived from the maintenance interval, its range and
							// this Random.
							Random rnd = new Random();
							FMAgentSettingXml obj = new FMAgentSettingXml(trace);
							int retryInterval = FMACommonLib.GetRetryInterval(obj.Maintenance_IntervalRange, obj.Maintenance_Interval, rnd);
							
							op.RequestTask(FMOperateReqFile.FuncType.AutoUpdate,retryInterval);
						}
					}
                }
                // The due task is removed in every handled case, including after a retry was
                // queued. Only FMAException is caught here, so any other exception leaves before
                // this line and reaches the thread loop.
                op.RemoveTask(reqTask.TaskID);
                trace.Info(FunctionName,"end.");
            }

		}



        /// <summary>
        /// ステータス情報を取得する(スレッド内)
        /// </summary>
        /// <param name="op">
        /// 処理要求通知ファイル操作オブジェクト
        /// </param>
		/// <param name="reqTask">
        /// 処理要求項目
        /// </param>
        /// <param name="currTime">
        /// 現在日時
        /// </param>
		private void DoSendStatus(FMOperateReqFile op, RequestTaskItem reqTask, DateTime currTime)
		{
			// Once due, writes a scanner-status send task, built from the live status or from the
			// status carried in the task data. The write happens only when the server's
			// status-send mode is on and the agent is managed.
			string FunctionName = "ExecRequestTask.DoSendStatus";
			
			if (IsTimeToDo(reqTask.TaskTime, currTime))
            {
				trace.Info(FunctionName,"start");
				
				// ログ(ScannerStatus)ファイルに書き込む
				TaskInfo task = new TaskInfo();

                task.SendMethod = OperateTaskFile.SendMethod.SEND_SCANNER_STATUS;
                // The log time is the task's own time, not the time of the pass.
                task.LogDatetime = reqTask.TaskTime;
				
				try
				{
				    FMManagedStatusInfo managedStatus = new FMManagedStatusInfo(trace);

                    AMScannerStatusInfo scannerStatus = null;

                    // No data means the status is read from the scanner now.
                    if ( reqTask.Data == null || reqTask.Data.Length == 0 )
                    {
                        FMClientInfo clientInfo = new FMClientInfo(trace);
                        scannerStatus = clientInfo.GetScannerStatus();

                        UIEventTask instance = UIEventTask.GetInstance();
                        // When no user is logged on, the reported action is forced to SLEEP and
                        // that value is also written to the MIB operating status.
                        if ( instance.IsUserLogon == false )
                        {
                            scannerStatus.ScannerAction = AMScannerAction.SLEEP;
                            clientInfo.WriteMibInfoOperatingStatus(scannerStatus.ScannerAction);
                        }

		                // A NO_CONTROL action leaves TaskData unset and does not notify the UI.
		                if( scannerStatus.ScannerAction != AMScannerAction.NO_CONTROL )
                        {
                            task.TaskData = scannerStatus.Export();
                            NotifyUIScannerStatus(scannerStatus.ScannerAction);
                            task.TaskData = scannerStatus.Export();
                        }
						if (scannerStatus.ScannerAction == AMScannerAction.SPEC_STOP)
						{
                            //手動停止中を検知
                            managedStatus.ManagedStatus = 1;
                            managedStatus.SaveManagedStatus();
						}
                    }
                    else
                    {
                        // Supplied data is parsed as a status and always sent to the UI. The MIB
                        // operating status is updated only for actions other than NO_CONTROL.
                        scannerStatus = new AMScannerStatusInfo(reqTask.Data);
                        NotifyUIScannerStatus(scannerStatus.ScannerAction);
                        task.TaskData = scannerStatus.Export();
                        if (scannerStatus.ScannerAction != AMScannerAction.NO_CONTROL)
                        {
                            FMClientInfo clientInfo = new FMClientInfo(trace);
                            clientInfo.WriteMibInfoOperatingStatus(scannerStatus.ScannerAction);
                        }
                    }


		            //ステータス送信の有無を判定
                    FMARegistedServerInfoXml obj = new FMARegistedServerInfoXml();
		            // Both conditions must hold. For example, with send mode on but managed status
		            // 0 and a scanner not in SPEC_STOP, nothing is written, yet the task is still
		            // removed.
		            if(obj.ServerInfo_StatusSendMode && managedStatus.ManagedStatus == 1)
		            {
    					// ログファイルに書き込む
				        OperateTaskFile operateTask = new OperateTaskFile(trace);
						operateTask.WriteTask(task);
					}
				}
                catch (ThreadInterruptedException)
                {
					trace.Info(FunctionName,"catch ThreadInterruptedException. exit this thread.");
                    // Rethrown so the worker loop sees the interrupt and ends the thread.
                    throw;
                }
                catch (Exception e)
                {
                    trace.Error(FunctionName, "GetInventory failed.");
                    trace.Exception(FunctionName, e);
                }

				// The due task is removed even when building or writing the status failed.
				op.RemoveTask( reqTask.TaskID );
                trace.Info(FunctionName,"end.");
            }

        }

		/// <summary>
        /// サーバ情報チェック(スレッド内)
        /// </summary>
        /// <param name="op">
        /// 処理要求通知ファイル操作オブジェクト
        /// </param>
		/// <param name="reqTask">
        /// 処理要求項目
        /// </param>
        /// <param name="currTime">
        /// 現在日時
        /// </param>
		private void DoCheckServerInfo(FMOperateReqFile op, RequestTaskItem reqTask, DateTime currTime)
		{
			// Once due, writes a server-information check task only when managed status is 1, and
			// removes the request in either case.
			string FunctionName = "ExecRequestTask.DoCheckServerInfo";
			
			if (IsTimeToDo(reqTask.TaskTime, currTime))
            {
				trace.Info(FunctionName,"start");

                FMManagedStatusInfo managedStatus = new FMManagedStatusInfo(trace);
                if (managedStatus.ManagedStatus == 1)
                {
    				// ログ(NextCheckInfo)ファイルに書き込む
				    OperateTaskFile operateTask = new OperateTaskFile(trace);
				    TaskInfo task = new TaskInfo();

                    task.SendMethod = OperateTaskFile.SendMethod.CHK_SERVER_INFO;
                    task.LogDatetime = currTime;

                    operateTask.WriteTask(task);
                }
				op.RemoveTask( reqTask.TaskID );
				trace.Info(FunctionName,string.Format("end. ManagedStatus={0}",managedStatus.ManagedStatus));
            }
		}





        /// <summary>
        /// SOP情報を取得する
        /// </summary>
        /// <param name="reqTask">
        /// 処理要求項目
        /// </param>
        /// <param name="eventDateTime">
        /// /イベント日時
        /// </param>
		private Bin2SOPObj.TYPE GetSOPInfo(RequestTaskItem reqTask,ref DateTime eventDateTime)
        {
            // Decodes the SOP payload to choose how the dispatch loop handles the event, and
            // passes back the event's own time through the ref parameter.
            string FunctionName = "ExecRequestTask.GetSOPInfo";

            try
            {
                // Missing data, or data that fails to parse, falls through to NOT_SELECT, and
                // eventDateTime keeps the value the caller gave it.
                if ( reqTask.Data != null && reqTask.Data.Length > 0 )
                {
                    SOPEventInfo sopEventInfo = new SOPEventInfo(reqTask.Data);
                    Bin2SOPObj sopObj = new Bin2SOPObj(sopEventInfo.SopEventData,trace);
                    eventDateTime = sopEventInfo.EventDateTime;
                    trace.Info(FunctionName, "end. SelectSOPFuncType:" + sopObj.dtype.ToString());
                    return sopObj.dtype;
                }
            }
            catch( Exception ex )
            {
                trace.Error(FunctionName, "end. Invalid SOP data.");
                trace.Exception(FunctionName, ex);
            }
            return Bin2SOPObj.TYPE.NOT_SELECT;
        }



        /// <summary>
        /// 重大なハード障害イベントを送信する(スレッド内)
        /// 
        /// 重大なハード障害イベントは未送信分ごと送信し直す仕様の為、送信する・しないは気にせずコネクションを取得する
        /// </summary>
        /// <param name="op">
        /// 処理要求通知ファイル操作オブジェクト
        /// </param>
		/// <param name="reqTask">
        /// 処理要求項目
        /// </param>
        /// <param name="currTime">
        /// 現在日時
        /// </param>
        /// <param name="eventDateTime">
        /// イベント日時
        /// </param>
        private void DoSendHardError(FMOperateReqFile op, RequestTaskItem reqTask, DateTime currTime, DateTime eventDateTime)
        {
            // Once due, sends the SOP hard error with a current inventory when the scanner passes
            // the support check, then records what was sent.
            string FunctionName = "ExecRequestTask.DoSendSOPEvent";

            if (IsTimeToDo(reqTask.TaskTime, currTime))
            {
                trace.Info(FunctionName, "start");
				
				try
				{
                    if ( reqTask.Data != null && reqTask.Data.Length > 0 )
                    {
                        // The support check uses SOP_SCAN_FAIL, so the inventory and vendor type
                        // decide whether the error is sent.
                        if (IsSuppportEventForScanner(EVENT_TYPE.SOP_SCAN_FAIL)){
                            SOPEventInfo sopEventInfo = new SOPEventInfo(reqTask.Data);
						
						    FMClientInfo client = new FMClientInfo(trace);
						    AMInventory inventory = client.GetInventory(false);

						    // お知らせログ取得＆送信
						    TaskInfo task = null;
						    FMOutputScannerEvent outputEvent = new FMOutputScannerEvent(trace);
						    // SendSopError may leave task null. The hard-error state is updated
						    // only when a send task was produced.
						    outputEvent.SendSopError(sopEventInfo.SopEventData, eventDateTime, inventory, ref task);
						    if (task != null)
						   {
						        // For a HARD_ERROR status with LogType "Error", this sets
						        // SendHardErrorOccured to Occured. A later job-end event uses that
						        // value to send a clear report.
						        UpdateSendEventInfo(task.TaskData);
						    }
                        }
					}
					else
					{
						trace.Info(FunctionName, "reqTask.Data is null. This func returns nop.");
					}
				}
                catch (ThreadInterruptedException)
                {
					trace.Info(FunctionName,"catch ThreadInterruptedException. exit this thread.");
                    throw;
                }
                catch (Exception e)
                {
                    trace.Error(FunctionName, "GetInventory failed.");
                    trace.Exception(FunctionName, e);
                }

				// Removed even when the data was empty or the send failed.
				op.RemoveTask( reqTask.TaskID );

                trace.Info(FunctionName, "end.");
            }
        }



        /// <summary>
        /// スキャナイベントログを送信する(スレッド内)
        /// 
        /// スキャナイベントログは未送信分ごと送信し直す仕様の為、送信する・しないは気にせずコネクションを取得する
        /// </summary>
        /// <param name="op">
        /// 処理要求通知ファイル操作オブジェクト
        /// </param>
		/// <param name="reqTask">
        /// 処理要求項目
        /// </param>
        /// <param name="currTime">
        /// 現在日時
        /// </param>
        private void DoSendScannerEventLog(FMOperateReqFile op, RequestTaskItem reqTask, DateTime currTime)
        {
            // Once due, parses the scanner event and, if supported, sends it as error or
            // consumable information. A BOOT event also resets the hard-error state.
            string FunctionName = "ExecRequestTask.DoSendScannerEventLog";

            if (IsTimeToDo(reqTask.TaskTime, currTime))
            {
                trace.Info(FunctionName, "start");
				
				try
				{
                    if ( reqTask.Data != null && reqTask.Data.Length > 0 )
                    {
						TaskInfo task = null;
						FMOutputScannerEvent outputEvent = new FMOutputScannerEvent(trace);
                        ScannerEventLogInfo logInfo = new ScannerEventLogInfo(reqTask.Data);

                        if (IsSuppportEventForScanner(logInfo.EventType)){
							outputEvent.SendErrAndCosumableInfo(logInfo, logInfo.EventDateTime, ref task);

                            // After a boot the earlier hard-error notification is discarded. The
                            // state goes back to Normal and the MIB trap event is cleared, so a
                            // later job-end event does not send a clear report.
                            if (logInfo.EventType == EVENT_TYPE.BOOT)
                            {
                                ResetSendEventInfo();
                            }
                        }
                    }
					else
					{
						trace.Info(FunctionName, "reqTask.Data is null. This func returns nop.");
					}

				}
                catch (ThreadInterruptedException)
                {
					trace.Info(FunctionName,"catch ThreadInterruptedException. exit this thread.");
                    throw;
                }
                catch (Exception e)
                {
                    trace.Error(FunctionName, "SendConsumablesAndReplacingInfo failed.");
                    trace.Exception(FunctionName, e);
                }

				op.RemoveTask( reqTask.TaskID );

                trace.Info(FunctionName, "end.");
            }
        }



        /// <summary>
        /// 対象スキャナの絞込情報とイベント毎に実施可否の判定を行う
        /// </summary>
        /// <returns>
        /// true : 実施
        /// false: 未実施
        /// </returns>
        private bool IsSuppportEventForScanner(EVENT_TYPE eventType)
        {
            // Decides whether an event may be sent for the connected scanner.
            string FunctionName = "ExecRequestTask.IsSuppportEventForScanner";
            
            // BOOT is always accepted and skips the inventory-type and vendor lookup.
            if(eventType == EVENT_TYPE.BOOT)
            {
                return true;
            }
            
            FMClientInfo clientInfo = new FMClientInfo(trace);
            FMInventoryType invType = FMInventoryType.NOT_SUPPORT;
            FMVendorType vendorType = FMVendorType.UNKNOWN;
            clientInfo.GetInvTypeAndVenderType(ref invType, ref vendorType);
            // Rejected when the inventory type is NOT_SUPPORT or the vendor is OTHER. An UNKNOWN
            // vendor with a supported inventory type is accepted.
            if (invType == FMInventoryType.NOT_SUPPORT ||
                vendorType == FMVendorType.OTHER)
            {
                trace.Info(FunctionName, string.Format("this event {0} is not support. invType={1}  venderType={2}", 
                                                      eventType, invType, vendorType));
                return false;
            }
            return true;
        }



        /// <summary>
        /// 重大なエラーからの復帰イベントを送信する(スレッド内)
        /// 
        /// 重大なエラーからの復帰はサーバがエラー通知に対応していない場合は、常に走り続ける仕様の為、
        /// 送信する・しないを判定した後コネクションを取得する
        /// </summary>
        /// <param name="op">
        /// 処理要求通知ファイル操作オブジェクト
        /// </param>
		/// <param name="reqTask">
        /// 処理要求項目
        /// </param>
        /// <param name="currTime">
        /// 現在日時
        /// </param>
        /// <param name="eventDateTime">
        /// イベント日時
        /// </param>
        private void DoReadEndJobEvent(FMOperateReqFile op, RequestTaskItem reqTask, DateTime currTime, DateTime eventDateTime)
        {
            // Once due, records statistics, then writes a status report whose error status is
            // NORMAL (a clear report) when a hard error had been notified and a channel exists to
            // carry the clear.
            string FunctionName = "ExecRequestTask.DoReadEndJobEvent";

            if (IsTimeToDo(reqTask.TaskTime, currTime))
            {
                trace.Info(FunctionName, "start");
				
				//統計情報の上書きは先に行う
				try
				{
					FMClientInfo client = new FMClientInfo(trace);
					// Statistics are written first and a failure is only logged, so the
					// clear-report decision below still runs.
					client.SetStatistics();
				}
				catch (Exception e)
				{
					trace.Error(FunctionName, "SetStatistics failed.");
					trace.Exception(FunctionName, e);
				}
				trace.Info(FunctionName,"SetStatistics success");
				
				FMAUserSettingXml userSetting = new FMAUserSettingXml(trace);

                // A clear report is sent only if a hard error was notified (state not Normal) and
                // at least one of these holds: the server supports clear events, the SNMP agent is
                // enabled, or mail notification is on.
                if (IsSendHardErrorOccured() &&
                    (IsServerClearEventSupported()||
                    userSetting.SNMPAgentSetting_ValidSnmpAgent ||
                    userSetting.MailNotification_MailNotifyControl ))
                {
					trace.Info(FunctionName,"send ReadEndJob.");
					try
					{
                        FMManagedStatusInfo managedStatus = new FMManagedStatusInfo(trace);
                        FMClientInfo clientInfo = new FMClientInfo(trace);
                        AMScannerStatusInfo scannerInfo = clientInfo.GetScannerStatus();

                        // The clear report is written when the agent is managed, or when the
                        // scanner is in SPEC_STOP even though it is unmanaged.
                        if (managedStatus.ManagedStatus == 1 ||
                            scannerInfo.ScannerAction == AMScannerAction.SPEC_STOP)
                        {
                        
					        //解決ログを取得＆送信
						    OperateTaskFile operateTask = new OperateTaskFile(trace);
						    TaskInfo task = new TaskInfo();

						    task.SendMethod = OperateTaskFile.SendMethod.SEND_SCANNER_STATUS;
						    task.LogDatetime = currTime;

							// A fresh status with ErrStatus NORMAL, the SOP event time as last
							// scan time and this machine's unique ID.
							AMScannerStatusInfo scannerStatus = new AMScannerStatusInfo();
						    // エラー状態を設定
						    scannerStatus.ErrStatus = AMErrorStatus.NORMAL;

						    scannerStatus.LastScanDateTime = eventDateTime;

						    //UniqueID設定
						    scannerStatus.UniqueID = FMACommonLib.GetUniqueID();

						    task.TaskData = scannerStatus.Export();
						    operateTask.WriteTask(task);
						   
						    // エラーの情報を残す
						    UpdateSendEventInfo(task.TaskData);
						}
					}
					catch (ThreadInterruptedException)
					{
						trace.Info(FunctionName,"catch ThreadInterruptedException. exit this thread.");
						throw;
					}
					catch (Exception e)
					{
						trace.Error(FunctionName, "Send ReadEndJob failed.");
						trace.Exception(FunctionName, e);
					}
					trace.Info(FunctionName,"send ReadEndJob success.");
                }

                // Removed whether or not a clear report was written.
                op.RemoveTask(reqTask.TaskID);

                trace.Info(FunctionName, "end.");
            }

        }

        /// <summary>
        /// UIにスキャナのコネクションを通知する
        /// <param name="action">スキャナのコネクットステータス</param>
        /// </summary>
        private void NotifyUIScannerStatus(AMScannerAction action)
        {
            // Maps SPEC_STOP to SCANNER_ERROR and every other action to AGENT_ERROR, and stores
            // the result as the UI's scanner connection status.
            String FunctionName = "ExecRequestTask.NortifyUIScannerStatus";
            trace.Info(FunctionName, String.Format("start. Status={0}", action.ToString()));

            try
            {
                FMAgentOccured occured = FMAgentOccured.AGENT_ERROR;

                if (action == AMScannerAction.SPEC_STOP)
                {
                    occured = FMAgentOccured.SCANNER_ERROR;
                }
  				UIEventTask instance = UIEventTask.GetInstance();
				instance.ScannerConnectStatus = occured;
            }
            catch (Exception e)
            {
                trace.Exception(FunctionName, e);
                throw;
            }
            trace.Info(FunctionName, "End.");
        }



        /// <summary>
        /// UIにメッセージボックスを通知する
        /// </summary>
        /// <param name="level">
        /// 表示レベル＞＞０:樹形図アイコン表示、１：メッセージボックス表示、その他は処理なし
        /// </param>
        private void NotifyUIMessageBoxInfo(DateTime dateTime,int level,String message)
        {
            // Passes the time, level and text to the UI singleton. Exceptions are logged and
            // rethrown to the calling handler.
            String FunctionName = "ExecRequestTask.NotifyUIMessageBoxInfo";
            try
            {
                UIEventTask instance = UIEventTask.GetInstance();
                instance.SetMessageBoxInfo(dateTime,level, message);
            }
            catch (Exception e)
            {
                trace.Exception(FunctionName, e);
                throw;
            }
            trace.Info(FunctionName, "End.");
        }



        /// <summary>
        /// UIにサーバのコネクションを通知する
        /// <param name="occurred">想定内のエラーが発生した場合、False(スキャナが存在しない、他処理で使用中等)</param>
        /// </summary>
		private void NotifyUIServerConnectStatus(FMAgentOccured occured)
        {
			// StartUpdate sets SCANNER_ERROR here before contacting the server and AGENT_ERROR in
			// its finally block, so each run of StartUpdate sets both values in that order.
			string FunctionName = "ExecRequestTask.NotifyUIServerConnectStatus";
            trace.Info(FunctionName, string.Format("start. Occured={0}",occured));

            try
            {
				UIEventTask instance = UIEventTask.GetInstance();
				instance.ServerConnectStatus = occured;
            }
            catch (Exception e)
            {
                trace.Exception(FunctionName, e);
                throw;
            }
            trace.Info(FunctionName, "End.");
        }



        /// <summary>
        /// UIに吹き出しタイプメッセージを通知する
        /// </summary>
        /// <param name="level">
        /// メッセージレベル＞＞０:通常、１：警告、２：エラー
        /// </param>
        private void NotifyUIBalloonMessage(int level, String message)
        {
            String FunctionName = "ExecRequestTask.NotifyUIBalloonMessage";

            trace.Info(FunctionName, String.Format("start. level={0} message={1}", level, message));
            // Null or empty text is dropped with a warning, so no empty balloon is shown.
            if (String.IsNullOrEmpty(message))
            {
                trace.Warning(FunctionName, "End.Message is NULL. Ignore Show Balloon.");
                return;
            }
            try
            {
                UIEventTask instance = UIEventTask.GetInstance();
                instance.SetBalloonInfo(level, message);
            }
            catch (Exception e)
            {
                trace.Exception(FunctionName, e);
                throw;
            }
            trace.Info(FunctionName, "End.");
        }



        /// <summary>
        /// Updateメイン処理
        /// </summary>
        /// <param name="functionType">
        /// WebServiceFunctionType
        /// </param>
        private void StartUpdate(object state,WebServiceFunctionType functionType)
        {
            // Sends the inventory, fetches the releases the server assigns, brings the stored
            // per-product update state in line with them, and launches the update process for the
            // first pending product. A non-null state marks a manual run, null an automatic one.
            String FunctionName = "ExecRequestTask.StartUpdate";
            trace.Info(FunctionName, "Start.");
            FMAUserSettingXml userSetting = new FMAUserSettingXml();
            FMAgentSettingXml agentSetting = new FMAgentSettingXml();


            int[] releaseType;
            int[] releaseId;
            string[] idString;
            string[] md5;
            string[] options;

            // The per-product records are indexed by the integer value of FMAUpdateProductId. The
            // array must therefore cover every enum value used in the loops below.
            FMAUpdateStateXml updStateXml = new FMAUpdateStateXml(trace);
            UpdateProductInfo[] updProductInfo = updStateXml.UpdateProduct_Info;
            // Marks which products are still listed by the server in this run. Every flag starts
            // false.
            bool[] releaseUpdIdExist = new bool[updProductInfo.Length];

            // Holds a network status for each product, which this method clears or sets to the
            // error codes below.
            FMAUpdateReleaseStateXML relStateXml = new FMAUpdateReleaseStateXML();

            try
            {
                // Connection status shown during the server exchange. The finally block at the end
                // sets it back.
                NotifyUIServerConnectStatus(FMAgentOccured.SCANNER_ERROR);

                try
                {
                    FMServer server = new FMServer(FMACommonLib.GetComputerName(), trace);
                    FMClientInfo clientInfo = new FMClientInfo(trace);
                    AMInventory inventory = clientInfo.GetInventory(false);

                    server.InformInventory(inventory.Export(), functionType);
                    trace.Info(FunctionName, "Success to send inventory.");

                    // FindAllTask returns five parallel arrays: index i of each describes the same
                    // release.
                    server.FindAllTask(FMACommonLib.GetUniqueID(), functionType, out releaseType, out releaseId, out idString, out md5, out options);

                    if (releaseType.Length == 0)
                    {
                        trace.Info(FunctionName, "FindAllTask : Task is Nothing.");

                        // When the server lists no release, every stored network release status is
                        // cleared.
                        relStateXml.ClearAllNetworkReleaseStatus();
                    }
                    else
                    {
                        for (int i = 0; i < releaseType.Length; i++)
                        {
                            String areaInfo = "FindAllTask..." 
                                            + "releaseType:" + releaseType[i].ToString()
                                            + ",releaseId:" + releaseId[i].ToString()
                                            + ",idString:" + idString[i].ToString()
                                            + ",md5:" + md5[i].ToString()
                                            + ",options:" + options[i].ToString();

                            trace.Info(FunctionName, areaInfo);
                        }
                    }

                    // Each release type is mapped to a product ID. A release type with no mapping
                    // is logged and ignored.
                    for( int i = 0 ; i < releaseType.Length ; i++)
                    {
                        FMAUpdateProductId idForPR = FMAUpdateProductId.ALL;
                        bool ret = FMACommonLib.GetUpdIdbyReleaseId(releaseType[i],out idForPR);
                        if(ret == false)
                        {
                            trace.Error(FunctionName,string.Format("GetUpdIdbyReleaseId() failed: releaseType={0}",releaseType[i]));
                            continue;
                        }

                        int id = (int)idForPR;
                        // A product is reset to WAIT_UPDATE only when the server's release ID or
                        // MD5 differs from the stored one. An unchanged release keeps its current
                        // state, such as FINISH.
                        if( updProductInfo[id].releaseId != releaseId[i] || updProductInfo[id].md5 != md5[i])
                        {
                            // サーバから他のパッケージに変更された場合
                            updProductInfo[id].state = FMAUpdateState.WAIT_UPDATE;		
                            updProductInfo[id].releaseType = releaseType[i];
                            updProductInfo[id].releaseId = releaseId[i];
                            updProductInfo[id].md5 = md5[i];
                            updProductInfo[id].options = options[i];
                            updStateXml.WriteUpdateProductInfo( idForPR, updProductInfo[id]);
                        
                            relStateXml.ClearNetworkReleaseStatus(idForPR);
                        }
                        // Records that the server still lists this product, so the cleanup loop
                        // below leaves it alone.
                        releaseUpdIdExist[id] = true;
                    }
                }
                catch(FMAInterruptedException e)
                {
                    trace.Warning(FunctionName, "StartUpdate:catch exit signal.");
                    trace.Exception(FunctionName, e);
                    // Rethrown unchanged to the caller.
                    throw;
                }
                catch (FMAException e)
                {
                    trace.Error(FunctionName, "FMAException.");
                    trace.Exception(FunctionName, e);

                    //既に動作中だったら,throwする
                    if (e.Cause == FMAExceptionCause.ALREADY_RUNNING)
                    {
                        // Passed up so DoUpdate can show level 1 for a manual update or queue a
                        // retry for an automatic one.
                        throw;
                    }

                    // A missing server configuration becomes NON_SERVER_CONNECT and every other
                    // failure becomes OTHERS_CANNOT_UPDATE, set for all products. The method then
                    // goes on to the local checks.
                    NetworkErrorType errorCode = NetworkErrorType.NONE;
                    if (e.Cause == FMAExceptionCause.NONE_SERVERINFO)
                    {
                        errorCode = NetworkErrorType.NON_SERVER_CONNECT;
                    }
                    else
                    {
                        errorCode = NetworkErrorType.OTHERS_CANNOT_UPDATE;
                    }
                    relStateXml.SetAllNetworkReleaseStatus(errorCode);
                }
                catch (Exception e)
                {
                    trace.Error(FunctionName, "Cannot FindAllTask");
                    trace.Exception(FunctionName, e);

                    relStateXml.SetAllNetworkReleaseStatus(NetworkErrorType.OTHERS_CANNOT_UPDATE);
                }


                //updProductInfo 確認
                foreach (int id in Enum.GetValues(typeof(FMAUpdateProductId)))
                {
                    if (updProductInfo[id].state != FMAUpdateState.NOT_UPDATED && releaseUpdIdExist[id] == false)
                    {
                        // サーバからリリースが消去された場合
                        updProductInfo[id].state = FMAUpdateState.NOT_UPDATED;
                        updProductInfo[id].releaseId = 0;
                        updProductInfo[id].md5 = "";
                        updProductInfo[id].options = "";
                        updStateXml.WriteUpdateProductInfo((FMAUpdateProductId)id, updProductInfo[id]);

                        relStateXml.ClearNetworkReleaseStatus((FMAUpdateProductId)id);
                    }
                }

                // 未アップデートのPRがあった場合
                bool allUpdated = true;
                // Only the first product still pending, meaning neither NOT_UPDATED nor FINISH,
                // starts an update process. The loop then stops, so one run launches at most one
                // process.
                foreach (int id in Enum.GetValues(typeof(FMAUpdateProductId)))
                {
                    if (updProductInfo[id].state != FMAUpdateState.NOT_UPDATED && updProductInfo[id].state != FMAUpdateState.FINISH)
                    {
                        allUpdated = false;
                        bool ret;
                        if (state == null)
                        {
                            ret = FMACommonLib.StartUpdateProc(false);
                        }
                        else
                        {
                            ret = FMACommonLib.StartUpdateProc(true);
                        }
                        // A process that cannot be created is an error only for a manual run. An
                        // automatic run ignores it.
                        if (ret == false)
                        {
                            if (state != null)
                            {
                                // auto-update以外 
                                throw new FMAException(FMAExceptionType.ERROR, FMAExceptionCause.PROCESS_CREATE_ERROR);
                            }
                        }
                        break;
                    }
                }

                // When a manual run finds nothing pending, it throws UPDATE_UNMANAGED_STATUS,
                // which DoUpdate shows at level 0. For example, a manual run where every product
                // is FINISH or NOT_UPDATED ends with that message.
                if (allUpdated == true)
                {
                    if (state != null)
                    {
                        throw new FMAException(FMAExceptionType.WARNING, FMAExceptionCause.UPDATE_UNMANAGED_STATUS);
                    }
                }
            }
            catch (FMAException)
            {
                //catchして呼出元に通知する
                throw;
            }
            catch (Exception e)
            {
                // Any exception that is not an FMAException is logged and replaced by an
                // FMAException with cause UNKNOWN, which DoUpdate shows at level 2 for a manual
                // run.
                trace.Exception(FunctionName, e);
                throw new FMAException(FMAExceptionType.ERROR, FMAExceptionCause.UNKNOWN);
            }
            finally
            {
                NotifyUIServerConnectStatus(FMAgentOccured.AGENT_ERROR);
            }
            FMATrace.TraceLogWrite(FMATrace.TraceLogType.TRACE_LOG, ".....End.....");
        }



        /// <summary>
        /// 状態通知フラグ(送信したエラー情報をセットする)
        /// </summary>
        private void UpdateSendEventInfo(String[] taskData)
        {
            // Moves the shared hard-error state according to a status that was just sent.
            string FunctionName = "ExecRequestTask.UpdateSendEventInfo";
			trace.Detail(FunctionName, "start.");
			
			try
			{
                UIEventTask instance = UIEventTask.GetInstance();

				AMScannerStatusInfo sendScannerStatusInfo = new AMScannerStatusInfo(taskData);
				trace.Detail(FunctionName, string.Format("Send Complete Event is {0}",sendScannerStatusInfo));

				FMClientInfo clientInfo = new FMClientInfo(trace);

				/* 重大なエラー通知済みかどうかの判断　＝　通知時 */
				if(sendScannerStatusInfo.ErrStatus == AMErrorStatus.HARD_ERROR &&
                    sendScannerStatusInfo.LogType == "Error")
				{
					instance.SendHardErrorOccured = FMSendEventStatus.Occured;
					trace.Detail(FunctionName, "End:ErrorEvent Send.");
					return;
				}
				/* 重大なエラー通知済みかどうかの判断　＝　解決時 */
				else if(sendScannerStatusInfo.ErrStatus == AMErrorStatus.NORMAL)
				{
					trace.Detail(FunctionName, string.Format("errorStatus={0}", instance.SendHardErrorOccured));
					// For a NORMAL status, Occured becomes NeedErrorClear. Any other current
					// value, NeedErrorClear or Normal, leads to a full reset. Statuses that are
					// neither HARD_ERROR with LogType "Error" nor NORMAL leave the state
					// unchanged.
					switch(instance.SendHardErrorOccured)
					{
						case FMSendEventStatus.Occured:
						{
							instance.SendHardErrorOccured = FMSendEventStatus.NeedErrorClear;
							trace.Detail(FunctionName, "Need Send Clear Event.");
						}
						break;

						default:
						{
							ResetSendEventInfo();
							trace.Detail(FunctionName, "Send Error Completed.");
						}
						break;
					}
				}

			}
			catch (Exception e)
			{
				trace.Exception(FunctionName, e);
				throw;
			}
            trace.Detail(FunctionName, "End.");
        }



        /// <summary>
        /// 状態通知フラグを初期化する
        /// </summary>
        private void ResetSendEventInfo()
        {
            string FunctionName = "ExecRequestTask.ResetSendEventInfo";
            trace.Detail(FunctionName, "start.");
			
			try
			{
    			UIEventTask instance = UIEventTask.GetInstance();
				// The state and the MIB trap event are cleared together, so the UI state and the
				// trap information do not disagree.
				instance.SendHardErrorOccured = FMSendEventStatus.Normal;
				
				FMClientInfo client = new FMClientInfo(trace);
				client.ClearMibInfoTrapEvent();
			}
			catch (Exception e)
			{
				trace.Exception(FunctionName, e);
				throw;
			}
            trace.Detail(FunctionName, "End.");

        }


        /// <summary>
        ///  スキャナの状態をメール通知する(スレッド内)
        /// </summary>
        /// <param name="op">
        /// 処理要求通知ファイル操作オブジェクト
        /// </param>
        /// <param name="reqTask">
        /// 処理要求項目
        /// </param>
        /// <param name="currTime">
        /// 現在日時
        /// </param>
        private void DoSendMailScannerInfo(FMOperateReqFile op, RequestTaskItem reqTask, DateTime currTime)
        {
            // Once due, sends a scanner-information mail to the single address carried in the task
            // data, using the user's mail settings and the current hard-error state.
            string FunctionName = "ExecRequestTask.DoSendMailScannerInfo";
			try
			{
                // This whole handler runs inside the try, so once the task is due it is removed,
                // whether or not the mail could be sent.
                if (IsTimeToDo(reqTask.TaskTime, currTime))
                {
                    trace.Info(FunctionName, "start");
                    if (reqTask.Data != null && reqTask.Data.Length > 0)
                    {
                        // 送信元の情報を取得して送信クラスにセットする。
                        SendMailScannerInfo sendScannerInfo = new SendMailScannerInfo(reqTask.Data);
			
                        // スキャナ状態を設定
                        if (UIEventTask.GetInstance().SendHardErrorOccured == FMSendEventStatus.Occured || 
                            UIEventTask.GetInstance().SendHardErrorOccured == FMSendEventStatus.NeedErrorClear)
                        {
                            sendScannerInfo.ErrorOccurred = true;
                        }
                        else
                        {
                            sendScannerInfo.ErrorOccurred = false;
                        }

                        FMAEmail sendMail = new FMAEmail(FMAMailType.SENDSCANNNERINFO_MAIL);
                            
                        FMAUserSettingXml userSetting = new FMAUserSettingXml(trace);
                            
                        // メール通知設定を設定する。
                        sendMail.NotifyControl = userSetting.MailNotification_MailNotifyControl;
                        sendMail.SmtpAddress = userSetting.MailNotification_SMTPAddress;
                        sendMail.SmtpPortNumber = userSetting.MailNotification_SMTPPortNumber;
                        sendMail.NeedSrvAuthority = userSetting.MailNotification_NeedSrvAuthority;
                        sendMail.AuthorityUserID = userSetting.MailNotification_AuthorityUserID;
                        sendMail.AuthorityPassword = userSetting.MailNotification_AuthorityPassword;
                        sendMail.FromMailAddress = userSetting.MailNotification_FromMailAddress;
                        // The only recipient is the address from the task data. Its per-recipient
                        // settings are looked up by the same address below.
                        sendMail.ToMailAddress = new string[]{sendScannerInfo.MailAddress};
                        sendMail.CharCodePage = userSetting.MailNotification_CharCodePage;
                        sendMail.Inventory = sendScannerInfo.Inventory;
                        sendMail.ScannerAction = sendScannerInfo.ScannerAction;
                        sendMail.ErrorOccurred = sendScannerInfo.ErrorOccurred;

                        // The mail culture comes from the configured parent LCID, converted by
                        // ConvertCultureID into an ID for the mail library.
                        int lcidForMail = FMACommonLib.ConvertCultureID(FMAConvCulMode.FMA_TO_MAIL_LIB_PARENT,userSetting.MailNotification_parentLCID);
                        FMATrace.TraceLogWrite(FMATrace.TraceLogType.MEASURE_LOG, "lcidForMail=" + lcidForMail);
                        sendMail.Culture = new CultureInfo(lcidForMail);

                        sendMail.ToMailSettings = userSetting.GetSendScannnerInfoMailSettings(sendMail.ToMailAddress[0]);
                        sendMail.SendMail();
                    }
					else
					{
						trace.Info(FunctionName, "reqTask.Data is null. This func returns nop.");
					}
                }
            }
            catch (ThreadInterruptedException)
            {
				trace.Info(FunctionName,"catch ThreadInterruptedException. exit this thread.");
                throw;
            }
            catch (Exception e)
            {
                trace.Error(FunctionName, "DoSendMailScannerInfo failed.");
                trace.Exception(FunctionName, e);
            }

            // A task that is not yet due stays queued for a later pass.
            if (IsTimeToDo(reqTask.TaskTime, currTime))
            {
                op.RemoveTask( reqTask.TaskID );
            }

            trace.Info(FunctionName, "end.");
        }


        /// <summary>
        ///  バルーンによる未登録ドライバ警告を表示する(スレッド内)
        /// </summary>
        /// <param name="op">
        /// 処理要求通知ファイル操作オブジェクト
        /// </param>
        /// <param name="reqTask">
        /// 処理要求項目
        /// </param>
        /// <param name="currTime">
        /// 現在日時
        /// </param>
        private void DoNotifySupportStatus(FMOperateReqFile op, RequestTaskItem reqTask, DateTime currTime)
        {
            // Once due, shows a warning balloon listing update modules whose drivers are not
            // supported, built from the inventory carried in the task data.
            String FunctionName = "ExecRequestTaskDoNotifySupportStatus";
            try
            {
                // As with the mail handler, the task is removed once it is due.
                if (IsTimeToDo(reqTask.TaskTime, currTime))
                {
                    trace.Info(FunctionName, "start");
                    if (reqTask.Data != null && reqTask.Data.Length > 0)
                    {
                        ScannerEventLogInfo logInfo = new ScannerEventLogInfo(reqTask.Data);
                        // The message is built from the inventory's unsupported-module list in the
                        // OS culture. If it comes back empty, NotifyUIBalloonMessage shows
                        // nothing.
                        String message = FMACommonLib.GetNotSupportDriverMessage(logInfo.Inventory.invUpdate.GetNotSupportUpdateModuleInfo(), 
                                                                FMACommonLib.GetOsCultureInfo(), trace);

                        trace.Detail(FunctionName, String.Format("BalloonMessage={0}", message));
	                    // Level 1 is the warning level of the balloon.
	                    NotifyUIBalloonMessage(1,message);
					}
                }
            }
            catch (ThreadInterruptedException)
            {
                trace.Info(FunctionName, "catch ThreadInterruptedException. exit this thread.");
                throw;
            }
            catch (Exception e)
            {
                trace.Error(FunctionName, "DoCheckNotSupportStatus failed.");
                trace.Exception(FunctionName, e);
            }

            // A task that is not yet due stays queued for a later pass.
            if (IsTimeToDo(reqTask.TaskTime, currTime))
            {
                op.RemoveTask(reqTask.TaskID);
            }

            trace.Info(FunctionName, "end.");
        }


        /// <summary>
        /// Returns the result of ExistUpdateProc. DoUpdate uses it to skip an automatic update
        /// while one is already under way.
        /// </summary>
        private bool IsUpdating()
        {
            String FunctionName = "ExecRequestTask.IsUpdating";
            trace.Info(FunctionName, "Start.");
            
            bool ret = FMACommonLib.ExistUpdateProc();
            trace.Info(FunctionName, string.Format("end. Result={0}",ret));
            return ret;
        }

    }
}
