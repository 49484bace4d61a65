/*
 * Adds to FormPay two delegate types with the standard sender and EventArgs signature, one named
 * for paying and one for cancelling.
 */
using System;
using System.Data.OleDb;
using System.Windows.Forms;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Interfaces;

namespace UFIDA.Retail.GatheringReceipt
{
	/// <summary>
	/// FormPay 的摘要说明。
	/// </summary>
	public partial class FormPay : UFormBaseNew, ICheckableForm
	{
        /// <summary>
        /// Both types have the same signature, so one handler method can be wrapped by either.
        /// </summary>
        public delegate void PayDelegate(object sender, System.EventArgs e);
        public delegate void CancelDelegate(object sender, System.EventArgs e);
    }
}
