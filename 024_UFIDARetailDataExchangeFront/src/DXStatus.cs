/*
 * Declares the progress-display contract, the delegate signatures for download progress,
 * completion and per-item task messages, and the ImageStatus codes those messages carry.
 */
using System.Windows.Forms;

namespace UFIDA.Retail.DataExchange.Front
{
    /// <summary>
    /// 进度显示接口。
    /// </summary>
    public interface IProcess
    {
        void ShowProcess(string strMsg, bool bClose);
        void ShowProcess(int fullSize, int completedSize);
    }

    /// <summary> 新增各种事件的委托声明
    /// </summary>
    public delegate void DownloadProcessEventHandler(int process);
    public delegate void DownloadCompleteEventHandler();
    public delegate void CDXSTaskMessageHandler(DataItemInfo item, string sDesc, ImageStatus imgIndex);
    public delegate void CDXSTaskFinished();
    public delegate void CDXSTaskShowMsgHandler(string sDesc);
    
    /// <summary>
    /// Each member has an explicit value from 0 to 5, so reordering members does not change their
    /// numbers.
    /// </summary>
    public enum ImageStatus
    {
        Notice = 0,
        Normal = 1,
        Information   =2,
        Successed    = 3,
        Warning      = 4,
        Exclamation  = 5
    }
}
