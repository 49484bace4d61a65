/*
 * Builds a query-condition dialog from the XML held in the Init object's dom. InitControls reads
 * the "DetailControl" element, creates each condition control through reflection, sets its
 * properties, events, size and position, and adds it to queryControlsPanel and valueControls. When
 * OK is pressed, required-field checks and XML validation expressions run first. BuildSqlString
 * then walks the controls tagged "Save" and turns their values into an XML "<Where>" fragment plus
 * a "~"-separated description. With OnlyBackSQL set the fragment is only kept in BackSQLString;
 * otherwise it is pushed into the main form's WhereAs property, ExecuteQuery is invoked and the
 * form-level Querying and Queried events fire.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using System.Reflection;
using UFIDA.Retail.Common;
using AppContext = UFIDA.Retail.Common.AppContext;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Interfaces;

namespace UFIDA.Retail.Components
{
	/// <summary>
	/// frmQuery 的摘要说明。
	/// </summary>
	[Serializable]
	public class frmQuery : Form
	{
        private System.Windows.Forms.Button btnOk;
        private System.Windows.Forms.Button btnCancel;
        private DataSet ds = new DataSet();
        private Init initForm;//载入是调用的Init信息
        /// <summary>
        /// Reset to 0 by InitControls(XmlElement) and raised to the highest row number any control
        /// reaches.
        /// </summary>
        int maxRow = 0;//查询控件最大的行数
        int maxCol = 0;//查询控件最大的列数
        /// <summary>
        /// Layout metrics in pixels: iLeft is the x of column 1, iControlWidth the width of one
        /// grid column, iControlSpace the gap between columns, iControlHeight one row; e.g. column
        /// 2 starts at (2-1)*(385+5)+30 = 420.
        /// </summary>
        private int iLeft = 30;
        private int iCboWidth = 50;
        private int iControlWidth = 385;
        private int iControlSpace = 5;
        private int iControlHeight = 25;
        /// <summary>
        /// These three are fields, not locals, so an Operator, LMark or RMark read from one
        /// control's XML carries over to every later control whose XML does not define its own.
        /// </summary>
        private string strOperator = "";
        private string strLMark = "";
        private string strRMark = "";
        /// <summary>
        /// Set to the "&lt;Where&gt;" fragment by OK in OnlyBackSQL mode, and cleared to empty by
        /// Cancel.
        /// </summary>
        string strBackSQLString = "";
        /// <summary>
        /// Empty until a button is pressed, then "OK" or "Cancel".
        /// </summary>
        string strSelectButton = "";
        /// <summary>
        /// Rewritten on each OK with the caption and text of every condition control that shows
        /// text, joined by two spaces.
        /// </summary>
        string strReadyMemo = "";

        private System.Windows.Forms.FlowLayoutPanel flowLayoutPanelCommand;
        private System.Windows.Forms.FlowLayoutPanel queryControlsPanel;
        private System.ComponentModel.Container components = null;

        /// <summary>
        /// Shared across controls like strOperator: a MultiSelect value stays in force for later
        /// controls that do not set one.
        /// </summary>
        int intMultiSelect = 1;
        /// <summary>
        /// Every created control is added here, hidden ones included.
        /// </summary>
        ValueControls valueControls = new ValueControls();
        /// <summary>
        /// Chooses what OK does: true only builds the fragment for the caller, false runs the query
        /// on the main form.
        /// </summary>
        bool boolOnlyBackSQL = false;

        /// <summary>
        /// Per-control SQL template; BuildSqlString resets it to empty before reading each control,
        /// so a control without the property never inherits the previous one.
        /// </summary>
        string strInincludedSQl = "";

        /// <summary>
        /// Raised first thing on OK, before any validation, so handlers run even when the checks
        /// then stop the query.
        /// </summary>
        public event System.EventHandler Querying;
        private string templateID;

        /// <summary>
        /// 
        /// </summary>
        public frmQuery()
        {
            //
            // Windows 窗体设计器支持所必需的
            //
            InitializeComponent();
            ApplyUIText();

            BackColor = Style.Instance.MainFormColor;
            // Replaces the caption that ApplyUIText has just set.
            this.Text = UFIDA_Retail_Components.RES_STR_INFO_0243;//查询条件
        }
        #region 属性
        /// <summary>
        /// 
        /// </summary>
        public Init InitForm
        {
            get { return initForm; }
            set { initForm = value; }
        }

        /// <summary>
        /// 
        /// </summary>
        public int ControlLeft
        {
            // Read when controls are positioned and when the hint label is placed, so a change
            // after Init does not move controls already built.
            get
            {
                return iLeft;
            }
            set
            {
                iLeft = value;
            }
        }

        /// <summary>
        /// 
        /// </summary>
        public int ComboBoxWidth
        {
            get
            {
                return iCboWidth;
            }
            set
            {
                iCboWidth = value;
            }
        }

        /// <summary>
        /// 
        /// </summary>
        public int ControlWidth
        {
            // Drives both the pixel width of each control (per Width unit) and the dialog width,
            // which frmQuery_Resize keeps at this value plus 70.
            get
            {
                return iControlWidth;
            }
            set
            {
                iControlWidth = value;
            }
        }

        /// <summary>
        /// 
        /// </summary>
        public int ControlHeight
        {
            // One row in pixels; a control's height is its Height units times this, and rows are
            // spaced by it.
            get
            {
                return iControlHeight;
            }
            set
            {
                iControlHeight = value;
            }
        }

        /// <summary>
        /// 
        /// </summary>
        public ValueControls OwnValueControls
        {
            get { return valueControls; }
        }

        /// <summary>
        /// 
        /// </summary>
        public bool OnlyBackSQL
        {
            // Must be set before OK is pressed; it also decides whether RefControl operator and
            // marks are used.
            get
            {
                return boolOnlyBackSQL;
            }
            set
            {
                boolOnlyBackSQL = value;
            }
        }

        /// <summary>
        /// 
        /// </summary>
        public string BackSQLString
        {
            // Holds "<Where>...</Where>", or empty when no condition had a value or Cancel was
            // pressed.
            get
            {
                return strBackSQLString;
            }
        }

        /// <summary>
        /// 
        /// </summary>
        public string ReadyMemo
        {
            get
            {
                return strReadyMemo;
            }
            set
            {
                strReadyMemo = value;
            }
        }

        /// <summary>
        /// 
        /// </summary>
        public string SelectButton
        {
            get
            {
                return strSelectButton;
            }
        }
        /// <summary>
        /// Entry point that builds the whole dialog; call it once before showing the form.
        /// </summary>
        public void Init(Init init, string ListMainID)
        {
            InitControls(ListMainID, init);
        }
        public string TemplateID
        {
            get
            {
                return templateID;
            }
            set
            {
                templateID = value;
            }
        }
        #endregion
        #region 控件初始化
        /// <summary>
        /// 
        /// </summary>
        /// <param name="ListMainID"></param>
        private void InitControls(string ListMainID, Init init)
        {
            // The hint label is added first, so it is always the panel's first child and the
            // condition controls follow it.
            TemplateID = ListMainID;
            initForm = init;
            Label lblHint = new Label();
            lblHint.Text = UFIDA_Retail_Components.RES_STR_INFO_0212;//以下条件将组合为“与”关系。
            lblHint.Font = new Font("宋体", 9);
            lblHint.ForeColor = Color.Blue;
            lblHint.Left = ControlLeft;
            lblHint.Top = 5;
            lblHint.AutoSize = true;
            queryControlsPanel.Controls.Add(lblHint);
            // Registers this dialog on the shared Init object; Clone calls Init again, which
            // re-points it to the new copy.
            init.sourceForm = this;
            BuildDetailForm(initForm.dom.DocumentElement);
            // Runs after all controls exist because it measures the bottom of the last visible
            // one.
            SetFormHeight();
            HandleEventHelper.InitFormEvents(this, initForm.dom.DocumentElement);
            // Runs last so preset values written here are not overwritten by InitParams defaults
            // applied while building.
            BindPrepareCondition();
        }

        private void BindPrepareCondition()
        {
            // Presets come as a Hashtable stored under "QueryCondition", keyed by control name;
            // values are applied through their string form.
            Hashtable ht = AppContext.GetData("QueryCondition") as Hashtable;
            if (ht == null)
            {
                return;
            }

            foreach (string sKey in ht.Keys)
            {
                string sValue = ht[sKey].ToString();
                // Keys with no matching control, or one that is not an IValueControl, are skipped
                // silently.
                IValueControl ivc = HandleEventHelper.FindControl(sKey, this) as IValueControl;
                if (ivc != null)
                {
                    ivc.ControlValue = sValue;
                }
            }
            // The entry is removed after use, so presets apply to one dialog only.
            AppContext.RemoveData("QueryCondition");
        }

        /// <summary>
        /// 
        /// </summary>
        /// <returns></returns>
        private void SetFormHeight()
        {
            int nHeight = 0;
            // Walks backwards from the last added child to find the lowest visible control; hidden
            // conditions were sized 0x0 and are passed over.
            for (int i = queryControlsPanel.Controls.Count - 1; i >= 0; i--)
            {
                Control control = queryControlsPanel.Controls[i];
                if (control.Height > 0 && control.Width > 0)
                {
                    nHeight = control.Bottom;
                    break;
                }
            }

            // Adds the button panel and 34 pixels for the title bar; e.g. a last bottom of 102
            // with the 42-pixel panel gives 178.
            int needHeight = nHeight + flowLayoutPanelCommand.Height + 34;//加上标题
            // The dialog only ever shrinks; if the controls need more than the designer height the
            // form keeps its size and the panel's AutoScroll shows the rest.
            if (needHeight < this.Height)
            {
                queryControlsPanel.Size = new System.Drawing.Size(queryControlsPanel.Size.Width, nHeight + 10);
                this.Height = needHeight;
            }
        }





        /// <summary>
        /// 
        /// </summary>
        /// <param name="e"></param>
        private void BuildDetailForm(XmlNode e)
        {
            // Only the first "DetailControl" child is read; without one no condition controls are
            // built.
            XmlNode xmlNode = (XmlElement)e.SelectSingleNode("DetailControl");

            if (xmlNode != null)
            {
                InitControls((XmlElement)xmlNode);
            }
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="curRoot"></param>
        private void InitControls(XmlElement curRoot)
        {
            // nrow is passed by ref to every child so visible controls take consecutive rows in
            // document order.
            this.maxRow = 0; //所有控件的最大行数
            int nrow = 0; //包含的子控件，如果行数为0，则不显示
            foreach (XmlElement xe in curRoot.ChildNodes)
            {
                InitControl(xe, ref nrow);
            }
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="Node"></param>
        /// <param name="nRow"></param>
        private void InitControl(XmlElement Node, ref int nRow)
        {
            // Any exception is logged and the rest of this element is abandoned; a control already
            // added to the panel stays there half set up.
            try
            {
                int nPosition = 0; //默认列号放在 0列上
                int nWidth = 1;  //默认宽度为1
                int nHeight = 1;  //默认高度
                string sAllowOperator = "";
                string sControlTypeName = Node.GetAttribute("ControlType");
                string AssemblyName = Node.GetAttribute("Assembly");
                // The control type comes from the element's "Assembly" and "ControlType"
                // attributes and is instantiated by the Init object.
                Control curControl = (Control)initForm.CreateControlInstance(AssemblyName, sControlTypeName);

                string sMustInput = ""; //默认非必输控件，可以选择的条件
                // Child elements are applied in document order, so a later element overrides an
                // earlier one and Event or InitParams see only properties set before them.
                foreach (XmlNode innode in Node.ChildNodes) //代表控件下一层的节点，根据节点分析不同的处理方法
                {
                    switch (innode.Name)
                    {
                        case "Crow": //查询控件不设置行号、列号，控件之间用换行分割
                            continue;
                        case "MappName": //控件映射的数据库表名在这里不需要处理
                            continue;
                        case "ValueList": //数据取值与数据库中的值映射时只有在传了数据库表名的情况下才能有效
                            continue;
                        case "Event": //定义需要响应事件
                            // Wires each listed event to initForm's shared handler.
                            SetEvents(curControl.GetType(), (XmlElement)innode, ref curControl);
                            continue;
                        case "Position": //定义(控件)列号，列号相同的时候，控件换行，自动缺省为第一列
                            // 1-based column number used by SetContionPosition.
                            nPosition = int.Parse(innode.Attributes["Value"].Value);
                            continue;
                        case "InitParams":
                            // Calls the control's public InitControl(XmlElement) method by
                            // reflection; a control without it throws and the element is
                            // abandoned.
                            curControl.GetType().InvokeMember("InitControl", BindingFlags.InvokeMethod, null, curControl, new object[] { (XmlElement)innode });
                            continue;
                        case "Width": //定义控件宽度，控件默认宽度为整列宽度
                            // Width is in grid columns and parsed as a short.
                            nWidth = short.Parse(innode.Attributes["Value"].Value);
                            continue;
                        case "Height": //定义控件高度，控件默认高度为一行的高度
                            nHeight = 1;
                            continue;
                        case "AllowOperator": //定义是否允许选择条件
                            // Only the value "1" makes the operator properties get applied after
                            // the loop.
                            sAllowOperator = innode.Attributes["Value"].Value;
                            continue;
                        case "Operator": //定义条件的缺省值
                            strOperator = innode.Attributes["Value"].Value;
                            continue;
                        case "LMark": //定义值域前的特定字符，如：“（”
                            strLMark = innode.Attributes["Value"].Value;
                            continue;
                        case "RMark": //定义值域后的特定字符，如“%”
                            strRMark = innode.Attributes["Value"].Value;
                            continue;
                        case "MultiSelect": //定义值域是否允许多选
                            intMultiSelect = int.Parse(innode.Attributes["Value"].Value);
                            continue;
                        case "MustInput": //如果是必录控件给出该控件的提示信息
                            // The raw Value text goes to the control's Mustinput property, where
                            // CheckMustinput reads "1", "0"/empty or a custom message.
                            sMustInput = Tools.GetStringAttribute((XmlElement)innode, "Value");
                            SetProperty(curControl.GetType(), "Mustinput", ref curControl, sMustInput, "s");
                            continue;
                        case "Condition":
                            bool blIsShow = true;
                            // Without a Value attribute the control stays visible; otherwise
                            // SysPara.ExecuteParamLogic decides.
                            if (innode.Attributes["Value"] != null)
                            {
                                blIsShow = SysPara.ExecuteParamLogic(innode.Attributes["Value"].Value);
                            }

                            curControl.GetType().InvokeMember("Visible", BindingFlags.SetProperty, null, curControl, new object[] { blIsShow });
                            // A hidden control gets nWidth 0, which later collapses it to 0x0 and
                            // keeps it from taking a row.
                            if (!curControl.Visible)
                                nWidth = 0;
                            // This break leaves only the switch, so the loop goes on to the next
                            // child just as continue would.
                            break;
                        default:
                            try
                            {
                                // Any other element name is taken as a property name set to its
                                // "Value" text; failures are logged and the element is skipped.
                                SetProperty(curControl.GetType(), innode.Name, ref curControl, innode.Attributes["Value"].Value, "s");
                            }
                            catch (Exception ex)
                            {
                                Logger.WriteLine(ex.Message);
                            }
                            continue;
                    }
                }

                // Normalises to "0" or "1" for the red flag only; the property already holds the
                // raw text.
                sMustInput = sMustInput == "" || sMustInput == "0" ? "0" : "1";
                queryControlsPanel.Controls.Add(curControl);
                valueControls.AddControl(curControl);
                // A hidden control still stays in the panel and valueControls, but gets no size,
                // no tab stop and no row of its own.
                if (nWidth == 0)
                {
                    //完成查询条件的初始化，并计算查询控件的长宽
                    curControl.Width = 0;
                    curControl.Height = 0;
                    curControl.TabIndex = 0;

                    curControl.TabStop = false;

                }
                else
                {
                    nRow = nRow + 1;
                }

                // Gives focus to the first visible control when it sits in column 1.
                if ((nRow == 1) && (nPosition == 1))
                {
                    curControl.Select(); //如果是第一个则设为激活
                }
                if (nWidth > 0)
                {
                    // Spans columns including the gaps between them; Width 2 gives 2*385 + 1*5 =
                    // 775 pixels.
                    curControl.Width = nWidth * iControlWidth + (nWidth - 1) * iControlSpace;
                    curControl.Height = nHeight * iControlHeight;
                }
                // Operator properties are set only when AllowOperator is "1"; failures are
                // swallowed so controls lacking those properties still load.
                switch (sAllowOperator)
                {
                    case "1":
                        try
                        {
                            SetProperty(curControl.GetType(), "Operator", ref curControl, strOperator, "s");
                            SetProperty(curControl.GetType(), "LMark", ref curControl, strLMark, "s");
                            SetProperty(curControl.GetType(), "RMark", ref curControl, strRMark, "s");
                            SetProperty(curControl.GetType(), "MultiSelect", ref curControl, intMultiSelect.ToString(), "n");
                        }
                        catch
                        {
                        }
                        break;
                }
                // A hidden control is positioned at the current row, which the next visible
                // control reuses.
                SetContionPosition(nPosition, nRow, ref curControl, curControl.GetType());
                // Must come after positioning because the flag label copies the control's Top and
                // Left.
                AddMustInputFlag(sMustInput, curControl);
                // The "Save" tag marks a condition control; BuildSqlString and CheckMustinput
                // ignore any child without it, such as the hint and flag labels.
                curControl.Tag = "Save";

                if (nRow > maxRow)
                {
                    maxRow = nRow;
                }

                if (nPosition > maxCol)
                {
                    maxCol = nPosition;
                }
            }
            catch (Exception e)
            {
                Logger.WriteLine(e.Message);
            }
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="sMustInput"></param>
        /// <param name="c"></param>
        private void AddMustInputFlag(string sMustInput, Control c)
        {
            // Only "0" or empty means optional; anything else gets a red "(*)" marker.
            if ((sMustInput == "0") || (sMustInput == ""))
            {
                return;
            }

            Label lbl = new Label();
            lbl.AutoSize = true;
            lbl.Text = "(*)";
            lbl.ForeColor = System.Drawing.Color.Red;
            queryControlsPanel.Controls.Add(lbl);

            // Named "Flag" plus the control name, sharing its Top and ending at its Left edge.
            lbl.Name = "Flag" + c.Name;
            lbl.Top = c.Top;
            lbl.Left = c.Left - lbl.Width;
        }
        /// <summary>
        /// 
        /// </summary>
        /// <param name="OwnerType"></param>
        /// <param name="EventNode"></param>
        /// <param name="c"></param>
        private void SetEvents(Type OwnerType, XmlElement EventNode, ref Control c)
        {
            // Each child's "Value" attribute names a public event on the control type; names the
            // type does not have are skipped.
            foreach (XmlElement oNode in EventNode.ChildNodes)
            {
                string sEventName = oNode.GetAttribute("Value").ToString();
                EventInfo eve = OwnerType.GetEvent(sEventName);
                if (eve != null)
                {
                    Type tAddHandlerType = eve.EventHandlerType;
                    // Binds initForm's "AllControlEventHandler" method, so its signature must fit
                    // each event's delegate type or CreateDelegate throws.
                    eve.AddEventHandler(c, Delegate.CreateDelegate(tAddHandlerType, initForm, "AllControlEventHandler"));
                }
            }
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="OwnerType"></param>
        /// <param name="PropertyName"></param>
        /// <param name="c"></param>
        /// <param name="PropertyValue"></param>
        /// <param name="DataType"></param>
        private void SetProperty(Type OwnerType, string PropertyName, ref Control c, string PropertyValue, string DataType)
        {
            Object value;
            // "n" parses an int and "d" a DateTime, case-insensitive; anything else passes the
            // string through. Parse failures propagate to the caller.
            switch (DataType.ToLower())
            {
                case "n":
                    value = int.Parse(PropertyValue);
                    break;
                case "d":
                    value = DateTime.Parse(PropertyValue);
                    break;
                default:
                    value = PropertyValue;
                    break;
            }
            OwnerType.InvokeMember(PropertyName, BindingFlags.SetProperty, null, c, new object[] { value });
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="nPosition"></param>
        /// <param name="nRow"></param>
        /// <param name="c"></param>
        /// <param name="OwnerType"></param>
        private void SetContionPosition(int nPosition, int nRow, ref Control c, Type OwnerType)
        {
            // Position 2 on row 3 gives left (2-1)*(385+5)+30 = 420 and top 27+(3-1)*25 = 77; row
            // 1 starts at 27, below the hint label placed at 5.
            int nLeft = (nPosition - 1) * (ControlWidth + iControlSpace) + ControlLeft;
            int nTop = 27 + (nRow - 1) * iControlHeight;
            OwnerType.InvokeMember("Top", BindingFlags.SetProperty, null, c, new object[] { nTop });
            // The left value goes through Convert.ToInt16, which throws above 32767.
            OwnerType.InvokeMember("Left", BindingFlags.SetProperty, null, c, new object[] { Convert.ToInt16(nLeft * 1.0) });
        }
        #endregion
        #region 事件处理
        private void AllEventHandle(object sender, gerenalEventAgrs e)
        {
        }
        #endregion

        #region 构造SQL语句
        /// <summary>
        /// 
        /// </summary>
        /// <param name="ConditionDesc"></param>
        /// <param name="ErrDesc"></param>
        /// <returns></returns>
        private string BuildSqlString(ref string ConditionDesc, ref string ErrDesc)
        {
            // Counts description entries; every third adds a line break to the output.
            int n = 0;

            string strOperatorTemp = "";
            string strLMarkTemp = "";
            string strRMarkTemp = "";
            string strSelectSQL = "";
            string strIncludedSQL = "";
            // Local that collects the memo; it is published through the ReadyMemo property at the
            // end.
            string strReadyMemo = "";
            foreach (Control item in queryControlsPanel.Controls)
            {
                if (item.Tag == null || item.Tag.ToString() != "Save")
                    continue;

                // Every "Save" control must expose ControlValue, Caption and MyText properties,
                // read here by reflection.
                string curValue = item.GetType().InvokeMember(
                    "ControlValue"
                    , BindingFlags.GetProperty
                    , null
                    , item
                    , null
                    ).ToString();

                string curCaption = item.GetType().InvokeMember(
                    "Caption"
                    , BindingFlags.GetProperty
                    , null
                    , item
                    , null
                    ).ToString();

                string curTextValue = item.GetType().InvokeMember(
                    "MyText"
                    , BindingFlags.GetProperty
                    , null
                    , item
                    , null
                    ).ToString();

                string ControlTypeName = item.GetType().Name;
                // The memo uses every control that shows text, even one whose value later turns
                // out empty and adds no condition.
                if (curTextValue != "")
                {
                    if (strReadyMemo != "")
                    {
                        strReadyMemo = strReadyMemo + "  " + curCaption + curTextValue;
                    }
                    else
                    {
                        strReadyMemo = strReadyMemo + curCaption + curTextValue;
                    }
                }

                // Only the four known control types supply an InincludedSQL template; errors
                // reading it are swallowed and leave the template empty.
                try
                {
                    strInincludedSQl = string.Empty;
                    if (item is RefControl)
                    {
                        RefControl curItem = item as RefControl;

                        // Only in OnlyBackSQL mode does a RefControl supply the operator and
                        // marks; the temps are not reset per control, so later controls reuse the
                        // last values.
                        if (boolOnlyBackSQL)
                        {
                            strOperatorTemp = curItem.Operator;
                            strLMarkTemp = curItem.LMark;
                            strRMarkTemp = curItem.RMark;
                        }
                        strInincludedSQl = curItem.InincludedSQL;
                    }
                    else if (item is ExComboBox)
                    {
                        ExComboBox curCombo = item as ExComboBox;
                        strInincludedSQl = curCombo.InincludedSQL;
                    }
                    else if (item is ExTextBox)
                    {
                        ExTextBox curTextBox = item as ExTextBox;
                        strInincludedSQl = curTextBox.InincludedSQL;
                    }
                    else if (item is ExDatePickerRang)
                    {
                        ExDatePickerRang curDatePick = item as ExDatePickerRang;
                        strInincludedSQl = curDatePick.InincludedSQL;
                    }
                }
                catch
                {
                }

                // Finds the XML Control whose Name/Value equals the control's name, then stops at
                // the first match.
                XmlNodeList ndl = initForm.dom.DocumentElement.SelectNodes("DetailControl/Control/Name");
                foreach (XmlNode nd in ndl)
                {
                    if (nd.Attributes.GetNamedItem("Value").Value == item.Name)
                    {
                        XmlNode ValueList = nd.ParentNode.SelectSingleNode("ValueList");
                        if (ValueList != null)
                        {
                            // The value is used as a child element name under ValueList; e.g.
                            // value "A" with <A Value="1"/> becomes "1".
                            XmlNode curValueNode = ValueList.SelectSingleNode(curValue);
                            if (curValueNode != null)
                                curValue = curValueNode.Attributes.GetNamedItem("Value").Value;
                        }

                        // Check boxes take their operator from the XML rather than from a
                        // RefControl.
                        if (item is ExCheckBox)
                        {
                            XmlNode oPerator = nd.ParentNode.SelectSingleNode("Operator");
                            if (oPerator != null)
                                strOperatorTemp = oPerator.Attributes.GetNamedItem("Value").Value;
                        }
                        break;
                    }
                }

                // An empty value adds nothing to the SQL or the description.
                if ((curValue == "") || (curValue == null))
                {
                    continue;
                }

                // OnlyBackSQL form: each comma-separated value becomes one clause, ORed together;
                // the null marker value becomes IS NULL.
                if (boolOnlyBackSQL)
                {
                    string strSql = "";
                    string[] strValueArr = curValue.Split(new char[] { ',' });

                    for (int i = 0; i < strValueArr.Length; i++)
                    {
                        if (strSql == "")
                        {
                            if (strValueArr[i] == ApplicationConstraints.NullValueID)
                            {
                                strSql = string.Format("({0} IS NULL)"
                                    , item.Name);
                            }
                            else
                            {
                                // Name cCode, operator "like", marks "'" and "%'" with value "a,b"
                                // give "(cCode like 'a%') OR (cCode like 'b%')"; only the value
                                // itself has its quotes doubled.
                                strSql = string.Format("({0} {1} {2}{3}{4})"
                                    , item.Name
                                    , strOperatorTemp
                                    , strLMarkTemp
                                    , EscapeSqlLiteral(strValueArr[i])
                                    , strRMarkTemp);
                            }
                        }
                        else
                        {
                            if (strValueArr[i] == ApplicationConstraints.NullValueID)
                            {
                                strSql = string.Format("{0} OR ({1} IS NULL)"
                                    , strSql
                                    , item.Name);
                            }
                            else
                            {
                                strSql = string.Format("{0} OR ({1} {2} {3}{4}{5})"
                                    , strSql
                                    , item.Name
                                    , strOperatorTemp
                                    , strLMarkTemp
                                    , EscapeSqlLiteral(strValueArr[i])
                                    , strRMarkTemp);
                            }
                        }
                    }
                    // The clauses for one control are wrapped in a Condition element appended to
                    // the fragment.
                    strSelectSQL = string.Format("{0} <Condition Value=\"({1}) \" />"
                        , strSelectSQL
                        , strSql);
                }
                else
                {
                    // A range value has the form "from{##}to"; it counts as two description
                    // entries and, with no template, yields a Node with Value and Value1.
                    if (curValue.IndexOf("{##}") >= 0)
                    {
                        n++;
                        n++;
                        if (!String.IsNullOrEmpty(curTextValue.Substring(0, curValue.IndexOf("{##}"))) && !String.IsNullOrEmpty(curValue.Substring(curTextValue.IndexOf("{##}") + 4)))
                        {
                            ConditionDesc = ConditionDesc + "~" + curCaption + curTextValue.Substring(0, curValue.IndexOf("{##}")) + UFIDA_Retail_Components.RES_STR_INFO_0338 + curValue.Substring(curTextValue.IndexOf("{##}") + 4) + ((n % 3 == 0) ? "\n" : "");
                        }
                        else if (!String.IsNullOrEmpty(curTextValue.Substring(0, curValue.IndexOf("{##}"))))
                        {
                            ConditionDesc = ConditionDesc + "~" + curCaption + UFIDA_Retail_Components.RES_STR_INFO_0339 + curTextValue.Substring(0, curValue.IndexOf("{##}")) + curValue.Substring(curTextValue.IndexOf("{##}") + 4) + ((n % 3 == 0) ? "\n" : "");
                        }
                        else if (!String.IsNullOrEmpty(curValue.Substring(curTextValue.IndexOf("{##}") + 4)))
                        {
                            ConditionDesc = ConditionDesc + "~" + curCaption + UFIDA_Retail_Components.RES_STR_INFO_0340 + curValue.Substring(curTextValue.IndexOf("{##}") + 4) + ((n % 3 == 0) ? "\n" : "");
                        }
                        
                        // The two halves are written between single quotes without escaping.
                        strSelectSQL = strSelectSQL + "<Node Name='" + item.Name + "' "
                            + "Value='" + curValue.Substring(0, curValue.IndexOf("{##}")) + "' "
                            + "Value1='" + curValue.Substring(curValue.IndexOf("{##}") + 4) + "'/>";
                    }
                    if (strInincludedSQl != "")
                    {
                        // "{0}" becomes the escaped whole value; "{0,N}" turns commas into "','",
                        // so "a,b" inside "('{0,N}')" gives "('a','b')".
                        strIncludedSQL = strInincludedSQl.Replace("{0}", EscapeSqlLiteral(curValue));
                        if (strIncludedSQL.Contains("{0,N}"))
                        {
                            strIncludedSQL = strIncludedSQL.Replace("{0,N}", EscapeSqlLiteral(curValue).Replace(",", "','"));
                            bool blIsReverse = false;
                            bool blIsInclude = false;
                            if (string.Compare(strIncludedSQL, "{fchritemtype,in}", true) > 0)
                            {
                                blIsInclude = true;
                                blIsReverse = false;
                            }
                            else if (string.Compare(strIncludedSQL, "{fchritemtype,notin}", true) > 0)
                            {
                                blIsInclude = true;
                                blIsReverse = true;
                            }
                            if (blIsInclude)
                            {
                                // For each comma-separated value, stripped of single quotes,
                                // builds "(fchrItemType like 'v%')" joined by OR, or "Not like"
                                // joined by AND when reversed.
                                StringBuilder strType = new StringBuilder();
                                string[] arrParaItemType = curValue.Split(new char[] { ',' });
                                for (int para_i = 0; para_i < arrParaItemType.Length; para_i++)
                                {
                                    if (blIsReverse)
                                        strType.AppendFormat("(fchrItemType Not like '{0}%')",
                                            EscapeSqlLiteral(arrParaItemType[para_i].Trim(new char[] { '\'' })));
                                    else
                                        strType.AppendFormat("(fchrItemType like '{0}%')",
                                            EscapeSqlLiteral(arrParaItemType[para_i].Trim(new char[] { '\'' })));
                                    if (para_i + 1 != arrParaItemType.Length)
                                    {
                                        if (blIsReverse)
                                            strType.Append(" AND ");
                                        else
                                            strType.Append(" OR ");
                                    }
                                }
                                strIncludedSQL = strIncludedSQL.Replace("{fchrItemType,in}", strType.ToString());
                            }
                        }
                        // A control with a template adds an InincludedSQL element; a range with a
                        // template emits both a Node and this.
                        strSelectSQL = string.Format("{0} <InincludedSQL Value=\"({1}) \" />", strSelectSQL, strIncludedSQL);
                        // Ranges were already described above, so only plain values are added
                        // here.
                        if (curValue.IndexOf("{##}") < 0)
                            ConditionDesc = ConditionDesc + "~" + curCaption + curTextValue;
                    }
                    else if (curValue.IndexOf("{##}") < 0)
                    {
                        n++;
                        ConditionDesc = ConditionDesc + "~" + curCaption + curTextValue;
                        strIncludedSQL = "";
                        // Plain values are written in double quotes with single quotes doubled;
                        // every third entry is followed by a line break.
                        strSelectSQL = strSelectSQL + "<Node Name='"
                            + item.Name + "' "
                            + "Value=\"" + curValue.Replace("'", "''") + "\"/>"
                            + ((n % 3 == 0) ? "\n" : "");
                    }
                }
            }

            this.ReadyMemo = strReadyMemo;
            if (ConditionDesc != "")
            {
                // Drops the leading "~" that each entry starts with.
                ConditionDesc = ConditionDesc.Substring(1);
            }

            // No condition at all gives an empty string rather than an empty Where element.
            if (strSelectSQL == "")
            {
                return "";
            }

            return "<Where>" + strSelectSQL + "</Where>";
        }

        private static string EscapeSqlLiteral(string value)
        {
            // Doubles single quotes so the value stays inside a quoted SQL literal; null passes
            // through.
            return value == null ? value : value.Replace("'", "''");
        }
        #endregion

        /// <summary>
        /// 
        /// </summary>
        /// <returns></returns>
        private bool CheckMustinput()
        {
            // Checks controls in panel order and stops at the first failure with a message.
            foreach (Control c in queryControlsPanel.Controls)
            {
                if ((c.Tag == null) || (c.Tag.ToString() != "Save"))
                {
                    continue;
                }

                string curMustinput = c.GetType().InvokeMember(
                                            "Mustinput"
                                            , BindingFlags.GetProperty
                                            , null
                                            , c
                                            , null
                                            ).ToString();
                string curCaption = c.GetType().InvokeMember(
                                            "Caption"
                                            , BindingFlags.GetProperty
                                            , null
                                            , c
                                            , null
                                            ).ToString();
                string curValue = c.GetType().InvokeMember(
                                            "ControlValue"
                                            , BindingFlags.GetProperty
                                            , null
                                            , c
                                            , null
                                            ).ToString();
                //1 必录（这个是系统默认的默念提示信息）
                //0 非必录条件
                //大于1的 必录，并且提示信息为BU定义的信息
                if ((curValue == "") || (curValue == null))
                {
                    if (curMustinput == "1")
                    {
                        // Shows the default "please select" message, with a resource string
                        // removed from the caption.
                        RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0342, curCaption.Replace(UFIDA_Retail_Components.RES_STR_INFO_0213, "")));//请选择{0}！
                        return false;
                    }
                    else if ((curMustinput != "") && (curMustinput != "1") && (curMustinput != "0"))
                    {
                        // Any other Mustinput text is shown as-is as the warning.
                        RetailMessageBox.ShowWarning(curMustinput);
                        return false;
                    }
                }
                else
                {
                    if (c is ExDatePickerRang)
                    {
                        if (curValue.IndexOf("{##}") >= 0)
                        {
                            // Both halves are converted with Convert.ToDateTime, which throws on
                            // text it cannot parse; a start later than the end is rejected.
                            if (Convert.ToDateTime(curValue.Substring(0, curValue.IndexOf("{##}"))) > Convert.ToDateTime(curValue.Substring(curValue.IndexOf("{##}") + 4)))
                            {
                                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0246);
                                return false;
                            }
                        }
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #region Windows 窗体设计器生成的代码
        /// <summary>
        /// 设计器支持所需的方法 - 不要使用代码编辑器修改
        /// 此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmQuery));
            this.btnOk = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.flowLayoutPanelCommand = new System.Windows.Forms.FlowLayoutPanel();
            this.queryControlsPanel = new System.Windows.Forms.FlowLayoutPanel();
            this.flowLayoutPanelCommand.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnOk
            // 
            this.btnOk.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnOk.Image = ((System.Drawing.Image)(resources.GetObject("btnOk.Image")));
            this.btnOk.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnOk.Location = new System.Drawing.Point(187, 3);
            this.btnOk.Name = "btnOk";
            this.btnOk.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnOk.Size = new System.Drawing.Size(100, 28);
            this.btnOk.TabIndex = 0;
            this.btnOk.Text = "确定(&O)";
            this.btnOk.TextAlign = System.Drawing.ContentAlignment.BottomRight;
            this.btnOk.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnOk.Click += new System.EventHandler(this.btnOk_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnCancel.Image = ((System.Drawing.Image)(resources.GetObject("btnCancel.Image")));
            this.btnCancel.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnCancel.Location = new System.Drawing.Point(293, 3);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnCancel.Size = new System.Drawing.Size(100, 28);
            this.btnCancel.TabIndex = 1;
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.TextAlign = System.Drawing.ContentAlignment.BottomRight;
            this.btnCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // flowLayoutPanelCommand
            // 
            this.flowLayoutPanelCommand.Controls.Add(this.btnCancel);
            this.flowLayoutPanelCommand.Controls.Add(this.btnOk);
            this.flowLayoutPanelCommand.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.flowLayoutPanelCommand.Location = new System.Drawing.Point(0, 285);
            this.flowLayoutPanelCommand.Name = "flowLayoutPanelCommand";
            this.flowLayoutPanelCommand.Padding = new System.Windows.Forms.Padding(0, 0, 20, 0);
            this.flowLayoutPanelCommand.RightToLeft = System.Windows.Forms.RightToLeft.Yes;
            this.flowLayoutPanelCommand.Size = new System.Drawing.Size(416, 42);
            this.flowLayoutPanelCommand.TabIndex = 3;
            // 
            // queryControlsPanel
            // 
            this.queryControlsPanel.AutoScroll = true;
            this.queryControlsPanel.Dock = System.Windows.Forms.DockStyle.Top;
            this.queryControlsPanel.Location = new System.Drawing.Point(0, 0);
            this.queryControlsPanel.Name = "queryControlsPanel";
            this.queryControlsPanel.Size = new System.Drawing.Size(416, 282);
            this.queryControlsPanel.TabIndex = 4;
            // 
            // frmQuery
            // 
            this.VerticalScroll.Enabled = true;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(416, 327);
            this.Controls.Add(this.queryControlsPanel);
            this.Controls.Add(this.flowLayoutPanelCommand);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmQuery";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "frmQuery";
            this.Resize += new System.EventHandler(this.frmQuery_Resize);
            this.flowLayoutPanelCommand.ResumeLayout(false);
            this.ResumeLayout(false);
        }
        #endregion

        /// <summary>
        /// 
        /// </summary>
        /// <param name="sender"></param>
        /// <returns></returns>
        private bool ValidatingControls(Object sender)
        {
            //界面必录校验：Events/DetailControl/OnQuerying/ValidatingExpression

            HandleEvent curHandlerEvent = new HandleEvent(initForm);

            // Each ValidatingExpression under Events/DetailControl/OnQuerying is evaluated against
            // the sender; none at all passes.
            XmlNodeList nlValidatingEvents = initForm.dom.DocumentElement.SelectNodes("Events/DetailControl/OnQuerying/ValidatingExpression");
            foreach (XmlNode nd in nlValidatingEvents)
            {
                // On the first failing expression, focuses the control it names, shows its
                // ErrorInfo and returns false.
                if (!curHandlerEvent.EvaluateExpression((XmlElement)nd, (Control)sender))
                {
                    string strErrorInfo = Tools.GetStringAttribute((XmlElement)nd, "ErrorInfo");
                    curHandlerEvent.FocusControl((XmlElement)nd);
                    RetailMessageBox.ShowExclamation(strErrorInfo);
                    return false;
                }
            }

            return true;
        }

        #region Event
        /// <summary>
        /// 
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void frmQuery_Resize(object sender, System.EventArgs e)
        {
            //重置查询窗口的宽度
            this.Width = iControlWidth + 70;

            // Keeps the gap between the buttons while centring them; at width 455 with 100-pixel
            // buttons and a gap of 6, OK moves to 124 and Cancel to 230.
            int oldMargin = this.btnCancel.Left - this.btnOk.Left - this.btnOk.Width;
            this.btnOk.Left = (this.Width - this.btnOk.Width - this.btnCancel.Width - oldMargin) / 2;
            this.btnCancel.Left = this.btnOk.Left + this.btnOk.Width + oldMargin;

        }

        /// <summary>
        /// 取消，添加返回点击的状态
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
            this.strSelectButton = "Cancel";
            // Clears any fragment from an earlier OK so the caller sees no condition.
            this.strBackSQLString = "";
            this.Close();
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnOk_Click(object sender, System.EventArgs e)
        {
            // Raised before validation, so listeners run even if the query is then refused.
            OnQuerying();

            // before query，check control's data
            // 1)must input
            if (!CheckMustinput())
            {
                return;
            }

            //2)界面扩展必录校验

            if (!ValidatingControls(sender))
                return;

            string ConditionDesc = "", strErr = "";

            //bulid The Where String
            string strWhereStr = BuildSqlString(ref ConditionDesc, ref strErr);

            if (strErr != "")
            {
                RetailMessageBox.ShowError(strErr);
                return;
            }

            // In OnlyBackSQL mode the caller reads BackSQLString; nothing is queried here.
            if (boolOnlyBackSQL)
            {
                strBackSQLString = strWhereStr;
            }
            else
            {
                ListConditionString(ConditionDesc);

                // A paged grid is sent back to page 1 with its selection cleared so the new filter
                // starts fresh.
                ExPageGrid refControl = null;
                if (initForm.ListGrid is ExPageGrid)
                {
                    refControl = initForm.ListGrid as ExPageGrid;
                    if (refControl != null)
                    {
                        refControl.CurrentPage = 1;
                        refControl.PageNum = 1;
                        refControl.ClearSelectedDatas();
                    }
                }
                System.Type propertyType = initForm.MainForm.GetType();
                try
                {
                    // PageIndex is optional on the main form; failure to set it is ignored.
                    propertyType.InvokeMember(
                        "PageIndex"
                        , BindingFlags.SetProperty
                        , null
                        , initForm.MainForm
                        , new object[] { 1 }
                        );
                }
                catch
                {
                }
                // WhereAs is set before the Querying form event so its handlers see the new
                // filter; this call is not guarded and must exist.
                propertyType.InvokeMember(
                            "WhereAs"
                            , BindingFlags.SetProperty
                            , null
                            , initForm.MainForm
                            , new object[] { strWhereStr }
                            );

                HandleEventHelper.FireFormEvent(this, initForm.dom, "Querying"); //响应母窗体Querying事件

                // The query runs between the Querying and Queried form events.
                propertyType.InvokeMember(
                                "ExecuteQuery"
                                , BindingFlags.InvokeMethod
                                , null
                                , initForm.MainForm
                                , null
                                );

                HandleEventHelper.FireFormEvent(this, initForm.dom, "Queried"); //响应母窗体Queried事件
            }

            this.strSelectButton = "OK";
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        /// <summary>
        /// 
        /// </summary>
        private void OnQuerying()
        {
            if (Querying != null)
            {
                Querying(this, EventArgs.Empty);
            }
        }
        #endregion

        /// <summary>
        /// 
        /// </summary>
        /// <param name="ConditionDesc"></param>
        private void ListConditionString(string ConditionDesc)
        {
            ListBox listBox = null;
            try
            {
                // Looks for an ExListBox named "lblWhere" on the main form; if it is missing or of
                // another type, nothing is shown.
                listBox = ((ExListBox)FindControl("lblWhere")).ListBox;
            }
            catch
            {
                listBox = null;
            }

            if (listBox == null)
            {
                return;
            }

            listBox.Items.Clear();

            if (ConditionDesc != null && ConditionDesc.Length > 0)
            {
                // Each "~"-separated entry becomes one list item.
                string[] arrConditionString = ConditionDesc.Split(new char[] { '~' });
                if (arrConditionString.Length > 0)
                {
                    int colWidth = 0;
                    if (arrConditionString.Length > 0)
                    {
                        listBox.ForeColor = Color.FromArgb(33, 108, 175);
                    }
                    else
                    {
                        listBox.ForeColor = Color.FromArgb(153, 153, 153);
                    }

                    Graphics g = listBox.CreateGraphics();
                    listBox.BeginUpdate();
                    foreach (string s in arrConditionString)
                    {
                        // The column width grows to the widest entry plus 10 pixels.
                        int tempWidth = Convert.ToInt32(g.MeasureString(s, listBox.Font).Width) + 10;

                        colWidth = tempWidth >= colWidth ? tempWidth : colWidth;
                        listBox.ColumnWidth = colWidth;
                        listBox.Items.Add(s);
                    }
                    listBox.EndUpdate();
                    if (listBox.Visible == false)
                    {
                        listBox.Visible = true;
                    }
                    return;
                }
            }

            // With no conditions, a single placeholder prompt is shown instead.
            listBox.Items.Add(UFIDA_Retail_Components.RES_STR_INFO_0358);//请输入查询条件
            if (listBox.Visible == false)
            {
                listBox.Visible = true;
            }
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="ControlName"></param>
        /// <returns></returns>
        private Control FindControl(string ControlName)
        {
            // Searches only the main form's direct children, not nested containers, and returns
            // the first match or null.
            foreach (Control c in initForm.MainForm.Controls)
            {
                if (c.Name == ControlName)
                {
                    return c;
                }
            }
            return null;
        }

        public frmQuery Clone()
        {
            try
            {
                // Builds a fresh dialog from the same Init and template ID, so the same XML gives
                // the same control order.
                frmQuery borthForm = new frmQuery();
                borthForm.Init(this.InitForm, this.TemplateID);
                for (int i = 0; i < this.queryControlsPanel.Controls.Count; i++)
                {
                    if (this.queryControlsPanel.Controls[i] is IQueryControl)
                    {
                        IQueryControl qc = this.queryControlsPanel.Controls[i] as IQueryControl;
                        IQueryControl aqc = null;
                        // Matches controls by panel index first and falls back to a name lookup,
                        // then copies QueryValue across.
                        if (borthForm.queryControlsPanel.Controls[i].Name == this.queryControlsPanel.Controls[i].Name)
                        {
                            aqc = borthForm.queryControlsPanel.Controls[i] as IQueryControl;
                        }
                        else
                        {
                            aqc = borthForm.queryControlsPanel.Controls.Find(this.queryControlsPanel.Controls[i].Name, false)[0] as IQueryControl;
                        }
                        aqc.QueryValue = qc.QueryValue;
                    }
                }
                return borthForm;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                // Any failure, such as a name with no match in the copy, is logged and gives null.
                return null;
            }
        }

        #region ApplyUIText
        private void CustomApplyUIText()
        {
        }

        private void ApplyUIText()
        {
            // The constructor later replaces the caption set here with another resource string.
            this.btnOk.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmQuery_btnOk_Text;
            this.btnCancel.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmQuery_btnCancel_Text;
            this.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmQuery_Text;
        }
        #endregion
    }
}
