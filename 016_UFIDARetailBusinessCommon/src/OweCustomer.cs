/*
 * Serializable holder for one credit-customer record, with a customer ID, code, name and a control
 * flag exposed as plain get/set properties. The account ID is not stored on the object.
 */
using System;
using System.Text;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Business.Common
{
    [Serializable]
    public class OweCustomer
    {
        private string strOweCustID;

        public string OweCustID
        {
            get { return strOweCustID; }
            set { strOweCustID = value; }
        }
        private string strOCTID;

        public string OCTID
        {
            get { return strOCTID; }
            set { strOCTID = value; }
        }
        private string strOCTCode;

        public string OCTCode
        {
            get { return strOCTCode; }
            set { strOCTCode = value; }
        }
        private string strOCTName;

        public string OCTName
        {
            get { return strOCTName; }
            set { strOCTName = value; }
        }
        private bool isControl;

        public bool IsControl
        {
            get { return isControl; }
            set { isControl = value; }
        }
        private string strAccountID;
        public string AccountID
        {
            // Read-only: each get fetches the "AccountId" system parameter, so every instance
            // reports the current account and serialization does not carry the value.
            get { return SysPara.GetString("AccountId"); }
        }
    }
}
