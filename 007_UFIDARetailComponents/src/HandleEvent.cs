/*
 * Runs the actions that an XML configuration attaches to control events on retail forms.
 * DealAllEvents picks the MainControl or DetailControl section from the form's type name and finds
 * the node for the control. For each child named after the event, it runs DealNodeEvent, which
 * goes through the action nodes in document order. It dispatches each action by node name to
 * checks, control fills, SQL, public methods of this class (EexeFunction) or methods in external
 * assemblies (CallExternalMethod). A failed check returns -1 and stops the remaining actions, and
 * the result is handed back to CommandButton senders. Calls share state through srcForm, args,
 * nextXmlValue, controlToFocus and EexeFunctionError, and InitFormClass must be set before any
 * event is handled.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.SqlClient;
using System.Drawing.Imaging;
using System.Windows.Forms;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Xsl;
using System.Reflection;
using System.Text;
using System.Globalization;
using System.Text.RegularExpressions;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

using Resources = UFIDA.Retail.Components.UFIDA_Retail_Components;


namespace UFIDA.Retail.Components
{
	/// <summary>
	/// 处理界面事件
	/// </summary>
	public partial class HandleEvent
	{
		/// <summary>
		/// Parameterless delegate so that FocusControl() can be passed to Control.Invoke; the
		/// target control goes through the controlToFocus field instead of an argument.
		/// </summary>
		private delegate void SingleMethod();
		#region" 属性定义 "
		//对应窗体

		private Form srcForm;
		/// <summary>
		/// Configuration document, re-read from InitFormClass.dom on every DealAllEvents call.
		/// </summary>
		XmlDocument doc;
		/// <summary>
		/// Arguments of the event being handled, replaced on each DealAllEvents call; EventArgs and
		/// SourceArgs fail with a NullReferenceException until the first event has set it.
		/// </summary>
		gerenalEventAgrs args;
		/// <summary>
		/// Attribute that ShowMsg reads the message text (a resource key) from.
		/// </summary>
		const string XML_ATTRIBUTE_CONTENT = "内容";

		/// <summary>
		/// Supplies dom, TemplateID, DGrid and ListGrid; the parameterless constructor leaves it
		/// null, so it must be assigned before DealAllEvents or any method that reads it.
		/// </summary>
		public Init InitFormClass;
		/// <summary>
		/// Holds the last "Sql填充控件" node found under the event node before a "执行函数"/"Call" action
		/// runs; it is not cleared, so with no such node the previous value stays.
		/// </summary>
		private XmlNode nextXmlValue;
		private FrmPrintTypeSet FrmPrintTypeSetForm;


		/// <summary>
		/// 源窗体
		/// </summary>
		public Form SourceForm
		{
			// Not fixed to the constructor's form: DealAllEvents and EvaluateExpression reassign
			// srcForm to the form of the control they work on.
			get{ return srcForm;}
		}
		/// <summary>
		/// 源窗体事件参数
		/// </summary>
		public System.EventArgs EventArgs
		{
            // Returns null when the stored source args are not a System.EventArgs.
            get { return this.args.SourceArgs as System.EventArgs; }
		}
		/// <summary>
		/// 源窗体事件参数，可以是System.EventArgs或者其派生类
		/// </summary>
        public object SourceArgs
        {
            get { return this.args.SourceArgs; }
        }
		#region" 变量定义 "
		/// <summary>
		/// Cleared before each "执行函数"/"Call" action; if the invoked method leaves it non-empty,
		/// DealNodeEvent returns -1 and the remaining actions are skipped.
		/// </summary>
		private string EexeFunctionError="";
		private System.Data.DataSet dataSet=new System.Data.DataSet();
        /// <summary>
        /// Passes the target from SelectControl to FocusControl(), because SingleMethod takes no
        /// arguments.
        /// </summary>
        private Control controlToFocus;             // 用来做焦点的控件
		#endregion

		#endregion
		#region"构造函数 "

		public HandleEvent(Init init)
		{
			// srcForm starts as the init's main form until the first event replaces it.
			InitFormClass=init;
			srcForm=init.MainForm;			
		}

        /// <summary>
        /// Leaves InitFormClass and srcForm null; the public InitFormClass field has to be assigned
        /// afterwards.
        /// </summary>
        public HandleEvent()
        { 
        }

        #endregion

        #region"方法定义 "

        /// <summary>
        /// 交易窗体事件处理
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
		public void DealAllEvents(object sender,gerenalEventAgrs e)
		{
			// Stored before any action runs so that methods invoked through reflection can read
			// SourceArgs.
			args = e;
			XmlElement def;
			XmlNodeList xnodelist;
			// The sender must be a Control; any other object makes this cast throw
			// InvalidCastException.
			Control oc=(Control)sender;
            srcForm = oc.FindForm();
            if (srcForm == null)
            {
                // A control that is not on a form runs no actions.
                return;
            }

			doc=InitFormClass.dom;
			def=doc.DocumentElement;
            // GetType().ToString() gives the namespace-qualified name, and the substring tests
            // below apply to all of it: a type named frmMain or frmList selects MainControl, while
            // frmDetail selects DetailControl.
            string tmpFormClass = srcForm.GetType().ToString();
            string strSearchPath = "";
            if (tmpFormClass.IndexOf("Report") >= 0 || tmpFormClass.IndexOf("Main") >= 0 || tmpFormClass.IndexOf("List") >= 0 || tmpFormClass.IndexOf("FrmReceiptSelect") >= 0)
            {
                strSearchPath = "//MainControl/ControlName[@Value ='" + e.ControlName + "']";
            }
            else
            {
                strSearchPath = "//DetailControl/ControlName[@Value ='" + e.ControlName + "']";
            }
            // The "//" path searches the whole document, so every matching ControlName node is
            // processed in document order.
            xnodelist = def.SelectNodes(strSearchPath);
            if (xnodelist != null)
            {
                XmlNode ON;
                int succeededProcessedEvent;

                for (int i = 0; i < xnodelist.Count; i++)
                {
                    ON = xnodelist.Item(i);
                    XmlElement OE;

                    foreach (XmlNode n in ON.ChildNodes)
                    {
                        // Node names are compared case-sensitively with the event name; if several
                        // children carry the same event name, each one runs in turn.
                        if (n.Name == e.EventsName)
                        {					// 找到相应的事件

                            OE = (XmlElement)n;
                            // Called without extra arguments, so oParams is an empty array and
                            // "消息" actions focus nothing afterwards.
                            succeededProcessedEvent = DealNodeEvent(OE, oc);

                            // The result is passed on even when an action stopped the list with
                            // -1.
                            this.EventProcessed(succeededProcessedEvent, OE, oc);
                        }
                    }
                }
            }
		}

        /// <summary>
        /// 返回当前明细窗体
        /// </summary>
        /// <param name="sender"></param>
        /// <returns></returns>
        public System.Windows.Forms.Form GetDetailForm(object sender)
        {
            // Returns null when the sender is not a control or its form is not a frmDetail.
            Control oc = sender as Control;
            if (oc == null)
            {
                return null;
            }
            frmDetail f = oc.FindForm() as frmDetail;            
            return f;
        }

        /// <summary>
        /// 返回当前明细窗体或树形详细窗体的交易主窗体
        /// </summary>
        /// <param name="sender"></param>
        /// <returns></returns>
        public System.Windows.Forms.Form GetMainForm(object sender)
        {
            // Resolution order: the sender's own form if it is a frmMain; otherwise, on a
            // frmDetail, the form of that detail's SourceControl, preferring frmMain over frmList;
            // null when none of these apply.
            Control oc = sender as Control;
            if (oc == null)
            {
                return null;
            }
            frmMain f = oc.FindForm() as frmMain;
            if (f != null)
            {
                return f;
            }
            frmDetail detailForm = oc.FindForm() as frmDetail;
            if(detailForm == null)
            {
                return null;
            }
            f = detailForm.SourceControl.FindForm() as frmMain;
            if (f != null)
            {
                return f;
            }

            // 树形的明细和主窗口，返回其主窗口
            frmList frmlistForm = detailForm.SourceControl.FindForm() as frmList;
            return frmlistForm;
        }

        /// <summary>
        /// 调用事件后被动事件后被调用
        /// </summary>
        /// <param name="iRet">主事件返回的值</param>
        /// <param name="el">被动事件节点</param>
        /// <param name="srcControl">出发事件控件</param>
        void EventProcessed(int iRet, XmlElement el, Control srcControl)
        {
            if (srcControl == null)
            {
                return;
            }

            // Exact type comparison: controls whose type is derived from CommandButton are not
            // included.
            if (!srcControl.GetType().Equals(typeof(CommandButton)))
            {
                return;
            }
            try
            {
                // 传回值给CommandButton
                srcControl.GetType().InvokeMember("ReturnValueFromEvent", BindingFlags.SetProperty, null, srcControl, new object[] { iRet });

            }
            catch
            { 
            }
        }
        /// <summary>
        /// 显示批号和序列号
        /// </summary>
        /// <param name="oE"></param>
        /// <param name="srcControl"></param>
        public void ShowSerialNo(XmlElement oE,Control srcControl)
        {
            // A null result (missing attributes, empty value or text that is not XML) produces a
            // warning and no lookup window.
            XmlElement OE=SerialNoData(oE,srcControl);
            if(OE==null)
            {
                Common.RetailMessageBox.ShowWarning(Resources.RES_STR_INFO_0002);
                return ;
            }
            frmSequeLookUp o=new frmSequeLookUp();		
            o.SequeData=OE;
            o.InitForm();
            o.ShowDialog();
        }

        /// <summary>
        /// 获得批号和序列号的数据
        /// </summary>
        /// <param name="oE"></param>
        /// <param name="srcControl"></param>
        /// <returns></returns>
        private XmlElement SerialNoData(XmlElement oE,Control srcControl)
        {		
            // Requires non-empty "Src" and "SrcType" attributes; the value they point to must be
            // an XML string, whose root element is returned, and anything that fails to parse
            // gives null.
            if(oE==null)
            {
                return null;
            }
            string name=Tools.GetStringAttribute(oE, "Src");
            string type=Tools.GetStringAttribute(oE,"SrcType");
            if(name=="")
            {
                return null;
            }
            if(type=="")
            {
                return null;
            }
            System.Xml.XmlDocument doc=new System.Xml.XmlDocument();
            string valueSequen=getSerialNo(name,type);
            if(valueSequen=="")
                return null;
            try
            {
                doc.LoadXml(valueSequen);
            }
            catch
            {
                return null;
            }

            return doc.DocumentElement;
        }

        /// <summary>
        /// 获得批号和序列号的适合的xml实例
        /// </summary>
        /// <param name="name">控件名称或者网格列名称</param>
        /// <param name="type">表示是控件还是网格列</param>
        /// <returns></returns>
        private string getSerialNo(string name, string type)
        {
            string returnValue;
            // "网格列" reads column `name` of the current row in the detail table of
            // InitFormClass.DGrid; any exception while reading the cell, such as a missing column,
            // gives "".
            if(type=="网格列")
            {
                ExUltraGrid ctl=InitFormClass.DGrid;
                DataSet datasourceSet=(System.Data.DataSet)ctl.DataSource;
                DataTable dt = datasourceSet.Tables[ApplicationConstraints.DetailTableName];
                DataRow iRow=GetCurrentRow(ctl.CurrentRowIndex,dt);
                try
                {
                    returnValue=GetStringColumnValue(iRow[name]);
                }
                catch
                {
                    returnValue="";
                }
            }
            else
            //控件流水号
            {
                // Any other type treats `name` as a control, optionally "control.Property":
                // "txtCard.Text" reads property Text of txtCard, while names with a leading dot or
                // more than one dot keep the whole name and use ControlValue.
                string attribName="ControlValue";	//属性名称
                string[] stringsplit=null;
                if(name.IndexOf('.')>0)
                {
                    stringsplit=name.Split(new char [] {'.'});
                    if(stringsplit.Length==2)			//内容//txt控件:cardivalues.text(*注意text区分大小写
                    {
                        name=stringsplit[0];
                        attribName=stringsplit[1];
                    }
                }
                Control ctl=FindControl(name,srcForm) ;
                if(ctl==null)
                {
                    // A control missing from srcForm yields "", which SerialNoData then treats as
                    // no data.
                    returnValue="";
                }
                else
                {
                    System.Reflection.PropertyInfo pi=GetPropertyInfo(ctl,attribName);
                    returnValue=GetPropertyValue( ctl,pi );
                }
            }
            return returnValue;
        }

        /// <summary>
        /// Focus a control
        /// </summary>
        /// <param name="oParams"></param>
        private void SelectControl(params object[] oParams)
        {
            // Only the first argument is used; disabled controls are not focused.
            if (oParams != null && oParams.Length > 0)
            {
                Control srcControl = oParams[0] as Control;
                if (srcControl.Enabled == true)
                {
                    this.controlToFocus = srcControl;     // 设置用来做焦点的控件
                    // Control.Invoke runs FocusControl() synchronously on the thread that owns the
                    // control's handle, so focus is set on the UI thread.
                    srcControl.Invoke(new SingleMethod(FocusControl));
                }
            }
        }

        private void FocusControl()
        {
            if (this.controlToFocus == null)
            {
                return;
            }

            this.controlToFocus.Focus();
        }

        /// <summary>
        /// 调用外部类的方法，对应于外部方法
        /// configNode 下的属性情况如下：
        ///     string AssemblyName：代表程序集的名字
        ///     string TypeName：程序集内的类名
        ///     string Method：方法名称
        ///     以上两者应该全路径
        /// </summary>
        /// <param name="configNode">调用外部方法所在的节点配置符合的条件</param>
        /// <param name="sourceControl">触发事件的控件</param>
        private object CallExternalMethod(XmlNode configNode, Control sourceControl)
        {
            // Reads the assemblyName, typeName and methodName attributes, loads the assembly by
            // name, and creates a new instance of the type with its parameterless constructor on
            // every call. It then calls the method with (sourceControl, ExternalMethodCallArgs
            // carrying this node and this HandleEvent). Any exception, including a missing
            // attribute, a load failure or one thrown inside the method, is logged together with
            // the node's XML, and null is returned.
            if (configNode == null)
            {
                return null;
            }

            try
            {
                string assemblyName = configNode.Attributes["assemblyName"].Value;       // 程序集名称
                string typeName = configNode.Attributes["typeName"].Value;   // 类名称
                string methodName = configNode.Attributes["methodName"].Value;    // 方法名称
                // 加载程序集及所属的类型
                System.Reflection.Assembly retailExtenAssmebly = System.Reflection.Assembly.Load(assemblyName);
                Type externalMethodType = retailExtenAssmebly.GetType(typeName);

                // 获取相应的方法信息
                MethodInfo methodInfo = externalMethodType.GetMethod(methodName);
                object externalInstance = Activator.CreateInstance(externalMethodType);
                ExternalMethodCallArgs methodCallArgs = new ExternalMethodCallArgs();
                methodCallArgs.ConfigNode = configNode;
                methodCallArgs.HandleEvent = this;
                object retValue = methodInfo.Invoke(externalInstance, new object[] { sourceControl, methodCallArgs });
                return retValue;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(string.Format(Resources.RES_STR_INFO_0003, ex.Message));
                Logger.WriteLine(configNode.OuterXml);

                return null;
            }
        }

        /// <summary>
        /// 检查调用外部方法所得的结果是否存在
        /// </summary>
        /// <param name="configNode">判断外部方法所在的节点配置符合的条件</param>
        /// <param name="sourceControl">触发事件的控件</param>
        /// <returns>如果外部类方法返回true并且内部事件没有producedError置位，那么返回true</returns>
        private bool CheckExternalMethod(XmlNode configNode, Control sourceControl)
        {
            object retValue = this.CallExternalMethod(configNode, sourceControl);

            // Convert.ToBoolean(null) is false, so a failed call counts as a failed check; a
            // string result must be "True" or "False", and other non-convertible types throw
            // InvalidCastException here.
            bool retBoolValue = System.Convert.ToBoolean(retValue);

            if (!retBoolValue)
            {
                return false;
            }

            // Once the external method returns true, the node's own children run as a nested
            // action list; if one of them returns -1, the check is false.
            int succeededProcessedEvent = this.DealNodeEvent(configNode, sourceControl, null);

            if (succeededProcessedEvent == -1)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// 检查调用外部方法所得的结果是否存在
        /// </summary>
        /// <param name="configNode">判断外部方法所在的节点配置符合的条件</param>
        /// <param name="sourceControl">触发事件的控件</param>
        /// <returns>如果外部类方法返回true并且内部事件没有producedError置位，那么返回true</returns>
        private bool CheckMethod(XmlNode configNode, Control sourceControl)
        {
            // Makes the same external call and nested action run as CheckExternalMethod, with the
            // same true/false rules.
            object retValue = this.CallExternalMethod(configNode, sourceControl);

            bool retBoolValue = System.Convert.ToBoolean(retValue);

            if (!retBoolValue)
            {
                return false;
            }

            int succeededProcessedEvent = this.DealNodeEvent(configNode, sourceControl, null);

            if (succeededProcessedEvent == -1)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// NodeEvent
        /// </summary>
        /// <param name="el"></param>
        /// <param name="srcControl"></param>
        /// <returns></returns>
        private int DealNodeEvent(XmlNode el, Control srcControl, params object[] oParams)
        {
            // Every child node is visited, including comments and text, whose names fall to the
            // default case. The return value is 1 when the whole list runs, -1 as soon as a check
            // fails, or whatever a "跳出" action returns.
            foreach (XmlNode OE in el.ChildNodes)
            {
                string iXmlName = OE.Name;
                switch (iXmlName)
                {
                    case "调用外部方法":					// 调用外部方法
                    case "调用外部函数":
                    case "ExternalCall":
                        this.CallExternalMethod(OE, srcControl);
                        break;

                    case "判断外部方法":					// 判断外部方法
                    case "判断外部函数":
                    case "ExternalCheck":
                        // The bool result is discarded, so a false result here does not stop the
                        // remaining actions.
                        this.CheckExternalMethod(OE, srcControl);
                        break;

                    case "ValidatingExpression":			// 有效性表达式
                        // A false expression shows the localized ErrorInfo text, moves focus to
                        // the control named in FocusControl, and stops the list.
                        bool expSuccessed = EvaluateExpression((XmlElement)OE, srcControl);

                        if (!expSuccessed)
                        {
                            string error = Tools.GetStringAttribute((XmlElement)OE, "ErrorInfo");
                            //error =XMLLanguageResouce 国际化资源 表里查找出来的信息
                            error = Tools.GetXMLEventInfoResourceByKey(InitFormClass.TemplateID, error, new CultureInfo(SysPara.GetString("UICultureName")));

                            Common.RetailMessageBox.ShowWarning(error);
                            this.FocusControl((XmlElement)OE);
                            return -1;
                        }
                        break;

                    case "执行函数":							// 执行函数
                    case "Call":


                        this.EexeFunctionError = "";

                        XmlNodeList nListValue2 = null;
                        // Selected from the event node el, not from OE, so every "Sql填充控件" sibling
                        // is scanned and the last one is kept for the invoked function.
                        nListValue2 = el.SelectNodes("Sql填充控件");

                        foreach (XmlNode nodeValue in nListValue2)
                        {
                            if (nodeValue != null)
                            {
                                this.nextXmlValue = nodeValue;
                            }
                        }
                        this.EexeFunction((XmlElement)OE, srcControl);

                        if (this.EexeFunctionError != "")
                        {
                            return -1;
                        }
                        break;

                    case "执行有效性检查":						// 执行有效性检查
                    case "CheckValidate":

                        this.CheckValidate((XmlElement)OE, srcControl);
                        break;

                    case "检测数量":							// 检测数量
                    case "CheckSaleAmount":

                        // For this check and the "检测…" checks below, true means the check failed
                        // and the list stops.
                        if (this.CheckSaleAmount((XmlElement)OE, srcControl) == true)
                        {
                            return -1;
                        }
                        break;

                    case "Sql操作":						// sql 操作
                    case "ExecuteSQL":

                        this.SqlOperate((XmlElement)OE, srcControl);
                        break;

                    case "Sql填充控件":					// sp 返回 xml 填充控件

                        this.FillControlBack((XmlElement)OE, srcControl);
                        break;

                    case "填充控件":						// 填充控件
                        this.FillControl((XmlElement)OE, srcControl);
                        break;

                    case "检测退货数量":							// 检测退货数量

                        if (this.CheckBackQuantity((XmlElement)OE, srcControl))
                        {
                            return -1;
                        }
                        break;

                    case "检测促销组合":					// 检测促销组合
                        if (this.CheckBackPromotion((XmlElement)OE, srcControl))
                        {
                            return -1;
                        }
                        break;

                    case "检测退货金额":						// 检测退货的价格
                        if (this.CheckBackPrice((XmlElement)OE, srcControl))
                        {
                            return -1;
                        }
                        break;

                    case "检测打印":						// 检测打印
                        if (this.CheckPrint((XmlElement)OE, srcControl))
                        {
                            return -1;
                        }
                        break;

                    case "设置明细窗体控件数据源":							// 设置明细窗体
                        //设置数据到明细窗体
                        this.SetControlDataSource(OE);
                        break;

                    case "判断分子整数":
                        if (!this.DeterminantInt((XmlElement)OE, srcControl))
                        {
                            return -1;
                        }
                        break;

                    case "判断":						// 判断
                        // For "判断", "比较", "判断SysPara" and "判断合计", a negative result stops the
                        // list.
                        if (this.CalCondition(OE, srcControl) < 0)
                        {
                            return -1;
                        }
                        break;

                    case "比较":						// 比较
                        if (this.CalCompare(OE, srcControl) < 0)
                        {
                            return -1;
                        }
                        break;

                    case "判断SysPara":						// 判断SysPara
                        if (this.CalSysParaCondition(OE, srcControl) < 0)
                        {
                            return -1;
                        }
                        break;

                    case "DataGrid返回信息":
                        // Here false is the failure result, unlike the checks above.
                        if (this.DataGridBackMessage((XmlElement)OE, srcControl) == false)
                        {
                            return -1;
                        }
                        break;

                    case "DataGrid控制":
                        this.DataGridControl((XmlElement)OE, srcControl);
                        break;

                    case "控件重新付值":
                        this.ResetFillControl((XmlElement)OE, srcControl);
                        break;

                    case "跳出":						// 跳出
                        // Ends the list at once; CalCyc's value becomes the event result and later
                        // siblings do not run.
                        return this.CalCyc(OE, srcControl, oParams);

                    case "计算":				// 计算
                        this.CalExpressionValue(OE, srcControl);
                        break;

                    case "付值":						// 付值
                        this.AssignValue(OE, srcControl);
                        break;

                    case "消息":						// 消息
                        this.ShowMsg(OE);
                        // After the message, focus moves to the control passed in oParams;
                        // DealAllEvents passes none, and the nested calls pass null, which
                        // SelectControl ignores.
                        this.SelectControl(oParams);

                        break;

                    case "判断合计"://判断合计
                        if (this.JudgeGridTotal((XmlElement)OE, srcControl) < 0)
                        {
                            return -1;
                        }
                        break;

                    // Unknown action names are skipped without a message.
                    default:										// 错误事件

                        break;
                }
            }
            return 1;
        }

        /// <summary>
        /// 将焦点设置到节点指定的控件
        /// </summary>
        /// <param name="oE">节点，FocusControl 属性为控件名称</param>
        public void FocusControl(XmlElement oE)
        {
            if (oE == null)
            {
                return;
            }

            // GetAttribute returns "" when FocusControl is missing; the search uses the current
            // srcForm.
            Control focusTarget = this.FindControl(oE.GetAttribute("FocusControl"));
            if (focusTarget != null)
            {
                this.SelectControl(new object[] { focusTarget });
            }
        }

        /// <summary>
        /// evaluate xpath expression
        /// </summary>
        /// <param name="oE">main node</param>
        /// <param name="srcControl"></param>
        /// <returns></returns>
        public bool EvaluateExpression(XmlElement oE, Control srcControl)
        {
            // Starts as true and stays true for null inputs or any exception during compiling or
            // evaluation, so a malformed expression passes validation.
            bool expSuccessed = true;

            if (oE == null || srcControl == null)
            {
                return	expSuccessed;
            }

            // 外部调用的窗体可能替换了原来的class
            // set the main form
            srcForm = srcControl.FindForm();			

            string expression = Tools.GetStringAttribute(oE, "ConditionExpression");
            // Each token matched by SysPara.MatchExpressionString is replaced by
            // ReplaceControlValueCallBack's result; for example, if "$txtQty$" returns "5", then
            // "$txtQty$ > 0" becomes "5 > 0".
            expression = SysPara.MatchExpressionString(expression, new MatchEvaluator(ReplaceControlValueCallBack));

            try
            {
                // <Root></Root>取值判断
                XPathNavigator nav = new XPathDocument(new XmlTextReader("<Root></Root>", XmlNodeType.Document, null)).CreateNavigator();
                // The custom context registers the "selsaro" prefix so that expressions may call
                // functions under it.
                CustomXslContext nsx = new CustomXslContext(new NameTable());
                nsx.AddNamespace("selsaro", "http://www.posvendor.example/retail");
                XPathExpression exp = nav.Compile(expression); //compile the expr.           
                exp.SetContext(nsx);
                // Convert.ToBoolean of the XPath result: a boolean is kept, a number is true when
                // non-zero, and a string other than "True"/"False" throws and falls back to true.
                expSuccessed = Convert.ToBoolean(nav.Evaluate(exp));
            }
            catch (Exception)
            {
                expSuccessed = true;
            }

            return expSuccessed;
        }
        /// <summary>
        /// $Control.property$  用xpath取值的回调函数
        /// </summary>
        /// <returns></returns>
        public string ReplaceControlValueCallBack(Match omatch)
        {
            // Strips the first and last characters of the match. "$txtQty.Text$" becomes
            // "txtQty.Text", which reads property Text of txtQty; without a dot the ControlValue
            // property is read.
            string expValue = omatch.Value.Substring(1, omatch.Value.Length - 2);
            int point = expValue.IndexOf(".");	// 是否前面有定义查询的类型 控件,历史单据 ，还是 sysPara 合计等等,目前只处理 控件，
            string attribName = "ControlValue"; //属性名称
            if (point >= 0)
            {
                attribName = expValue.Substring(point + 1);
                expValue = expValue.Substring(0, point);
            }

            Control ctl = FindControl(expValue);
            // A control missing from srcForm or a failed property read gives "", and the value is
            // returned trimmed.
            if (ctl == null) return "";
            object val1 = "";
            try
            {
                val1 = ctl.GetType().InvokeMember(attribName, System.Reflection.BindingFlags.GetProperty, null, ctl, null);
            }
            catch { val1 = ""; }
            return val1.ToString().Trim();
        }


        /// <summary>
        /// 调用事件
        /// </summary>
        /// <param name="el"></param>
        /// <param name="src"></param>
        private void EexeFunction(XmlElement el, Control src)
        {			
            // The Value attribute names a public instance method of this class that takes
            // (XmlElement, Control), such as ExportExcel or ItemStocksSave; an unknown name only
            // shows a warning.
            string functionName=el.GetAttribute("Value");
            Type type =this.GetType();
            MethodInfo myMethodInfo =type.GetMethod(functionName);
            if(myMethodInfo == null)
            {
                UFIDA.Retail.Common.RetailMessageBox.ShowWarning(string.Format(Resources.RES_STR_INFO_0004, functionName));
                return;
            }
            try
            {
                myMethodInfo.Invoke(this, new Object [2] {el,src});
            }
            catch(Exception ex)
            {
                // Exceptions thrown inside the method arrive wrapped in TargetInvocationException,
                // so the logged and shown text is the wrapper's message.
                Logger.WriteLine(ex.Message);
                UFIDA.Retail.Common.RetailMessageBox.ShowError(ex.Message);
            }
        }

        /// <summary>
        /// 消息框处理
        /// </summary>
        /// <param name="node"></param>
        private void ShowMsg(XmlNode node)
        {
            // The 内容 attribute holds a resource key, translated by TemplateID and UI culture.
            string info=((XmlElement)node).GetAttribute(XML_ATTRIBUTE_CONTENT);
            //TemplateID,info 去国际化资源里翻译
            info = Tools.GetXMLEventInfoResourceByKey(InitFormClass.TemplateID, info, new CultureInfo(SysPara.GetString("UICultureName")));
            string msgIcon = "Exclamation"; //return is 0;
            // GetAttribute never returns null, so a missing MessageBoxIcon gives "" and the
            // exclamation box; only "Information" shows the information box.
            if (((XmlElement)node).GetAttribute("MessageBoxIcon") != null)
            {
                msgIcon = ((XmlElement)node).GetAttribute("MessageBoxIcon");
            }
            if (msgIcon == "Information")
            {
                Common.RetailMessageBox.ShowInformation(info);
            }
            else
            {
                Common.RetailMessageBox.ShowExclamation(info);
            }
        }

        /// <summary>
        /// 根据名称找到控件
        /// </summary>
        /// <param name="ControlName">控件名称</param>
        /// <returns>返回当前窗体存在的该控件</returns>
        private Control FindControl(string ControlName)
        {
            // Searches the form currently held in srcForm, which the last event or expression set.
            Control findControl= FindControl(ControlName, srcForm);
            return findControl;
        }

        /// <summary>
        /// 根据名称找到控件
        /// </summary>
        /// <param name="ControlName">控件名称</param>
        /// <param name="FindForm">查找窗体</param>
        /// <returns>返回当前窗体存在的该控件</returns>
        public static Control FindControl(string ControlName, Form FindForm)
        {
            return HandleEventHelper.FindControl(ControlName, FindForm);
        }

        /// <summary>
        /// 主窗体上有格局之分，共有5种情况，实现会比较麻烦
        /// 应该考虑抽象出来
        /// </summary>
        /// <param name="ControlName"></param>
        /// <param name="FindForm"></param>
        /// <returns></returns>
        public static Control FindControlFromMainForm(string ControlName, Form FindForm)
        {
            // Case-insensitive search of the form's top-level controls and the direct children of
            // Panels only, two levels deep; returns the first match in Controls order, or null.
            foreach(Control oC in FindForm.Controls)
            {
                if(oC.Name.ToLower()==ControlName.ToLower())
                {
                    return oC;
                }
                else if(oC is Panel)
                {
                    foreach ( Control oC1 in oC.Controls)
                    {
                        if ( oC1.Name.ToLower() == ControlName.ToLower())
                        {
                            return oC1;
                        }
                    }
                }
            }
            return null;
        }


        /// <summary>
        /// 导出列表网格到文件
        /// </summary>
        /// <param name="no"></param>
        /// <param name="src"></param>
        public void ExportExcel(XmlElement no,Control src)
        {
            try
            {
                if (srcForm != null)
                {
                    // Calls a public ExportExcel method on the current form by reflection; forms
                    // without it, and any error, do nothing.
                    srcForm.GetType().InvokeMember("ExportExcel", BindingFlags.InvokeMethod, null, srcForm, null);
                }
            }
            catch
            {
                // do nothing 
            }
        }

        /// <summary>
        /// 导出列表网格到文件
        /// </summary>
        /// <param name="no"></param>
        /// <param name="src"></param>
        public void ExportExcelAll(XmlElement no, Control src)
        {
            try
            {
                if (srcForm != null)
                {
                    // Same as ExportExcel but calls the form's ExportExcelAll method.
                    srcForm.GetType().InvokeMember("ExportExcelAll", BindingFlags.InvokeMethod, null, srcForm, null);
                }
            }
            catch
            { 
                // do nothing
            }
        }

        /// <summary>
        /// 取控件属性类型
        /// </summary>
        /// <param name="controlSource"></param>
        /// <param name="strControlType"></param>
        /// <returns></returns>
        public static string GetControlValues(Control controlSource,string strControlType)
        {
            return HandleEventHelper.GetControlValues(controlSource,strControlType);
        }

        /// <summary>
        /// 检测退货的价格是否符合
        /// </summary>
        /// <param name="el"></param>
        /// <param name="src"></param>
        /// <returns></returns>
        private bool CheckBackPrice(XmlElement el,Control src)
        {
            // 控件
            string flotPrice=el.GetAttribute("flotPrice");
            // Each control name is paired with a "…Type" attribute that tells GetControlValues
            // which value of that control to read.
            string flotPriceType=el.GetAttribute("flotPriceType");
            string RetailVouchDetailIDType=el.GetAttribute("RetailVouchDetailIDType");
            string RetailVouchDetailID=el.GetAttribute("RetailVouchDetailID");

            string sql="";
            IDataReader  dr =null;
            double svalue=0;
            string val="";
            string vid="";
            double svalue1=0;


            Control ctl=null;
            ctl=FindControl(RetailVouchDetailID,srcForm);//零售单据子表ID
            // Without a sales detail ID the line is not a return, and the check passes (false).
            vid=Tools.GetStringColumnValue(GetControlValues(ctl,RetailVouchDetailIDType));

            if(vid!="")
            {	
                ctl=FindControl(flotPrice,srcForm);
                double p = Tools.GetDblColumnValue(GetControlValues(ctl, flotPriceType));
                // Both prices go through SysPara.FormatPrice string formatting, so they are
                // compared at the same precision.
                svalue=Tools.GetDblColumnValue(p.ToString(SysPara.FormatPrice()));//当前单据子表

                try
                {
                    // Single quotes are doubled so the ID stays inside the SQL string literal.
                    sql = string.Format("SELECT flotPrice AS Value, fchrPromotionID  from viewRetailVouchDetail Where  fchrRetailVouchDetailId='{0}'", vid.Replace("'", "''"));
                    SqlConnection conn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
                    dr=SqlAccess.ExecuteReader(conn, CommandType.Text, sql);
                    if(dr.Read())
                    {
                        val=Tools.GetStringColumnValue(dr["Value"]);//找出old单据子表对应项数据

                        string promotionID = Tools.GetStringColumnValue(dr["fchrPromotionID"]);
                    }
                }
                catch (SqlException)
                {
                    // A SqlException shows an error but returns false, so the remaining actions
                    // still run.
                    RetailMessageBox.ShowError(Resources.RES_STR_INFO_0006);
                    return false;
                }
                finally 
                {
                    // The reader is closed in finally whether or not a row was read.
                    if (dr != null && dr.IsClosed == false)
                    {
                        dr.Close();
                    }
                }

                svalue1=Tools.GetDblColumnValue(Tools.GetDblColumnValue(val).ToString(SysPara.FormatPrice()));// 比较强制转换 用该 格式化方式

                // True (stop) only when the return price exceeds the original by more than the
                // 5e-10 tolerance; for example, 12.50 against an original 12.00 gives 0.5 and
                // warns, while a lower or equal price passes.
                if((svalue-svalue1)>5e-10) 
                {
                    Common.RetailMessageBox.ShowWarning(Resources.RES_STR_INFO_0007);
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// 保存存货申报，成功后提示新生成的存货申报单号
        /// </summary>
        /// <param name="el"></param>
        /// <param name="src"></param>
        public void ItemStocksSave(XmlElement el,Control src)
        {
            // Saves the list grid's detail rows together with a one-row "Main" table built from
            // the form's value controls, then reports the new document code.
            System.Data.DataSet ds=new System.Data.DataSet();
            System.Data.DataTable dt=new System.Data.DataTable();
            System.Data.DataRow dr=null;
            Control ctl=null;
            System.Xml.XmlNodeList x=null;
            System.Xml.XmlDocument doc=new System.Xml.XmlDocument();

            dt.Clear();
            string name="";
            string val="";
            string users="";
            string msg="";
            string NewCode="";

            ExPageGrid pagegrid = InitFormClass.ListGrid as ExPageGrid;            
            if (pagegrid == null)
            {
                // Returns silently when the list grid is not an ExPageGrid; a missing DataSet,
                // detail table or detail rows shows warning 0008 instead.
                return;
            }
            ExUltraGrid dtgrid = pagegrid.DataGrid;
            
            ds = dtgrid.DataSource as System.Data.DataSet;
            if (ds == null)
            {
                RetailMessageBox.ShowWarning(Resources.RES_STR_INFO_0008);
                return;
            }
            if (!ds.Tables.Contains(ApplicationConstraints.DetailTableName))
            {
                RetailMessageBox.ShowWarning(Resources.RES_STR_INFO_0008);
                return;
            }

            if (ds.Tables[ApplicationConstraints.DetailTableName].Rows.Count <= 0)
            {
                RetailMessageBox.ShowWarning(Resources.RES_STR_INFO_0008);
                return;
            }
            if (ds.ExtendedProperties.Contains("TemplateID"))
            {
                // Clear removes every extended property, not only TemplateID, before TemplateID is
                // set to "Save_CheckSetout" for the save.
                ds.ExtendedProperties.Clear();
            }
            ds.ExtendedProperties.Add("TemplateID", "Save_CheckSetout");
            dt.TableName="Main";
            dt.Rows.Clear();

            ValueControls octls;
            octls=GetValueControls(srcForm);
            if(octls==null)
            {
                return;
            }

            // First pass adds one string column per named value control; the second pass fills a
            // single row, since columns must exist before values are assigned.
            octls.MoveFirst();
            while(octls.MoveNext())
            {
                name=octls.CurrentControl.Name;
                if(name!="")
                    dt.Columns.Add(name,typeof(string));
            }
            dr=dt.NewRow();
            octls.MoveFirst();
            while(octls.MoveNext())
            {
                name=octls.CurrentControl.Name;
                if(name!="")
                {
                    ctl=octls.CurrentControl;
                    // The ControlValue property is cast to string, so a control whose property
                    // returns another type throws InvalidCastException here.
                    val=(string)ctl.GetType().InvokeMember("ControlValue",BindingFlags.GetProperty,null,ctl,null);
                    dr[name]=val;
                }
            }
            dt.Rows.Add(dr);
            // An earlier "Main" table is removed, so each save carries only the current header
            // values.
            if(ds.Tables.Contains("Main"))
            {
                ds.Tables.Remove("Main");
            }
            
            ds.Tables.Add(dt);
            UFIDA.Retail.DataAccess.Data datas = new UFIDA.Retail.DataAccess.Data();
            // On failure Save fills msg, which is shown after warning text 0009; on success
            // `users` holds XML with the new code.
            datas.Save("<Data/>", ds, ref users, ref msg);
            if(msg!="")
            {
                Common.RetailMessageBox.ShowWarning(Resources.RES_STR_INFO_0009+msg);
                return;
            }
            else
            {
                doc.LoadXml(users);
                // The new code is the Value attribute of the first Data/fchrCode node.
                x=doc.SelectNodes("Data/fchrCode");
                XmlNode elCode=x[0];
                NewCode=Tools.GetStringAttribute((XmlElement)elCode, "Value");
                // After a successful save the detail rows are cleared and the grid reset, so the
                // same lines are not saved twice.
                ds.Tables[ApplicationConstraints.DetailTableName].Clear();
                pagegrid.Reset();
                Common.RetailMessageBox.ShowInformation(string.Format(Resources.RES_STR_INFO_0010, NewCode));
                if (src.FindForm() is frmMain)
                {
                    frmMain frm = src.FindForm() as frmMain;
                    // Marks a frmMain as unchanged so that it no longer reports unsaved edits.
                    frm.HasChanged = false;
                }
            }
        }

        #endregion




    }

}
