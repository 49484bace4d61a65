namespace UFIDA.U8.RM.Lib.Business.U8RM_PromtionNet
{
    /// <summary>Import of gift tokens from an Excel sheet.</summary>
    public interface IGiftTokenByExcel
    {
        string InputByExcel(string userinfo, string innerxml, ref string error);
    }

    /// <summary>Adding an item to the retail price lists.</summary>
    public interface IItemPriceSet
    {
        string ItemPriceapply(string userinfo, string innerxml, ref string error);
    }

    /// <summary>Promotion detail rows from an Excel sheet.</summary>
    public interface IPromotionByExcel
    {
        string BackXml(string userinfo, string innerxml, ref string error);
        string BackXml_ZH(string userinfo, string innerxml, ref string error);
    }

    /// <summary>The ERP login and integration (EAI) settings.</summary>
    public interface IU8EAISet
    {
        string GetAccDataSources(string userinfo, string innerxml, ref string error);
        string GetEAILoginInfo(string userinfo, string innerxml, ref string error);
        string SetEAILoginInfo(string userinfo, string innerxml);
        string RegisterAcc(string userinfo, string innerxml);
    }

    /// <summary>The WeChat and Alipay payment settings.</summary>
    public interface IWechatSet
    {
        string WechatSetSave(string userinfo, string innerxml, ref string strOutXML, ref string error);
        string AlipaySetSave(string userinfo, string innerxml, ref string strOutXML, ref string error);
        string WechatCheckkeyFile(string userinfo, string innerxml, ref string strOutXML, ref string error);
    }
}
