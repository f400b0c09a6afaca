/*
 * Holds one parsed line of the processing request file: its ID, request type, due time and the
 * remaining fields.
 */
using System;

namespace jp.co.teldanex.fiscannerManager.Agent
{
	/// <summary>
	/// 処理要求項目
	/// </summary>
	internal class RequestTaskItem
	{
		internal int TaskID { get; set; }
		internal FMOperateReqFile.FuncType FuncType { get; set; }
		internal DateTime TaskTime { get; set; }
		/// <summary>データ項目 "key=value"</summary>
		internal string[] Data { get; set; }
	}
}
