using System;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.DataExchange.Front;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.DataExchange.Tools
{
    /// <summary>
    /// The store program's unattended data exchange: every IntervalTime minutes (the store's
    /// setting; none when 0) it uploads the store's data to the head office and then downloads
    /// the head office's, through CDXSTaskForAuto. The program starts it after login, stops it on
    /// exit (uploading once more when ShutdownAutoUpload is set) and starts it again on re-login.
    /// Its messages go to the log: nobody waits at an unattended run.
    /// </summary>
    public class DataExchangeTaskManager
    {
        private static DataExchangeTaskManager instance;

        private Timer timer;
        private CDXSTaskForAuto task;
        private bool exchanging;

        private DataExchangeTaskManager()
        {
        }

        public static DataExchangeTaskManager Instance
        {
            get
            {
                if (instance == null)
                {
                    instance = new DataExchangeTaskManager();
                }
                return instance;
            }
        }

        public void Start()
        {
            int interval = SysPara.GetInteger("IntervalTime");
            if (interval <= 0)
            {
                return;
            }
            if (timer == null)
            {
                timer = new Timer();
                timer.Tick += new EventHandler(timer_Tick);
            }
            timer.Interval = interval * 60000;
            timer.Start();
        }

        /// <summary>
        /// Stops the schedule, and uploads once more when ShutdownAutoUpload is set; false while an
        /// exchange is still running, so the caller does not go on.
        /// </summary>
        public bool Stop()
        {
            if (timer != null)
            {
                timer.Stop();
            }
            if (IsDataExchanging())
            {
                return false;
            }
            if (SysPara.GetBoolean("ShutdownAutoUpload"))
            {
                Exchange(false);
            }
            return !IsDataExchanging();
        }

        public bool Restart()
        {
            if (!Stop())
            {
                return false;
            }
            Start();
            return true;
        }

        public bool IsDataExchanging()
        {
            return exchanging || (task != null && !task.CanClose);
        }

        private void timer_Tick(object sender, EventArgs e)
        {
            if (IsDataExchanging())
            {
                return;
            }
            Exchange(true);
        }

        private void Exchange(bool download)
        {
            exchanging = true;
            try
            {
                task = new CDXSTaskForAuto();
                task.CDXSShowMessageBox += new CDXSTaskShowMsgHandler(task_CDXSShowMessageBox);
                task.CDXSMessageOutPut += new CDXSTaskMessageHandler(task_CDXSMessageOutPut);
                task.CDXSFinished += new CDXSTaskFinished(task_CDXSFinished);
                task.DoExchangeForUpload();
                if (download)
                {
                    task.DoExchangeForDownload();
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine("DataExchangeTaskManager: " + ex.Message);
            }
            finally
            {
                exchanging = false;
            }
        }

        private void task_CDXSShowMessageBox(string sDesc)
        {
            Logger.WriteLine("DataExchangeTaskManager: " + sDesc);
        }

        private void task_CDXSMessageOutPut(DataItemInfo item, string sDesc, ImageStatus imgIndex)
        {
            Tracer.WriteLine("DataExchangeTaskManager: " + sDesc);
        }

        private void task_CDXSFinished()
        {
            Tracer.WriteLine("DataExchangeTaskManager: finished");
        }
    }
}
