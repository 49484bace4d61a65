/*
 * Saves a retail sale. SaveBill builds a sell bill from the detail data and runs a pre-save
 * plugin. It then handles the charge-to-account prompt and credit check. After that it either
 * passes collection to a GatherOperator, whose GatherHandler callback finishes the save later, or
 * fills a hidden payment form itself and saves at once. Both paths call TransactionSave up to ten
 * times, retrying only after a lost connection, and then print. The callback reads the inputs that
 * SaveBill stored in fields and reports back to SaveRetailBillHandler subscribers. Pre- and
 * post-save plugins are named in an XML file and loaded by reflection.
 */
#region 命名空间

using System;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Discount;
using UFIDA.Retail.GatheringReceipt;
using UFIDA.Retail.Report;
using UFIDA.Retail.Utility;
using System.Drawing;
using UFIDA.SecondDevelop.Controls.Classes;
using System.Reflection;
using System.Xml;
#endregion

namespace UFIDA.Retail.RetailReceipt
{
    public partial class SaveRetailBill
    {
        /// <summary>
        /// Retail voucher of the bill being saved. SaveBill sets it just before starting the gather
        /// operator, and objGatherOperator_GatherHandler reads it later, since the callback gets no
        /// parameters of its own.
        /// </summary>
        private ModelRetailVouch objMdlRetailVouch;
        /// <summary>
        /// Detail rows of the bill. It is shared with the gather callback in the same way as
        /// objMdlRetailVouch, and it is the data that gets copied into the plugin payload and
        /// printed.
        /// </summary>
        private ItemData objDetailData;
        /// <summary>
        /// Print model that the gather callback fills with card print data and detail rows before
        /// printing.
        /// </summary>
        private ModelPrint objMdlPrint;
        /// <summary>
        /// Sell bill built by SaveBill. The callback replaces it with the gather operator's
        /// ObjMDLSellBill before saving.
        /// </summary>
        private MDLSellBill objMDLSellBill;
        /// <summary>
        /// Plugin payload for the direct-gather path. SaveBill overwrites it with its own
        /// CustomAttribute, and the callback adds SaleDetail to it before SaveAfter.
        /// </summary>
        private CustomAttribute attribute = new CustomAttribute();

        /// <summary>
        /// Gathering (payment) dataset. SaveBill seeds it with an empty DataSet, and the callback
        /// swaps in the gather operator's ObjBillData before passing it to TransactionSave.
        /// </summary>
        DataSet objBillData;    //缴款表

        /// <summary>
        /// 保存并挂单上次未保存完毕的交易
        /// </summary>
        string dealSuspendID;

        #region "定义事件"
        /// <summary>
        /// Signature of the completion notification raised once the gather callback has finished,
        /// whether it succeeded or not.
        /// </summary>
        public delegate void SaveRetailBillDelegate(object sneder, EventArgs e);
        /// <summary>
        /// Single backing delegate behind SaveRetailBillHandler. A null value means no subscriber,
        /// and each raise site checks for that before invoking it.
        /// </summary>
        private SaveRetailBillDelegate ao = null;
        /// <summary>
        /// Explicit add/remove accessors that combine subscribers into and remove them from the
        /// private delegate ao.
        /// </summary>
        public event SaveRetailBillDelegate SaveRetailBillHandler
        {
            add { this.ao += value; }
            remove { this.ao -= value; }
        }
        #endregion

        /// <summary>
        /// Set to true by SaveBill when it hands collection to the gather operator, so the save
        /// finishes asynchronously in the callback.
        /// </summary>
        private bool isDirectGather = false;
		
        public bool IsDirectGather
        {
            get { return isDirectGather; }
            set { isDirectGather = value; }
        }

        /// <summary>
        /// Result of the latest save attempt. SaveBill keeps its own local copy, while the callback
        /// writes this field from the payment form's result and from each TransactionSave call.
        /// </summary>
        private bool isSuccess = false;

        public bool IsSuceess
        {
            get { return isSuccess; }
            set { isSuccess = value; }
        }

        /// <summary>
        /// Copied from the voucher's HasOweCustomer just before each save loop, so that it reflects
        /// the bill that was saved last.
        /// </summary>
        public bool IsOweSale = false;

        /// <summary>
        /// Tells SaveRetailBillHandler subscribers whether to refresh. The callback sets it to true
        /// when payment is cancelled or fails, and then to the result of each TransactionSave
        /// attempt.
        /// </summary>
        public bool isRefreshRetail = false;

        public bool SaveBillTemp(ref ModelRetailVouch objMdlRetailVouch, ref ItemData objDetailData,
                                 ref ModelPrint objMdlPrint)
        {
            bool isSuccess = false;
            //定义MDLSellBill类型缴款单实体
            MDLSellBill m_MDLSellBill = SetMDLSellBill(objDetailData);

            //取得数据库连接
            SqlConnection objSqlConnection = new SqlConnection(SysPara.ConnectionString);
            if (objSqlConnection == null)
            {
                return false;
            }

            #region 判断数据库连接的状态，并且走开启事物的逻辑开启事物

            if (objSqlConnection.State != System.Data.ConnectionState.Open)
            {
                SqlAccess.Open(objSqlConnection);
            }
            IDbTransaction objTrans = SqlAccess.BeginTransaction(objSqlConnection);
            #endregion

            GatheringReceipt.FormPay f = null;

            #region 交易结束，在异常或失败的情况下回滚操作，在操作成功的情况下提交更改

            if (!isSuccess)
            {
                if (objTrans != null) objTrans.Rollback();
                if (objSqlConnection.State == ConnectionState.Open) SqlAccess.Close(objSqlConnection);
                return isSuccess;
            }

            if (objTrans != null) objTrans.Commit();
            if (objSqlConnection.State == ConnectionState.Open) SqlAccess.Close(objSqlConnection);
            #endregion

            if (f != null)
            {
                #region 打开钱箱
                RetailBillEvents objSaveRetailBillEvents = new RetailBillEvents();
                objSaveRetailBillEvents.OpenDrawer();
                #endregion
            }

            if (f != null)
            {
                //保存卡的打印数据
                objMdlPrint.PrintData = f.ObjSavingCardForm;
            }

            PrintBill(f, m_MDLSellBill, ref objMdlPrint);
 

            return isSuccess;
        }

        /// <summary>
        /// 验证挂账客户的信用值
        /// </summary>
        /// <param name="oweCustomer">挂账客户</param>
        /// <param name="PresellBillState">销售单状态（1表示非预订单关联的单据，2表示预订单的退货，3表示预订单原单，4表示预订单的退货，5表示关联自AB退单，6表示关联自TB单）</param>
        /// <param name="totalOweMoney">挂账金额</param>
        /// <param name="message"></param>
        /// <returns></returns>
        private bool CheckCreditValue(OweCustomer oweCustomer, int PresellBillState, decimal totalOweMoney, ref string message)
        {
            // Returns true without checking anything when any gate is off: the back system is
            // NC5X, charge-to-account sales are disabled, credit management is disabled, or the
            // customer is not controlled and no store credit value is set.
            bool result = false;
            if (Tools.GetStringSysPara("BackSystem") != "NC5X")
            {
                if (Tools.GetBoolSysPara("IsOweSale"))
                {
                    if (Tools.GetBoolSysPara("IsCreditManage"))
                    {
                        if (oweCustomer.IsControl || !string.IsNullOrEmpty(Tools.GetStringSysPara("StoreCreditValue")))
                        {
                            // Credit limits are read from the back system, so an unreachable
                            // server fails the check with an explanatory message.
                            if (!BusinessHelper.IsBackSystemOnLine())
                            {
                                message = "系统无法正常访问后台系统服务器，请确保网络连接正常！";
                                return result;
                            }
                            
                            DataTable dt_CreditValue = UFIDA.Retail.Business.Common.BusinessHelper.GetCreditValue(oweCustomer);
               
                            // No credit row returns false with message left untouched, and
                            // SaveBill shows no text when message is empty.
                            if (dt_CreditValue == null || dt_CreditValue.Rows.Count == 0)
                            {
                                return result;
                            }
                            else
                            {
                                result = true;
                                decimal leftCreditValue;//公共信用值
                                decimal lastCreditValue; 
                                #region 校验公共信用值
                                // Customer-level limit, used only when the customer is
                                // credit-controlled. CustomerValue is the remaining credit.
                                if (oweCustomer.IsControl)
                                {

                                    leftCreditValue = Convert.ToDecimal(Tools.GetDblColumnValue(dt_CreditValue.Rows[0]["CustomerValue"]));
                                    //所有情况均判断信用
                                    if (totalOweMoney > 0)
                                    {
                                        // Sales (states 0 and 3) consume credit. With 500
                                        // remaining and an 800 charge, lastCreditValue is -300, so
                                        // the check fails and the shortfall goes into message.
                                        if ((PresellBillState == 0 || PresellBillState == 3))//0与3表示预订单关联的单据或非预订单相关的单据
                                        {
                                            lastCreditValue = leftCreditValue - Convert.ToDecimal(totalOweMoney);
                                            if (lastCreditValue < 0)
                                            {
                                                message = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0194, oweCustomer.OCTName, lastCreditValue.ToString(SysPara.FormatMoney()));
                                                result = false;
                                            }
                                        }
                                    }
                                    // For states 5 and 6 the amount is added rather than
                                    // subtracted. With 100 remaining and a charge of -150, the
                                    // result is -50, which still fails.
                                    if (PresellBillState == 5 || PresellBillState == 6)
                                    {
                                        if (totalOweMoney != 0)
                                        {
                                            lastCreditValue = leftCreditValue + Convert.ToDecimal(totalOweMoney);
                                            if (lastCreditValue < 0)
                                            {
                                                message = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0194, oweCustomer.OCTName, lastCreditValue.ToString(SysPara.FormatMoney()));
                                                result = false;
                                            }
                                        }
                                    }

                                }
                                #endregion

                                // A customer-level failure stops the check here, so the store
                                // limit is evaluated only after the customer limit has passed.
                                if (!result) return result;

                                #region 校验店铺信用值
                                
                                // Store-level limit, read from DepValue. It applies whenever a
                                // store credit value is configured, whether or not the customer is
                                // controlled.
                                if (!string.IsNullOrEmpty(Tools.GetStringSysPara("StoreCreditValue")))//店铺设置过店铺信用值，需要判断店铺信用值
                                {
                                    leftCreditValue = Convert.ToDecimal(Tools.GetDblColumnValue(dt_CreditValue.Rows[0]["DepValue"]));//商家设置的店铺信用值
                                    //所有情况均判断信用
                                    if (totalOweMoney > 0)
                                    {
                                        if ((PresellBillState == 0 || PresellBillState == 3))
                                        {
                                            lastCreditValue = leftCreditValue - Convert.ToDecimal(totalOweMoney);
                                            if (lastCreditValue < 0)
                                            {
                                                // In this branch the shortfall is shown in a message
                                                // box on the spot, and message stays unset.
                                                RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0195, lastCreditValue.ToString(SysPara.FormatMoney())));
                                                result = false;
                                            }
                                        }
                                    }
                                    if ((PresellBillState == 5 || PresellBillState == 6) && totalOweMoney != 0)
                                    {
                                        lastCreditValue = leftCreditValue + Convert.ToDecimal(totalOweMoney);
                                        if (lastCreditValue < 0)
                                        {
                                            message = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0195, lastCreditValue.ToString(SysPara.FormatMoney()));
                                            result = false;
                                        }
                                    }
                                }
                                #endregion
                            }
                        }
                        else
                        {
                            result = true;
                        }
                    }
                    else
                    {
                        result = true;
                    }
                }
                else
                {
                    result = true;
                }
            }
            else
            {
                result = true;
            }
            return result;
        }

        private void SaveAfter(CustomAttribute attribute)
        {
            XmlReader reader = null;
            try
            {
                // Looks for the post-save hook under the DataPath setting. Missing elements simply
                // skip the hook. Any exception, such as a missing file or attribute, is caught
                // below and shown, so it never stops the save.
                string str = string.Format(@"{0}\xml\Receipt\{1}", Tools.GetStringSysPara("DataPath"), "单据_零售单.xml");
                reader = XmlReader.Create(str); //为文件创建一个Reader
                // ReadToDescendant moves the reader forward through the nesting, so the first
                // matching element at each level is the one used.
                if(reader.ReadToDescendant("开单界面二开事件"))
                {   
                    if (reader.ReadToDescendant("保存后事件"))
                    {
                        if (reader.ReadToDescendant("执行功能"))
                        {
                            if (reader.HasAttributes)
                            {
                                // The attributes name the method, the assembly file (relative to
                                // the application folder) and the type to call.
                                string methodName = reader.GetAttribute("名称");
                                string assemblyName = System.IO.Path.Combine(Application.StartupPath, reader.GetAttribute("组件名称"));
                                string typeName = reader.GetAttribute("类名称");
                                string ee = "";
                                if(!string.IsNullOrEmpty(assemblyName) && !string.IsNullOrEmpty(typeName)&& !string.IsNullOrEmpty(methodName))
                                {
                                    ExecProgram(assemblyName, typeName, methodName, attribute, ref ee);
                                    // A non-empty ee means either the method was not found, the
                                    // invocation threw, or the plugin wrote an error into its
                                    // second argument. Each case is shown to the operator.
                                    if (!string.IsNullOrEmpty(ee)) RetailMessageBox.ShowException(ee);
                                }
                                
                            }
                        }
                    }
                }
            }
            catch (System.Exception err)
            {
                RetailMessageBox.ShowException(err.Message);
            }
            finally
            {
                // The reader is closed whether the hook ran, was skipped or threw.
                if(reader != null && reader.ReadState != ReadState.Closed)
                {
                    reader.Close();
                    reader = null;
                }
            }
        }

        /// <summary>
        /// Same lookup as SaveAfter but for the pre-save hook element. Called by SaveBill before
        /// any payment or save work starts, with the sale amount and VIP data filled in.
        /// </summary>
        private void SaveBefore(CustomAttribute attribute)
        {
            XmlReader reader = null;
            try
            {
                string menuCode = "单据_零售单";
                string str = string.Format(@"{0}\xml\Receipt\{1}.xml", Tools.GetStringSysPara("DataPath"), menuCode);
                reader = XmlReader.Create(str); //为文件创建一个Reader
                if (reader.ReadToDescendant("开单界面二开事件"))
                {
                        if (reader.ReadToDescendant("保存前事件"))
                        {
                            if (reader.ReadToDescendant("执行功能"))
                            {
                                if (reader.HasAttributes)
                                {
                                    string methodName = reader.GetAttribute("名称");
                                    string assemblyName = System.IO.Path.Combine(Application.StartupPath, reader.GetAttribute("组件名称"));
                                    string typeName = reader.GetAttribute("类名称");
                                    string ee = "";
                                    if (!string.IsNullOrEmpty(assemblyName) && !string.IsNullOrEmpty(typeName) && !string.IsNullOrEmpty(methodName))
                                    {
                                        ExecProgram(assemblyName, typeName, methodName, attribute, ref ee);
                                        if (!string.IsNullOrEmpty(ee)) RetailMessageBox.ShowException(ee);
                                    }
                                }
                            }
                        }
                }
            }
            catch (System.Exception err)
            {
                RetailMessageBox.ShowException(err.Message);
            }
            finally
            {
                if (reader != null && reader.ReadState != ReadState.Closed)
                {
                    reader.Close();
                    reader = null;
                }
            }
        }

        /// <summary>
        /// Loads the assembly from its path, creates the type through its parameterless constructor
        /// and calls the named public method with two arguments: the payload and the error text.
        /// </summary>
        private void ExecProgram(string assemblyName, string typeName, string methodName, CustomAttribute attributes, ref string strErrDesc)
        {
            Assembly ass = Assembly.LoadFrom(assemblyName);
            Type type = ass.GetType(typeName);
            object rpt = Activator.CreateInstance(type);
            // The second slot starts as the incoming error text. If the target declares it as ref
            // or out, reflection writes the updated value back into this array, and that is how
            // the plugin returns an error.
            object[] methodAttr = new object[2];
            methodAttr[0] = attributes;
            methodAttr[1] = strErrDesc;

            MethodInfo method = type.GetMethod(methodName);
            // If no public method has that name, the call is reported through strErrDesc instead
            // of being invoked.
            if (method == null)
            {
                strErrDesc = "没有定义函数\"" + methodName + "\"";
                return;
            }

            try
            {
                method.Invoke(rpt, methodAttr);
                // An empty string read back here means the plugin reported no error.
                strErrDesc = methodAttr[1].ToString();
            }
            catch (System.Exception err)
            {
                // Exceptions thrown by the plugin reach here wrapped by Invoke, and only their
                // message is passed back.
                strErrDesc = err.Message;
            }
        }


#region 保存销售单信息

        /// <summary>
        /// Returns true only when the bill was saved on the synchronous path. On the direct-gather
        /// path it returns false straight away, and the callback does the real save later.
        /// </summary>
        public bool SaveBill(ref ModelRetailVouch objMdlRetailVouch, ref ItemData objDetailData,
                             ref ModelPrint objMdlPrint, string dealSuspendID)
        {
            bool isSuccess = false;
            //定义MDLSellBill类型缴款单实体
            MDLSellBill m_MDLSellBill = SetMDLSellBill(objDetailData);

            #region 保存前的二开

            CustomAttribute attr = new CustomAttribute();
            // SaleMoney is captured before any all-on-account handling sets FactSellMoneyTotal to
            // zero.
            attr.SaleMoney = Convert.ToDecimal(m_MDLSellBill.FactSellMoneyTotal);
            attr.VipCode = objMdlRetailVouch.VipCardCode;
            attr.VipConsumerID = objMdlRetailVouch.vipConsumerID;
            //调用 二开具体实现工具
            SaveBefore(attr);

            #endregion

            GatheringReceipt.FormPay objGatheringReceiptUI = null;
            // Any existing payment form instance that has not been disposed is disposed before
            // this bill starts collection.
            if (FormPay.instance != null && !FormPay.instance.IsDisposed)
            {
                FormPay.instance.Dispose();
            }

            objMdlRetailVouch.Negative = 0;
            int iReceived = Tools.GetIntSysPara("ReceiveMethod");
            // The charge-to-account prompt applies only when ReceiveMethod is not 2 and the bill
            // has an account customer.
            if (iReceived != 2)
            {
                if (objMdlRetailVouch.HasOweCustomer && objMdlRetailVouch.Negative == 0)
                {
                    // For PresellState values 0 to 3, the operator is asked whether the whole bill
                    // goes on account. Yes runs the credit check, No continues to normal
                    // collection, and Cancel aborts the save.
                    if (objMdlRetailVouch.PresellState < 4)//非预订单相关的单据(2表示原单退货,3表示预订单单据,)：str_PresaleState字段为空或大于2
                    {
                        //是否全挂账
                        DialogResult dialogResult = RetailMessageBox.Show(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0230, UFIDA_Retail_RetailReceipt.RES_STR_INFO_0051,
                                                                          MessageBoxButtons.YesNoCancel,
                                                                          MessageBoxIcon.Question,
                                                                          MessageBoxDefaultButton.Button2);
                        if (dialogResult == DialogResult.Cancel) return false;//取消保存
                        if (DialogResult.Yes == dialogResult)
                        {
                            bool resultCreditValue = false;
                            string message = "";
                            resultCreditValue = this.CheckCreditValue(objMdlRetailVouch.oweCustomer,m_MDLSellBill.PresellBillState, (decimal)m_MDLSellBill.FactSellMoneyTotal, ref message);
                            if (!resultCreditValue)
                            {
                                if (!string.IsNullOrEmpty(message))
                                {
                                    RetailMessageBox.ShowInformation(message);
                                }
                                return resultCreditValue;
                            }
                            else
                            {
                                // A fully on-account bill collects nothing, so FactSellMoneyTotal
                                // becomes zero. PresellState 1 moves to 2 and PresellBillState 3
                                // moves to 4 to mark the all-on-account variant.
                                objMdlRetailVouch.IsAllOwe = 1;//全挂帐
                                m_MDLSellBill.IsAllOweSale = true;
                                m_MDLSellBill.FactSellMoneyTotal = 0;
                                if (objMdlRetailVouch.PresellState == 1)
                                {
                                    objMdlRetailVouch.PresellState = 2;
                                }
                                if (m_MDLSellBill.PresellBillState == 3)
                                {
                                    m_MDLSellBill.PresellBillState = 4;
                                }
                            }

                        }
                    }
                    else                //预订单相关的单据，并且日期总金额为零的则不必验信用
                    {
                        // Presale bills (state 4 and above) with nothing to collect are treated as
                        // all-on-account without a credit check.
                        if (m_MDLSellBill.FactSellMoneyTotal == 0)
                        {
                            objMdlRetailVouch.IsAllOwe = 1;//全挂帐
                            m_MDLSellBill.IsAllOweSale = true;
                            m_MDLSellBill.GatheringMoney = m_MDLSellBill.FactSellMoneyTotal;
                        }

                    }
                }
            }
            // Without an account customer, a presale deposit bill (state 3 or 4) with a zero total
            // is also marked all-on-account and forced to state 4, which skips collection.
            if (!objMdlRetailVouch.HasOweCustomer)
            {
                //增加对预订单订金的处理
                if (m_MDLSellBill.PresellBillState == 3 || m_MDLSellBill.PresellBillState == 4)
                {
                    if (m_MDLSellBill.FactSellMoneyTotal == 0)
                    {
                        objMdlRetailVouch.IsAllOwe = 1;//全挂帐
                        m_MDLSellBill.IsAllOweSale = true;
                        m_MDLSellBill.GatheringMoney = m_MDLSellBill.FactSellMoneyTotal;
                        m_MDLSellBill.PresellBillState = 4;
                    }
                }
            }
            GatherOperator objGatherOperator = new GatherOperator();
            DataSet dsGathering = new DataSet();
            // Collection is handed to the gather operator unless the bill is all-on-account, an
            // e-commerce order with a gathering mode other than "1", or a change-number bill.
            // Those cases fall through to the hidden-form save below.
            if (!m_MDLSellBill.IsAllOweSale)    //全额挂账不需要收款
            {
                //电商订单
                if (objMdlRetailVouch.IsECOrder != (int)YesOrNoEnum.Yes || objMdlRetailVouch.ECGatheringMode == "1")
                {
                    if (objMdlRetailVouch.IsChangeNo != (int)YesOrNoEnum.Yes)
                    {
                        // These fields must be set before GetGatherData is called, because the
                        // GatherHandler callback reads them instead of taking parameters.
                        this.objMdlRetailVouch = objMdlRetailVouch;
                        this.objDetailData = objDetailData;
                        this.objMdlPrint = objMdlPrint;
                        this.objMDLSellBill = m_MDLSellBill;
                        this.attribute = attr;
                        this.objBillData = dsGathering;
                        this.dealSuspendID = dealSuspendID;
                        this.isDirectGather = true;
                        objGatherOperator.GatherHandler += new GatherOperator.GatherDelegate(objGatherOperator_GatherHandler);
                        objGatherOperator.GetGatherData(objMdlRetailVouch, objDetailData, ref m_MDLSellBill, ref dsGathering,
                                                              ref objGatheringReceiptUI);
                        return isSuccess;
                    }
                }
            }

            // A hidden, zero-size payment form is used as a data carrier for TransactionSave and
            // is never shown to the operator.
            objGatheringReceiptUI = new FormPay();
            objGatheringReceiptUI.Size = new Size(0, 0);
            objGatheringReceiptUI.Visible = false;

            objGatheringReceiptUI.oweCustomer = objMdlRetailVouch.oweCustomer;

            // Collected money defaults to zero. Each case below raises it only for the kinds of
            // bills it handles.
            objGatheringReceiptUI.TotalRealMoney = 0;
            objMdlRetailVouch.GatheringMoney = 0;

            if (objMdlRetailVouch.IsECOrder == (int)YesOrNoEnum.Yes)    //电商订单实收金额为电商应收金额
            {
                // For e-commerce orders the collected amount is the platform's receivable total.
                objGatheringReceiptUI.TotalRealMoney = objDetailData.AccountReceivableTotal;
                objMdlRetailVouch.GatheringMoney = objDetailData.AccountReceivableTotal;
            }
            if (objMdlRetailVouch.IsChangeNo == (int)YesOrNoEnum.Yes)   //变更券号
            {
                // A change-number bill gets a fresh voucher ID. It is then settled in full through
                // one gift-token line built by VirtualGathering, and a settlement setup error
                // aborts the save.
                objMdlRetailVouch.RetailVouchID = Guid.NewGuid().ToString();
                if (!VirtualGathering(objMdlRetailVouch, objDetailData, objGatheringReceiptUI, dsGathering, m_MDLSellBill))
                    return false;
                objMdlRetailVouch.GatheringMoney = objDetailData.FactSellMoneyTotal;
                m_MDLSellBill.GatheringMoney = objDetailData.FactSellMoneyTotal;
            }
            // A deposit return counts its full actual amount as collected.
            if (m_MDLSellBill.PresellBillState == 4/*预订单订金的退货*/)
            {
                objMdlRetailVouch.GatheringMoney = m_MDLSellBill.FactSellMoneyTotal;
                m_MDLSellBill.GatheringMoney = m_MDLSellBill.FactSellMoneyTotal;
            }
            if (objDetailData.DataSet != null)
            {
                // BillDate is overwritten when it already exists, because adding a duplicate key
                // to the extended properties would throw.
                if (!objDetailData.DataSet.ExtendedProperties.Contains("BillDate"))
                {
                    objDetailData.DataSet.ExtendedProperties.Add("BillDate", objMdlRetailVouch.Date);
                }
                else
                {
                    objDetailData.DataSet.ExtendedProperties["BillDate"] = objMdlRetailVouch.Date;
                }

            }
            DataTable dt_Main = objMdlRetailVouch.GetRetailVouch();

            // A bill made only of returned items is flagged negative.
            if (m_MDLSellBill.IsAllBackItem) objMdlRetailVouch.Negative = 1;

            bool failedForLossConncetion = false;

            IsOweSale = objMdlRetailVouch.HasOweCustomer;
            m_MDLSellBill.ReferSaleTypeID = objMdlRetailVouch.strReferSaleTypeID;
            m_MDLSellBill.ReferSaleTypeCode = objMdlRetailVouch.strReferSaleTypeCode;
            //电商订单相关字段
            m_MDLSellBill.IsECOrder = Tools.GetBoolColumnValue(objMdlRetailVouch.IsECOrder);
            m_MDLSellBill.ECGatheringMode = objMdlRetailVouch.ECGatheringMode;
            //增加变更券号销售对象属性赋值
            m_MDLSellBill.IsChangeNo = Tools.GetBoolColumnValue(objMdlRetailVouch.IsChangeNo);

            //可以有10次尝试销售的机会
            for (int i = 0; i < 10; i++)
            {
                // 修复成功之后,删除修复失败记录
                string ErrorMessage = "";
                // Each attempt first clears failed VIP online records. An error there aborts the
                // save without calling TransactionSave.
                VIPOnlineOperater.CancelFailedRecord(ref ErrorMessage);
                if (!string.IsNullOrEmpty(ErrorMessage))
                {
                    RetailMessageBox.ShowError(ErrorMessage);
                    return false;
                }

                isSuccess = TransactionSave(ref dt_Main, ref dsGathering,
                                                ref objDetailData, ref m_MDLSellBill,
                                                ref objGatheringReceiptUI, ref failedForLossConncetion, dealSuspendID);
                if (isSuccess || !failedForLossConncetion)
                {
                    break;
                }
            }

            objDetailData.TableName = "DTDetail";

            // A connection loss on every attempt gets a specific warning. Other failures return
            // false with no message shown here.
            if (!isSuccess)
            {
                if (failedForLossConncetion)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0197);
                    return isSuccess;
                }
            }

            #region 交易结束，在异常或失败的情况下回滚操作，在操作成功的情况下提交更改

            if (!isSuccess) return isSuccess;
            // The post-save plugin receives copies of the voucher table and the detail rows, so
            // changes it makes do not reach the saved data.
            attr.SaleDetail = new DataSet();
            attr.SaleDetail.Tables.Add(dt_Main.Copy());
            attr.SaleDetail.Tables.Add(objDetailData.Copy());
            SaveAfter(attr);
            // objGatheringReceiptUI is always set on this path, so the cash drawer opens and the
            // card print data is taken from the hidden form.
            if (objGatheringReceiptUI != null)
            {
                #region 打开钱箱

                RetailBillEvents objSaveRetailBillEvents = new RetailBillEvents();
                objSaveRetailBillEvents.OpenDrawer();

                #endregion
            }
            if (objGatheringReceiptUI != null)
            {
                //保存卡的打印数据
                objMdlPrint.PrintData = objGatheringReceiptUI.ObjSavingCardForm;
            }
            objMdlPrint.ItemDataToPrint = objDetailData;
            // Change-number bills only show a message to the operator and are not printed.
            if (objMdlRetailVouch.IsChangeNo == (int)YesOrNoEnum.Yes)   //变更提货码单据无需打印，直接提示操作员即可
            {
                MessageDisplay(m_MDLSellBill);
            }
            else
            {
                PrintBill(objGatheringReceiptUI, m_MDLSellBill, ref objMdlPrint);
            }
            #endregion

            return true;
        }
        /// <summary>
        /// 收款完成后的保存处理
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void objGatherOperator_GatherHandler(object sender, EventArgs e)
        {
            // Finishes a sale whose collection was delegated to the gather operator. It works on
            // the fields SaveBill stored and tells subscribers through ao when it is done.
            GatherOperator objGatherOperator = sender as GatherOperator;
            int iReceived = Tools.GetIntSysPara("ReceiveMethod");
            GatheringReceipt.FormPay objGatheringReceiptUI = null;
            // ReceiveMethod 2 means settle first, then sell, so the shared payment form holds the
            // payment result.
            if (iReceived == 2)
                objGatheringReceiptUI = FormPay.Instance;
            //先结算后销售，调用收款界面
            if (iReceived == 2)
            {
                isSuccess = FormPay.Instance.IsSuccess;
                // A cancelled or failed payment stops here with isRefreshRetail set to true.
                // Subscribers are notified and nothing is saved.
                if (objGatherOperator.IsCancelPay)
                {
                    if (ao != null)
                    {
                        isRefreshRetail = true;
                        ao(this, e);
                    }
                    return;
                }
                if (!isSuccess)
                {
                    if (ao != null)
                    {
                        isRefreshRetail = true;
                        ao(this, e);
                    }
                    return;
                }
            }
            // The gather operator's updated sell bill and payment dataset replace the ones
            // SaveBill stored, and their collected amount is copied into the voucher.
            objMdlRetailVouch.GatheringMoney = objGatherOperator.ObjMDLSellBill.GatheringMoney;
            objMDLSellBill = objGatherOperator.ObjMDLSellBill;
            objBillData = objGatherOperator.ObjBillData;
            if (objDetailData.DataSet != null)
            {
                if (!objDetailData.DataSet.ExtendedProperties.Contains("BillDate"))
                {
                    objDetailData.DataSet.ExtendedProperties.Add("BillDate", objMdlRetailVouch.Date);
                }
                else
                {
                    objDetailData.DataSet.ExtendedProperties["BillDate"] = objMdlRetailVouch.Date;
                }

            }
            DataTable dt_Main = objMdlRetailVouch.GetRetailVouch();

            if (objMDLSellBill.IsAllBackItem) objMdlRetailVouch.Negative = 1;

            bool failedForLossConncetion = false;

            IsOweSale = objMdlRetailVouch.HasOweCustomer;

            objMDLSellBill.ReferSaleTypeID = objMdlRetailVouch.strReferSaleTypeID;
            objMDLSellBill.ReferSaleTypeCode = objMdlRetailVouch.strReferSaleTypeCode;
            //电商订单相关字段
            objMDLSellBill.IsECOrder = Tools.GetBoolColumnValue(objMdlRetailVouch.IsECOrder);
            objMDLSellBill.ECGatheringMode = objMdlRetailVouch.ECGatheringMode;
            objMDLSellBill.IsChangeNo = Tools.GetBoolColumnValue(objMdlRetailVouch.IsChangeNo);

            // 先结后销，且提货券离线配置为【允许离线销售】，判断领多张提货券
            if (iReceived == 2 && !FormPay.Instance.IsAllBack && SysPara.GetInteger("GiftTokenOffLine") == 0)
            {
                DataTable dtGiftTokenCodeData = (FormPay.Instance.myGridView.DataSource as DataTable).ExtendedProperties["GiftTokenCodeData"] as DataTable;
                if (dtGiftTokenCodeData != null && dtGiftTokenCodeData.Rows.Count > 0)
                {
                    DataTable dtGetGiftTokenData = dtGiftTokenCodeData.Copy();
                    string ErrorMessage1 = string.Empty;
                    SNOnlineOperator.GetGiftTokenInfoNew(dtGetGiftTokenData, ref ErrorMessage1);
                    if (ErrorMessage1 != string.Empty)
                    {
                        RetailMessageBox.ShowError(ErrorMessage1);
                        this.isSuccess = false;
                        return;
                    }
                }
            }
            
            //可以有10次尝试销售的机会
            for (int i = 0; i < 10; i++)
            {
                // 修复成功之后,删除修复失败记录
                string ErrorMessage = "";
                VIPOnlineOperater.CancelFailedRecord(ref ErrorMessage);
                if (!string.IsNullOrEmpty(ErrorMessage))
                {
                    RetailMessageBox.ShowError(ErrorMessage);
                    // When clearing failed VIP records returns an error, the callback returns
                    // without notifying subscribers.
                    return;
                }

                isSuccess = TransactionSave(ref dt_Main, ref objBillData,
                                                ref objDetailData, ref objMDLSellBill,
                                                ref objGatheringReceiptUI, ref failedForLossConncetion, dealSuspendID);

                if (isSuccess != true)
                {
                    this.isRefreshRetail = false;
                }
                else
                {
                    this.isRefreshRetail = true;
                }

                if (isSuccess || !failedForLossConncetion)
                {
                    break;
                }
            }

            objDetailData.TableName = "DTDetail";

            if (!isSuccess)
            {
                if (failedForLossConncetion)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0197);
                    return;
                }
            }

            #region 交易结束，在异常或失败的情况下回滚操作，在操作成功的情况下提交更改

            // Subscribers are notified of a failed save, but if the failure came from losing the
            // connection every time, the callback returned above without notifying them.
            if (!isSuccess)
            {
                if (ao != null) ao(this, e);
                return;
            }
            // When ReceiveMethod is not 2, the bill is printed with PrintBill2 and subscribers are
            // notified. The post-save plugin and cash drawer are skipped on this path.
            if (iReceived != 2)
            {
                objMdlPrint.ItemDataToPrint = objDetailData;
                this.PrintBill2(objGatheringReceiptUI, objMDLSellBill, ref objMdlPrint);

                if (ao != null) ao(this, e);
                return;
            }

            // Settle-first path. The plugin payload stored by SaveBill gets copies of the saved
            // voucher and detail rows before SaveAfter runs.
            this.attribute.SaleDetail = new DataSet();
            this.attribute.SaleDetail.Tables.Add(dt_Main.Copy());
            this.attribute.SaleDetail.Tables.Add(objDetailData.Copy());

            SaveAfter(this.attribute);

            if (objGatheringReceiptUI != null)
            {
                #region 打开钱箱

                RetailBillEvents objSaveRetailBillEvents = new RetailBillEvents();
                objSaveRetailBillEvents.OpenDrawer();

                #endregion
            }
            if (objGatheringReceiptUI != null)
            {
                //保存卡的打印数据
                objMdlPrint.PrintData = objGatheringReceiptUI.ObjSavingCardForm;
            }
            objMdlPrint.ItemDataToPrint = objDetailData;
            this.PrintBill(objGatheringReceiptUI, objMDLSellBill, ref objMdlPrint);

            #endregion

            // The shared payment form is hidden rather than disposed. SaveBill disposes it when
            // the next bill starts.
            if (!FormPay.Instance.IsDisposed)
            {
                FormPay.Instance.Hide();
            }
            if (ao != null) ao(this, e);
        }
        /// <summary>
        /// Builds the payment data for a change-number bill without asking the operator. It creates
        /// one gathering voucher that settles the full actual amount through the gift-token
        /// settlement style linked to the voucher's item, and returns false if that style is
        /// missing or disabled.
        /// </summary>
        private static bool VirtualGathering(ModelRetailVouch objMdlRetailVouch, ItemData objDetailData,
                                             FormPay objFormPay, DataSet billData, MDLSellBill objMDLSellBill)
        {
            objFormPay.VipConsumerID = objMdlRetailVouch.vipConsumerID;//增加会员ConsumeID属性给结算界面 
            DataSet dsGathering = new DataSet();
            // The three queries use the condition 1=2, so they return no rows and only load the
            // table schemas. The extra zero columns in the detail table are payment-type flags the
            // detail rows need.
            SqlAccess.FillDataset(SysPara.ConnectionString, CommandType.Text,
                                  "Select * from GatheringVouch WITH(NOLOCK) where 1=2;" +
                                  "Select *,0 as fbitAllinPayBank,0 as fbitAllinPayWT,0 as fbitWXPay,0 as fbitPayPal,0 as fintPayType from GatheringVouchDetail WITH(NOLOCK) where 1=2;" +
                                  "Select * from GatheringVouchChangeNo WITH(NOLOCK) WHERE 1=2;"
                                  , dsGathering,
                                  new string[] { "Main", "Detail" , "GatheringVouchChangeNo"});
            // The tables are renamed by position so that the lookups by name below work.
            dsGathering.Tables[0].TableName = "Main";
            dsGathering.Tables[1].TableName = "Detail";
            dsGathering.Tables[2].TableName = "GatheringVouchChangeNo";

            objFormPay.TotalOweMoney = objDetailData.FactSellMoneyTotal;
            objFormPay.TotalRealMoney = objDetailData.FactSellMoneyTotal;
            objFormPay.m_sReceiptType = objMDLSellBill.IsAllBackItem ? "退货单" : "零售单";

            #region 收款单

            DataRow dr = dsGathering.Tables["Main"].NewRow();
            string gatheringVouchId = Guid.NewGuid().ToString();
            dr["fchrGatheringVouchID"] = gatheringVouchId;
            dr["fchrCode"] = "";
            dr["fchrRetailVouchID"] = DBNull.Value;
            dr["fdtmDate"] = objMdlRetailVouch.Date;
            dr["ftinOffLine"] = 0;

            string squadId = Tools.GetStringSysPara("班次ID");
            // The shift ID is written only when the setting is non-empty. Otherwise the column
            // keeps its default.
            if (squadId.Length != 0)
            {
                dr["fchrSquadID"] = squadId;
            }
            dr["fchrMaker"] = Tools.GetStringSysPara("操作员名称");
            dr["flotGatheringMoney"] = objFormPay.TotalRealMoney;
            dr["flotChangeMoney"] = 0;
            dr["fbitNegative"] = objMdlRetailVouch.Negative;

            dr["fbitIsOwe"] = 0;
            dr["fchrOweCustID"] = DBNull.Value;

            dr["ftinPresellEnum"] = 0;
            dr["ftinPresellTypeEnum"] = 0;
            dr["fchrMemo"] = "";
            dsGathering.Tables["Main"].Rows.Add(dr);
            // billData receives a copy of the finished main table, so rows added to dsGathering
            // afterwards do not reach it.
            billData.Tables.Add(dsGathering.Tables["Main"].Copy());

            #endregion

            #region 收款单表体

            dr = dsGathering.Tables["Detail"].NewRow();
            dr["flotMoney"] = objFormPay.TotalRealMoney;

            string sqlSettle =
                string.Format(
                    "SELECT sg.fchrSettleID,ss.fbitNoUsed,ss.fchrSettleName FROM SettleGiftToken sg INNER JOIN SettleStyle ss ON sg.fchrSettleID = ss.fchrSettleID WHERE fchrItemID='{0}'",
                    Convert.ToString((object)objMdlRetailVouch.ChangeNoItemID).Replace("'", "''"));
            DataTable dtSettle = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sqlSettle);
            if (dtSettle == null || dtSettle.Rows.Count == 0)
            {
                RetailMessageBox.ShowExclamation("提货券结算方式设置有误！");
                return false;
            }
            // A disabled settlement style blocks the save and shows the style's name.
            if (Tools.GetBoolColumnValue(dtSettle.Rows[0]["fbitNoUsed"]))
            {
                RetailMessageBox.ShowExclamation(string.Format("提货券结算方式[{0}]被停用！", Tools.GetStringColumnValue(dtSettle.Rows[0]["fchrSettleName"])));
                return false;
            }
            string settleId = Tools.GetStringColumnValue(dtSettle.Rows[0]["fchrSettleID"]);
            // The detail row carries the whole amount on this single gift-token line.
            dr["fchrSettleID"] = settleId;
            dr["fchrGatheringVouchDetailID"] = Guid.NewGuid().ToString();
            //op的预填赋值范围金额
            dr["flotOverflowMoney"] = 0;
            dr["fbitIsGiftToken"] = 1; //设置成提货券结算方式
            dr["flotOverflowMoney"] = 0;
            dr["fbitIsStoredCard"] = 0;
            dr["fbitBank"] = 0;
            dr["fbitVipNoPoint"] = 0;

            dsGathering.Tables["Detail"].Rows.Add(dr);

            #endregion

            #region 变更券号表体

            // The change-number record links the voucher number, account, store, usage date, the
            // new retail voucher ID and this gathering voucher. The coupon group is recorded only
            // for sales, not for return bills.
            dr = dsGathering.Tables["GatheringVouchChangeNo"].NewRow();
            dr["fchrChangeNo"] = objMdlRetailVouch.ChangeNo;                            //提货码单据：券号
            dr["fchrAccountID"] = Tools.GetStringSysPara("AccountId");
            if (!objMDLSellBill.IsAllBackItem)                                          //销售单据：券组ID
                dr["fchrGroupID"] = objMdlRetailVouch.GroupID;
            dr["fdtmUsedDate"] = objMdlRetailVouch.Date;
            dr["fchrStoreDefineID"] = Tools.GetStringSysPara("StoreId");
            dr["fchrInOutVouchID"] = objMdlRetailVouch.RetailVouchID;
            dr["fchrGatheringVouchID"] = gatheringVouchId;

            dsGathering.Tables["GatheringVouchChangeNo"].Rows.Add(dr);

            // The change-number table travels as an extended property of the detail table, so it
            // is included when the detail table is copied into billData on the next line.
            dsGathering.Tables["Detail"].ExtendedProperties.Add("GatheringVouchChangeNo",
                                                                dsGathering.Tables["GatheringVouchChangeNo"].Copy());
            #endregion
            billData.Tables.Add(dsGathering.Tables["Detail"].Copy());

            // The live detail table is bound to the hidden form's grid.
            objFormPay.myGridView.DataSource = dsGathering.Tables["Detail"];

            return true;
        }
#endregion
    }
}
