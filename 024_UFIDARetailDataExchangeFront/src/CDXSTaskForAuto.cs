/*
 * Runs download, upload and stock-count exchanges without user interaction, driving one CDXSTask
 * and passing its message, message-box and finish events on to this class's own subscribers. Each
 * DoExchange call raises a run count kept in the shared DataExchangeRunning setting, and refuses
 * to start when the setting already reads 2. The finish and message-box handlers lower that count
 * again and close the network connection once it reaches 0. An exchange connects, fetches the data
 * item list and sends each item to a CDXSTask action chosen by operation type, access mode and
 * status.
 */
using System;
using System.Collections;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.DataExchange.Front
{
	public class CDXSTaskForAuto
	{
		public event CDXSTaskShowMsgHandler CDXSShowMessageBox;
		public event CDXSTaskMessageHandler CDXSMessageOutPut;
		public event CDXSTaskFinished CDXSFinished;

		private CDXSTask myCDXSTask;
		private bool bProcessing = false;
		/// <summary>
		/// Working copy of the DataExchangeRunning setting; every change rereads the setting first,
		/// because other clients change the stored value too.
		/// </summary>
		private int iDataExchangeRuning = 0;//0-不运行，1-上传运行，2-下载运行
		/// <summary>
		/// Item list loaded by the last DoExchange; CheckConditionForStocks reads it, so it must be
		/// filled before that check runs.
		/// </summary>
		private DataItemCollection myDataItem;
		public CDXSTaskForAuto()
		{
			myCDXSTask = new CDXSTask(true,true,true);
			// Detail output is turned off, and all three inner events are routed through this
			// class, which filters messages and keeps the run count before raising its own events.
			myCDXSTask.ShowDetail = false;
			myCDXSTask.CDXSShowMessageBox += new CDXSTaskShowMsgHandler(myCDXSTask_CDXSShowMessageBox);
			myCDXSTask.CDXSMessageOutPut += new CDXSTaskMessageHandler(myCDXSTask_CDXSMessageOutPut);
			myCDXSTask.CDXSFinished += new CDXSTaskFinished(myCDXSTask_CDXSFinished);
		}

		public bool CanClose
		{
			get
			{
				// With no inner task nothing can be pending; otherwise closing waits for both the
				// inner task and this class's own dispatch loop.
				if (myCDXSTask == null)
					return true;
				return myCDXSTask.CanClose && !bProcessing;
			}
		}	

		/// <summary>
		/// 弹出对话框-提供调用远程服务时弹出对话框
		/// </summary>
		/// <param name="sDesc">对话框内容</param>
		private void myCDXSTask_CDXSShowMessageBox(string sDesc)
		{			
			// A message box from the inner task ends processing and also counts as the end of one
			// run.
			if (bProcessing)
			{
				bProcessing = false;
			}
			//每次循环开始进行加减转移到网络错误的处理中
			iDataExchangeRuning = Convert.ToInt32(Tools.GetSetting("DataExchangeRunning")) - 1;
			// The count is read back from the setting and lowered by one, e.g. a stored 2 becomes
			// 1, so runs started by other clients stay counted; the shared connection is closed
			// only when no run remains.
			Tools.UpdateSetting("DataExchangeRunning", iDataExchangeRuning.ToString());
			if (iDataExchangeRuning == 0)
			{
				myCDXSTask.CloseNetworkConnection();
			}
			CDXSShowMessageBox(sDesc);
		}

		private void myCDXSTask_CDXSFinished()
		{
			if (bProcessing)
			{
				bProcessing = false;
			}
			// Same bookkeeping as the message-box path: one finished run lowers the shared count,
			// and the last one closes the connection before subscribers are told.
			iDataExchangeRuning = Convert.ToInt32(Tools.GetSetting("DataExchangeRunning")) - 1;
			Tools.UpdateSetting("DataExchangeRunning", iDataExchangeRuning.ToString());
			if (iDataExchangeRuning == 0)
			{
				myCDXSTask.CloseNetworkConnection();
			}
			CDXSFinished();
		}

		private bool CheckConditionForStocks(out string strMsg)
		{		
			strMsg = string.Empty;
			bool bResult=true;
			try
			{
				// An unfinished voucher blocks a stock count; any exception from the check also
				// blocks it, and the exception message becomes the reason shown.
				if (myCDXSTask.IsExistsNoFinishedVoucher(myDataItem))
				{
					bResult = false;
					strMsg = UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0022;
				}		
			}
			catch (Exception ex)
			{
				strMsg = ex.Message;
				bResult = false;
			}
			return bResult;
		}
		
		/// <summary>
		/// 提供显示消息的事件处理
		/// </summary>
		/// <param name="sDesc">文字描述</param>
		private void myCDXSTask_CDXSMessageOutPut(DataItemInfo item, string sDesc, ImageStatus imgIndex)
		{
			// Only warnings and item-specific messages reach subscribers, so plain status text
			// without an item is dropped. Item messages get the title in front, e.g. title Goods
			// and text Done become [Goods] Done.
			if (imgIndex == ImageStatus.Exclamation || item != null)
			{
				if (item != null)
					sDesc = string.Format("[{0}] {1}", item.Title, sDesc);
				CDXSMessageOutPut(item, sDesc, imgIndex);
			}
		}

		#region DoExchange
		/// <summary>
		/// 数据交换方法-供NB系列产品下载调用
		/// </summary>
		public void DoExchangeForDownload()
		{
			DoExchange(0);
		}

		/// <summary>
		/// 数据交换方法-供NB系列产品下载调用
		/// </summary>
		public void DoExchangeForDownload(Hashtable ht)
		{
			DoExchange(0, ht);
		}


		/// <summary>
		/// 数据交换方法-供NB系列产品上传调用
		/// </summary>
		public void DoExchangeForUpload()
		{
			DoExchange(1);
			// Blocks until the inner task can close while pumping Windows messages, so timer ticks
			// and events that complete the upload keep being processed on this thread.
			while (!myCDXSTask.CanClose)
			{
				Application.DoEvents();
			}
		}

		/// <summary>
		/// 数据交换方法-供NB系列产品上传调用
		/// </summary>
		public void DoExchangeForUpload(Hashtable ht)
		{
			DoExchange(1, ht);
			while (!myCDXSTask.CanClose)
			{
				Application.DoEvents();
			}
		}

		/// <summary>
		/// 数据交换方法-供NB系列产品盘点调用
		/// </summary>
		public void DoExchangeForStocks()
		{
			// Mode 2 handles only the download item whose title equals RES_STR_INFO_0140, which is
			// the item the download mode skips.
			DoExchange(2);
		}

		/// <summary>
		/// 数据交换方法
		/// </summary>
		/// <param name="opType">0-下载方式交换;1-上载方式交换</param>
		public void DoExchange(int opType,Hashtable ht)
		{
			//引入多客户端后，这里有对数据正确的访问,2009-08-17
				iDataExchangeRuning = Convert.ToInt32(Tools.GetSetting("DataExchangeRunning"));
				// A stored count of 2 refuses a new run with a message; otherwise the count is
				// raised and saved before any network work, e.g. 0 becomes 1.
				if (iDataExchangeRuning == 2)
				{
					myCDXSTask_CDXSShowMessageBox(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0023);
					return;
				}
				iDataExchangeRuning++;//联网设置为正在运行
				Tools.UpdateSetting("DataExchangeRunning", iDataExchangeRuning.ToString());//更新设置
			//引入多客户端后，这里有对数据正确的访问
			bProcessing = true;
			// An empty table skips connecting and dispatching and goes straight to the finish
			// handling below; a non-empty one limits the run to items whose Name is a key.
			if (ht.Count > 0)
			{
				bool Blags = myCDXSTask.PreDataExchange();//建立专卖连接
				if (Blags)
				{
					myDataItem = myCDXSTask.GetAllDataItemList();//获取专卖DataItem并验证专卖版本
					if (myDataItem == null || myDataItem.Count == 0)
						Blags = false;
				}
				// A failed connection or an empty item list ends the call here after closing the
				// connection, and CDXSFinished is not raised.
				if (!Blags)
				{
					myCDXSTask.CloseNetworkConnection();//关闭专卖连接			
					bProcessing = false;//交换间隔提示
					return;
				}
				foreach (DataItemInfo dataItem in myDataItem)
				{
					if (ht.ContainsKey(dataItem.Name))
					{
                        Tracer.WriteLine("trace:DoExchange：" + dataItem.Name + ";是否包含：" + ht.ContainsKey(dataItem.Name) + ";处理类型：" + dataItem.AccessMode + ";Title" + UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0140 + ";status:" + dataItem.Status);
						#region opType-下载方式交换
						if (opType == 0 && dataItem.AccessMode == DataItemAccessModeType.Download)
						{
							// Fresh, failed or already imported items start a new request, while
							// items stopped partway through download or unpacking continue from
							// their file info; other statuses are left as they are.
							if (dataItem.Title != UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0140)
							{					
								switch (dataItem.Status)
								{
									case DataItemStatusType.DataItemWait:
									case DataItemStatusType.DataItemInitiate:
									case DataItemStatusType.DataItemErrorOfDataFile:
									case DataItemStatusType.DataItemErrorOfDataImport:
									case DataItemStatusType.Imported:
										myCDXSTask.DoRequest(dataItem);
										break;
									case DataItemStatusType.DataItemFileInfoDownload:
									case DataItemStatusType.DataItemDataFileDownload:
									case DataItemStatusType.DataItemDataFileUnPress:
										myCDXSTask.DoWithItemInfo(dataItem);
										break;

								}
							}
						}
						#endregion
						#region opType-上载方式方式交换
						if (opType == 1 && dataItem.AccessMode == DataItemAccessModeType.Upload)
						{
							switch (dataItem.Status)
							{
								case DataItemStatusType.DataItemWait:
								case DataItemStatusType.DataItemErrorOfDataFile:
								case DataItemStatusType.DataItemErrorOfDataImport:
								case DataItemStatusType.DataItemDataFileDownload:
								case DataItemStatusType.DataItemDataFilePress:
									myCDXSTask.DoUpload(dataItem);
									break;
								case DataItemStatusType.DataItemDataFileUpload:
								case DataItemStatusType.DataItemFileInfoUpload:
									myCDXSTask.DoWaitList(dataItem);
									break;
								case DataItemStatusType.Imported:
									// An imported upload item is normally uploaded again, except
									// these three names, compared in lower case, which request
									// data instead.
									if (dataItem.Name.ToLower() == "storestocks" ||
										dataItem.Name.ToLower() == "vipconsumer" || dataItem.Name.ToLower() == "checksetoutinfo")
									{
										myCDXSTask.DoRequest(dataItem);
									}
									else
										myCDXSTask.DoUpload(dataItem);
									break;
							}
						}
						#endregion
						#region opType-方式方式-盘点数据交换
						if (opType == 2 && dataItem.AccessMode == DataItemAccessModeType.Download && dataItem.Title == UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0140)
						{
							string strMsg = string.Empty;
							if (CheckConditionForStocks(out strMsg) == false)
							{
								myCDXSTask_CDXSShowMessageBox(strMsg);
								// A failed stock-count check reports its reason, and this break
								// leaves the foreach, so no later item is processed in this run.
								break;
							}
							switch (dataItem.Status)
							{
								case DataItemStatusType.DataItemWait:
								case DataItemStatusType.DataItemInitiate:
								case DataItemStatusType.DataItemErrorOfDataFile:
								case DataItemStatusType.DataItemErrorOfDataImport:
								case DataItemStatusType.Imported:
									myCDXSTask.DoRequest(dataItem);
									break;
								case DataItemStatusType.DataItemDataFileDownload:
								case DataItemStatusType.DataItemDataFileUnPress:
									myCDXSTask.DoWithItemInfo(dataItem);
									break;

							}
						}
						#endregion
					}
				}
			}
			//交换结束后的处理
			bProcessing = false;
			// If the inner task has already finished, the finish path runs now; otherwise its
			// timer is started, and the inner task later raises CDXSFinished, which reaches
			// myCDXSTask_CDXSFinished.
			if (myCDXSTask.CanClose){
				myCDXSTask_CDXSFinished();
			}else{
				myCDXSTask.AutoTaskTimer.Start();
			}
		}

		/// <summary>
		/// 数据交换方法
		/// </summary>
		/// <param name="opType">0-下载方式交换;1-上载方式交换</param>
		public void DoExchange(int opType)
		{
			//引入多客户端后，这里有对数据正确的访问,2009-08-17
                iDataExchangeRuning = Convert.ToInt32(Tools.GetSetting("DataExchangeRunning"));
                if (iDataExchangeRuning == 2)
                {
                    myCDXSTask_CDXSShowMessageBox(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0023);
                    return;
                }
                iDataExchangeRuning++;//联网设置为正在运行
                Tools.UpdateSetting("DataExchangeRunning", iDataExchangeRuning.ToString());//更新设置
			//引入多客户端后，这里有对数据正确的访问
			bProcessing = true;	
			// Same flow as the Hashtable overload, except every item in the fetched list is
			// considered, not only the names listed in a table.
			bool Blags = myCDXSTask.PreDataExchange();//建立专卖连接
			if (Blags)
			{
				myDataItem = myCDXSTask.GetAllDataItemList();//获取专卖DataItem并验证专卖版本
				if (myDataItem == null || myDataItem.Count == 0)
					Blags = false;
			}
			if (!Blags)
			{
				myCDXSTask.CloseNetworkConnection();//关闭专卖连接			
				bProcessing = false;//交换间隔提示
				return;
			}
			foreach (DataItemInfo dataItem in myDataItem)
			{
				#region opType-下载方式交换
				if (opType == 0 && dataItem.AccessMode == DataItemAccessModeType.Download)
				{
					if (dataItem.Title != UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0140)
					{					
						switch (dataItem.Status)
						{
							case DataItemStatusType.DataItemWait:
							case DataItemStatusType.DataItemInitiate:
							case DataItemStatusType.DataItemErrorOfDataFile:
							case DataItemStatusType.DataItemErrorOfDataImport:
							case DataItemStatusType.Imported:
								myCDXSTask.DoRequest(dataItem);
								break;
							case DataItemStatusType.DataItemFileInfoDownload:
							case DataItemStatusType.DataItemDataFileDownload:
							case DataItemStatusType.DataItemDataFileUnPress:
								myCDXSTask.DoWithItemInfo(dataItem);
								break;

						}
					}
				}
				#endregion
				#region opType-上载方式方式交换
				if (opType == 1 && dataItem.AccessMode == DataItemAccessModeType.Upload)
				{
					switch (dataItem.Status)
					{
						case DataItemStatusType.DataItemWait:
						case DataItemStatusType.DataItemErrorOfDataFile:
                        case DataItemStatusType.DataItemErrorOfDataImport:
                        case DataItemStatusType.DataItemDataFileDownload:
                        case DataItemStatusType.DataItemDataFilePress:
                            myCDXSTask.DoUpload(dataItem);
							break;
						case DataItemStatusType.DataItemDataFileUpload:
						case DataItemStatusType.DataItemFileInfoUpload:
							myCDXSTask.DoWaitList(dataItem);
							break;
						case DataItemStatusType.Imported:
							// As in the Hashtable overload, these three imported items request
							// data and every other imported item uploads.
							if (dataItem.Name.ToLower() == "storestocks" ||
								dataItem.Name.ToLower() == "vipconsumer" || dataItem.Name.ToLower() == "checksetoutinfo")
							{
								myCDXSTask.DoRequest(dataItem);
							}
							else
								myCDXSTask.DoUpload(dataItem);
							break;
					}
				}
				#endregion
				#region opType-方式方式-盘点数据交换
                if (opType == 2 && dataItem.AccessMode == DataItemAccessModeType.Download && dataItem.Title == UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0140)
				{
					string strMsg = string.Empty;
					// Failing the stock-count check stops the whole loop, not just this item.
					if (CheckConditionForStocks(out strMsg) == false)
					{
						myCDXSTask_CDXSShowMessageBox(strMsg);
						break;
					}
					switch (dataItem.Status)
					{
						case DataItemStatusType.DataItemWait:
						case DataItemStatusType.DataItemInitiate:
						case DataItemStatusType.DataItemErrorOfDataFile:
						case DataItemStatusType.DataItemErrorOfDataImport:
						case DataItemStatusType.Imported:
							myCDXSTask.DoRequest(dataItem);
							break;
						case DataItemStatusType.DataItemDataFileDownload:
						case DataItemStatusType.DataItemDataFileUnPress:
							myCDXSTask.DoWithItemInfo(dataItem);
							break;

					}
				}
				#endregion
			}
			//交换结束后的处理
			bProcessing = false;
			if (myCDXSTask.CanClose)
			{
				myCDXSTask_CDXSFinished();
			}
			else
			{
				myCDXSTask.AutoTaskTimer.Start();
			}
		}
		#endregion
	}
}
