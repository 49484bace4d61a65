using System;

namespace U860RM_Public.U860RM_Public
{
    public partial class ClsDeposit
    {
        public object SaveDepositVouch(string connstring, string inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsDeposit.SaveDepositVouch：此功能不在本系统中。";
            return null;
        }

        public object SaveDepositAdjust(string connstring, string inXML, ref object outXml, ref object ErrDesc)
        {
            ErrDesc = "ClsDeposit.SaveDepositAdjust：此功能不在本系统中。";
            return null;
        }
    }
}
