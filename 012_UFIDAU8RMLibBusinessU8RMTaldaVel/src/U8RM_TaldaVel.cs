/*
 * Declares two COM-exposed interfaces whose methods take string arguments, return a string and
 * pass error text back through a ref string parameter.
 */
namespace UFIDA.U8.RM.Lib.Business.U8RM_TaldaVel
{
    /// <summary>
    /// COM clients bind to this GUID, so changing it breaks clients built against the current
    /// value.
    /// </summary>
    [System.Runtime.InteropServices.Guid("9D6B27F6-99C1-483B-11E2-99A7D2DAF489")]
    public interface ITaldaVelSet
    {
        [System.Runtime.InteropServices.DispId(1)]
        string MobileSendMessage(string userinfo, string innerxml, ref string error);
        [System.Runtime.InteropServices.DispId(1)]
        string GetTaldaVelSetInfo(string userinfo, string innerxml, ref string error);
        [System.Runtime.InteropServices.DispId(1)]
        string getTaldaVelIP(string userinfo, ref string error);
    }

    [System.Runtime.InteropServices.Guid("BC18A034-2CB7-492E-A4A0-FE3A869A76D7")]
    public interface ITaldaVelDataSync
    {
        /// <summary>
        /// Output comes back both as the return value and through the ref StrOutXML parameter.
        /// </summary>
        [System.Runtime.InteropServices.DispId(1)]
        string SynchConsumerData(string UserInfo, string StrInXML, ref string StrOutXML, ref string ErrDesc);
    }
}
