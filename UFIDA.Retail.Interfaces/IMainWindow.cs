using System.Windows.Forms;

namespace UFIDA.Retail.Interfaces
{
    /// <summary>
    /// 主窗口（控制台）：菜单、页签、重新登录与重启、单据、钱箱、客显
    /// </summary>
    public interface IMainWindow : IDataWindowContainer2
    {
        /// <summary>为 false 时 Restart 不做任何事</summary>
        bool CanRestart { get; set; }

        void RunMenu(string menuName);

        bool IsMenuExist(string menuName);

        string[] GetAllMenuNameList();

        void OpenTabPage(Control pageControl);

        void CloseTabPage(string caption);

        /// <summary>关闭标题为 caption 的页签；页签拒绝关闭时返回 false</summary>
        bool CloseTheTabPage(string caption);

        void ReLogin();

        void Restart();

        void OpenReceipt(string parimaryKey, string dataSourceName, string receiptTemplateName);

        void OpenCashDrawer();

        void RefreshInformation();

        bool DisplayDoubleScreen(object hashTable);
    }
}
