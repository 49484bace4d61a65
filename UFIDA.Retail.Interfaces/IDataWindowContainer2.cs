namespace UFIDA.Retail.Interfaces
{
    /// <summary>
    /// 承载业务窗口的容器：业务窗口通过它在状态栏显示消息，并打印、预览、设置页面
    /// （Data/Style 为数据与格式的文本或文件路径，由 IsDataFile/IsStyleFile 区分）
    /// </summary>
    public interface IDataWindowContainer2
    {
        void SetStatusText(string text, StatusMessageType type);

        void DoPrint(string Data, bool IsDataFile, string Style, bool IsStyleFile, string StylePath);

        void DoPrintPreview(string Data, bool IsDataFile, string Style, bool IsStyleFile, string StylePath);

        void DoPageSetup(string Data, bool IsDataFile, string Style, bool IsStyleFile, string StylePath);
    }
}
