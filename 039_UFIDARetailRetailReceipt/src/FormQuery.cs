/*
 * Builds a query dialog at runtime from the DetailControl element of an XML template and, on OK,
 * turns the entered values into an XML "<Where>" fragment. Each child element becomes a control
 * created by reflection from an assembly and type id. Child elements of that element set its
 * properties, events and grid position, and every built control gets the Tag "Save" so later
 * passes can find it among the form's controls. Init must run before the dialog is shown: the
 * template overload sets initForm, which the OK path reads for the template XML, validation rules
 * and main form. On OK the fragment is either kept in BackSQLString (OnlyBackSQL) or pushed into
 * the main form through reflected WhereAs and ExecuteQuery.
 */
using System;
using System.Collections;
using System.Data;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using System.Reflection;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Components;
using UFIDA.Retail.Common;
using UFIDA.Retail.Interfaces;
using AppContext = UFIDA.Retail.Common.AppContext;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 查询对话框
    /// </summary>
    [Serializable]
    public class FormQuery : Form
    {
        #region FormQuery

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Button btnOk;
        private System.Windows.Forms.Button btnCancel;
        /// <summary>
        /// Supplies the template through its dom and the target window through MainForm. SetEvents
        /// binds control events to this object's AllControlEventHandler, so it must be assigned
        /// before controls are built.
        /// </summary>
        private UFIDA.Retail.Components.Init initForm;

        #region variable and property
        private System.Data.DataSet ds = new System.Data.DataSet();
        /// <summary>
        /// 控件离Panel的左边距离
        /// 30
        /// </summary>
        private int iLeft = 30;
        /// <summary>
        /// ComboBox的默认宽度
        /// 50
        /// </summary>
        private int iCboWidth = 50;//50
        /// <summary>
        /// 用户习惯的输入区域的长度
        /// 350
        /// </summary>
        private int iControlWidth = 350;

        /// <summary>
        /// 各控制间的距离
        /// 5
        /// </summary>
        private int iControlSpace = 5;

        /// <summary>
        /// 控件默认的高度
        /// 25
        /// </summary>
        private int iControlHeight = 25;


        /// <summary>
        /// Largest row counter and largest Position value reached while building; InitControls
        /// resets maxRow for each build.
        /// </summary>
        private int maxRow;
        private int maxCol;
        /// <summary>
        /// Shared by every control built in one pass. A value read from one control's element stays
        /// for the next control unless that control's template overwrites it. The values are pushed
        /// into a control only when its AllowOperator is "1".
        /// </summary>
        private string strOperator = "";
        private string strLMark = "";
        private string strRMark = "";
        /// <summary>
        /// Set only by OK in OnlyBackSQL mode and cleared to empty by Cancel; it stays null if
        /// neither ran.
        /// </summary>
        private string strBackSQLString;
        private int intMultiSelect = 0;

        /// <summary>
        /// Becomes "OK" or "Cancel" when the dialog closes; it is empty until then.
        /// </summary>
        private string strSelectButton = "";
        /// <summary>
        /// Receives every control added by InitControl, including hidden ones, and is exposed
        /// through OwnValueControls.
        /// </summary>
        private ValueControls valueControls = new ValueControls();
        /// <summary>
        /// Holds an SQL template taken from a RefControl or ExComboBox during BuildSqlString. Its
        /// "{0}" placeholder is replaced with the control's value.
        /// </summary>
        private string strInincludedSQl = "";

        /// <summary>
        /// Selects between returning the fragment to the caller and running the query on the main
        /// form. It must be set before OK is clicked.
        /// </summary>
        private bool boolOnlyBackSQL = false;
        #endregion
        private System.Windows.Forms.FlowLayoutPanel flowLayoutPanelCommand;

        /// <summary>
        /// Raised first thing on OK, before any checks, so subscribers can still change control
        /// values that are then validated.
        /// </summary>
        public event EventHandler Querying;

        /// <summary>
        /// 必须通过父窗体来初始化
        /// </summary>
        public FormQuery()
        {
            // Must run before ApplyUIText, which writes into the buttons this call creates.
            InitializeComponent();
            ApplyUIText();
            this.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0021;
        }

        public UFIDA.Retail.Components.Init InitForm
        {
            get { return initForm; }
            set { initForm = value; }
        }

        /// <summary>
        /// 控件的最左边
        /// </summary>
        public int ControlLeft
        {
            // Read only while controls are being positioned. Changing it after Init does not move
            // controls that are already built.
            get { return iLeft; }
            set { iLeft = value; }
        }



        /// <summary>
        /// 下拉框的宽度
        /// </summary>
        public int ComboBoxWidth
        {
            get { return iCboWidth; }
            set { iCboWidth = value; }
        }

        /// <summary>
        /// 输入框的宽度
        /// </summary>
        public int ControlWidth
        {
            // Also fixes the form width in frmQuery_Resize, which adds 70 to it.
            get { return iControlWidth; }
            set { iControlWidth = value; }
        }

        /// <summary>
        /// 输入框的高度
        /// </summary>
        public int ControlHeight
        {
            // Multiplies a control's row span. SetContionPosition also uses the same field as the
            // vertical step between rows.
            get { return iControlHeight; }
            set { iControlHeight = value; }
        }
        public ValueControls OwnValueControls
        {
            get
            {
                // Returns the live collection that InitControl fills.
                return valueControls;
            }
        }

        /// <summary>
        /// 仅仅返回后台SQL
        /// </summary>
        public bool OnlyBackSQL
        {
            // Read both in BuildSqlString, which chooses the OR-expression format, and in
            // btnOk_Click.
            get { return boolOnlyBackSQL; }
            set { boolOnlyBackSQL = value; }
        }

        public string BackSQLString
        {
            get { return strBackSQLString; }
        }

        #endregion

        /// <summary>
        /// 所按下的按钮
        /// </summary>
        public string SelectButton
        {
            get { return strSelectButton; }
        }

        #region Init
        /// <summary>
        /// 通过加载XML文件进行初始化.
        /// </summary>
        /// <param name="fileName"></param>
        public void Init(string fileName)
        {
            // This path neither sets initForm nor TemplateID, nor wires template form events.
            XmlDocument XMLDoc = new XmlDocument();

            XMLDoc.Load(fileName);
            // Sizing and preset values need the controls to exist, so the build comes first.
            BuildDetailForm(XMLDoc.DocumentElement);

            SetFormHeight();
            BindPrepareCondition();
        }

        /// <summary>
        /// 对 FormQuery 的用户控件进行初始化
        /// </summary>
        /// <param name="init">InitForm类的实例</param>
        /// <param name="ListMainID">模板名</param>
        public void Init(UFIDA.Retail.Components.Init init, string ListMainID)
        {
            // All work happens in the private overload, which also records the template id and
            // Init instance.
            InitControls(ListMainID, init);
        }

        private string templateID;

        /// <summary>
        /// 相应XML定义的ID(完整XML的ID属性).
        /// </summary>
        public string TemplateID
        {
            get { return templateID; }
            set { templateID = value; }
        }

        /// <summary>
        /// 实际初始化
        /// </summary>
        /// <param name="ListMainID"></param>
        private void InitControls(string ListMainID, UFIDA.Retail.Components.Init init)
        {
            TemplateID = ListMainID;
            initForm = init;
            // A caption label at the top of the form; it has no Tag, so the query passes skip it.
            // Built controls start at y = 27, below it.
            Label lb = new Label();
            lb.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0022;
            lb.Font = new Font("宋体", 9);
            lb.ForeColor = System.Drawing.Color.Blue;
            lb.Left = ControlLeft;
            lb.Top = 5;
            lb.AutoSize = true;
            this.Controls.Add(lb);

            // The form registers itself as the Init instance's source form before any control or
            // event is created from the template.
            init.sourceForm = this;
            BuildDetailForm(initForm.dom.DocumentElement);
            // SetFormHeight reads the most recently added visible control, so it must follow the
            // build.
            SetFormHeight();
            HandleEventHelper.InitFormEvents(this, initForm.dom.DocumentElement);

            // Runs last so preset values land in controls that already exist.
            BindPrepareCondition();
        }

        private void BindPrepareCondition()
        {
            /*
                向该查询窗体传递一组HashTable数据, 以便将指定的控件定位在相应的查询条件.			
            */

            Hashtable hashQ = AppContext.GetData("QueryCondition") as Hashtable;
            if (hashQ == null)
            {
                return;
            }

            string strValue;
            IValueControl ivc;

            foreach (string strName in hashQ.Keys)
            {
                strValue = hashQ[strName].ToString();

                ivc = HandleEventHelper.FindControl(strName, this) as IValueControl;
                if (ivc != null)
                {
                    ivc.ControlValue = strValue;//IControlValue接口
                }       
            }

            // Removed after use so the preset is applied only once; this is reached only when the
            // hashtable existed.
            AppContext.RemoveData("QueryCondition");//清空
        }
        /// <summary>
        /// 根据控件数量设置窗口的高度
        /// </summary>
        private void SetFormHeight()
        {
            int p_BottomValueMax = 0;
            // Walks from the most recently added control backward and stops at the first with a
            // non-zero size. Hidden controls shrunk to 0x0 are passed over. The button panel,
            // added first in InitializeComponent, is reached last.
            for (int i = this.Controls.Count - 1; i >= 0; i--)
            {
                Control ctl = this.Controls[i];
                if (ctl.Height > 0 && ctl.Width > 0)
                {
                    p_BottomValueMax = ctl.Bottom;
                    break;
                }
            }
            // Example: a last visible control with Bottom 102 and a 42-pixel button panel give 102
            // + 42 + 30 = 174.
            this.Height = p_BottomValueMax + flowLayoutPanelCommand.Height + 30;
        }

        #endregion

        private void BuildDetailForm(System.Xml.XmlNode curNode)
        {
            // Only the DetailControl child is read. Without it no input controls are built and the
            // form holds just the label and buttons.
            XmlNode curRoot = (XmlElement)curNode.SelectSingleNode("DetailControl");
            if (curRoot != null)
            {
                InitControls((XmlElement)curRoot);
            }
        }

        private void InitControls(XmlElement curRoot)
        {
            maxRow = 0;
            // Counts visible controls, one row each. Hidden controls do not advance it, so the
            // next visible control takes the same row.
            int nRow = 0;
            foreach (XmlElement Node in curRoot.ChildNodes)
            {
                InitControl(Node, ref nRow);
            }
        }

        private void InitControl(XmlElement Node, ref int nRow)
        {
            try
            {
                // Defaults: column 0, one grid cell wide, one row high.
                int nPosition = 0;
                int nWidth = 1;
                int nHeight = 1;
                string IsAlterOperator = "";

                string ControlID = Node.GetAttribute("ControlType");
                string AssemblyID = Node.GetAttribute("Assembly");
                // CreateControlInstance returns null when the assembly or type cannot be resolved.
                System.Windows.Forms.Control c = CreateControlInstance(AssemblyID, ControlID);//实例化了控件

                string sMustInput = "";

                int i = 0;
                bool Flag;
                // Child elements are applied in document order, so a later element can override an
                // earlier one. For example, a Width after a false Condition makes the control
                // non-zero in width again.
                foreach (XmlNode node in Node.ChildNodes)
                {
                    switch (node.Name)
                    {
                        // These names are skipped here; ValueList is read again in BuildSqlString
                        // to map values.
                        case "Crow": break;
                        case "MappName": break;
                        case "ValueList": break;
                        case "Event"://控件事件
                            SetEvents(c.GetType(), (XmlElement)node, ref c);
                            break;
                        case "Position":
                            // A non-numeric value throws into the outer catch before the control
                            // is added, so the whole element is dropped.
                            nPosition = int.Parse(node.Attributes["Value"].Value);
                            break;
                        case "InitParams":
                            // Calls the control's own public InitControl method with the
                            // InitParams element.
                            c.GetType().InvokeMember("InitControl", BindingFlags.InvokeMethod, null, c, new object[] { (XmlElement)node });
                            break;
                        case "Width":
                            // Width counts grid cells, not pixels; see the width formula below.
                            nWidth = System.Int16.Parse(node.Attributes["Value"].Value);
                            break;
                        case "Height":
                            nHeight = 1;
                            break;
                        case "AllowOperator"://允许修改
                            IsAlterOperator = node.Attributes["Value"].Value;
                            break;
                        case "Operator":
                            strOperator = node.Attributes["Value"].Value;
                            break;
                        case "LMark":
                            strLMark = node.Attributes["Value"].Value;
                            break;
                        case "RMark":
                            strRMark = node.Attributes["Value"].Value;
                            break;
                        case "MultiSelect":
                            intMultiSelect = int.Parse(node.Attributes["Value"].Value);
                            break;
                        case "MustInput":
                            sMustInput = Tools.GetStringAttribute((XmlElement)node, "Value");
                            // Stored on the control as Mustinput so CheckMustinput can read it
                            // back through reflection.
                            SetProperty(c.GetType(), "Mustinput", ref c, sMustInput, "s");
                            break;
                        case "Condition":
                            // SysPara evaluates the expression. A false result hides the control
                            // and zeroes its cell width.
                            Flag = SysPara.ExecuteParamLogic(node.Attributes["Value"].Value);
                            //以后的过程应根据这个条件来确定尺寸
                            c.GetType().InvokeMember("Visible", System.Reflection.BindingFlags.SetProperty, null, c, new object[] { Flag });
                            if (!c.Visible)
                                nWidth = 0;
                            break;
                        default:
                            try
                            {
                                // Any other element name is taken as a string property of the
                                // control. A failure is only logged, so one bad property does not
                                // drop the control.
                                SetProperty(c.GetType(), node.Name, ref c, node.Attributes["Value"].Value, "s");
                            }
                            catch (System.Exception ex)
                            {
                                Logger.WriteLine(ex.ToString());
                            }
                            break;
                    }
                    i++;
                }
                // Any value other than empty or "0" becomes "1".
                sMustInput = sMustInput == "" || sMustInput == "0" ? "0" : "1";
                // Added before sizing and positioning; being the newest visible child is what
                // SetFormHeight relies on.
                this.Controls.Add(c);
                valueControls.AddControl(c);
                // A hidden control is collapsed to 0x0 and removed from tab order, and the row
                // counter is not advanced.
                if (nWidth == 0)
                {
                    c.Width = 0;
                    c.Height = 0;
                    c.TabIndex = 0;
                    c.TabStop = false;
                }
                else
                {
                    nRow++;
                }
                // Gives focus to the control in the first row when its Position is 1.
                if (nRow == 1 && nPosition == 1)
                    c.Select();

                if (nWidth > 0)
                {
                    // Example: Width 2 with a 350 field and a 5 gap gives 2 * 350 + 1 * 5 = 705
                    // pixels; the height is rows times 25.
                    c.Width = nWidth * iControlWidth + (nWidth - 1) * iControlSpace;
                    c.Height = nHeight * iControlHeight;
                }

                // Copies the shared operator settings into the control. MultiSelect is passed as
                // "n" so it is set as an int. Controls without these properties are silently
                // skipped.
                if (IsAlterOperator == "1")
                {//IsAlterOperator
                    try
                    {
                        SetProperty(c.GetType(), "Operator", ref c, strOperator, "s");
                        SetProperty(c.GetType(), "LMark", ref c, strLMark, "s");
                        SetProperty(c.GetType(), "RMark", ref c, strRMark, "s");
                        SetProperty(c.GetType(), "MultiSelect", ref c, intMultiSelect.ToString(), "n");
                    }
                    catch { }
                }
                SetContionPosition(nPosition, nRow, ref c, c.GetType());
                // Runs after positioning because the red marker is placed from the control's Top
                // and Left.
                AddMustInputFlag(sMustInput, c);
                // The "Save" tag is what BuildSqlString and CheckMustinput select on; the labels
                // and button panel carry no tag.
                c.Tag = "Save";

                if (nRow > maxRow)
                    maxRow = nRow;
                if (nPosition > maxCol)
                    maxCol = nPosition;

            }
            catch (System.Exception ex)
            {
                // Anything added before the exception, such as the control itself, stays on the
                // form.
                Logger.WriteLine(ex.ToString());
            }
        }

        /// <summary>
        /// 控件实例化
        /// </summary>
        /// <param name="AssemblyID"></param>
        /// <param name="ControlID"></param>
        /// <returns></returns>
        private Control CreateControlInstance(string AssemblyID, string ControlID)
        {
            Control c = null;
            try
            {
                // UserAssemblys maps the assembly id to an Assembly and the control id to a type
                // name. Any failure in the lookup or construction yields null.
                Assembly current = UserAssemblys.GetAssembly(AssemblyID);
                string strTypeName = UserAssemblys.GetControlType(ControlID);
                Type controlType = current.GetType(strTypeName);
                c = (Control)Activator.CreateInstance(controlType);
            }
            catch
            {
                c = null;
            }
            return c;
        }

        /// <summary>
        /// 必输字段标志
        /// </summary>
        /// <param name="sMustInput"></param>
        /// <param name="c"></param>
        private void AddMustInputFlag(string sMustInput, Control c)
        {
            // Only "1" reaches here after the normalization in InitControl.
            if (sMustInput == "0" || sMustInput == "")
                return;
            System.Windows.Forms.Label lblMark = new Label();
            lblMark.AutoSize = true;
            lblMark.Text = "(*)";
            lblMark.ForeColor = Color.Red;
            this.Controls.Add(lblMark);
            lblMark.Name = "Flag" + c.Name;
            lblMark.Top = c.Top;
            // Places the auto-sized "(*)" label flush against the control's left edge at the same
            // top. Its name is "Flag" plus the control's name.
            lblMark.Left = c.Left - lblMark.Width;
        }

        /// <summary>
        /// 按钮的事件注册
        /// </summary>
        /// <param name="OwnerType"></param>
        /// <param name="EventNode"></param>
        /// <param name="c"></param>
        private void SetEvents(Type OwnerType, XmlElement EventNode, ref Control c)
        {
            foreach (XmlElement Event in EventNode.ChildNodes)
            {
                // Each child names a public event of the control type through its Value attribute.
                // Names the type does not declare are skipped.
                string EventName = Event.GetAttribute("Value").ToString();
                EventInfo MyEvent = OwnerType.GetEvent(EventName);

                if (MyEvent == null)
                    continue;

                Type tMyEventHandlerType = MyEvent.EventHandlerType;
                //注册事件

                MyEvent.AddEventHandler(c, Delegate.CreateDelegate(tMyEventHandlerType, initForm, "AllControlEventHandler"));
            }
        }

        /// <summary>
        /// 按钮设置属性
        /// </summary>
        /// <param name="OwnerType"></param>
        /// <param name="PropertyName"></param>
        /// <param name="c"></param>
        /// <param name="PropertyValue"></param>
        /// <param name="DataType"></param>
        private void SetProperty(Type OwnerType, string PropertyName, ref Control c, string PropertyValue, string DataType)
        {
            object ReValue;
            // "n" parses an int, "d" a DateTime, and anything else is passed as a string; the type
            // code is case-insensitive. Parse errors propagate to the caller.
            switch (DataType.ToLower())
            {
                case "n":
                    ReValue = int.Parse(PropertyValue);
                    break;
                case "d":
                    ReValue = DateTime.Parse(PropertyValue);
                    break;
                default:
                    ReValue = PropertyValue;
                    break;
            }
            OwnerType.InvokeMember(PropertyName, BindingFlags.SetProperty, null, c, new object[] { ReValue });
        }

        private void SetContionPosition(int nPosition, int nRow, ref Control c, Type OwnerType)
        {
            // Example with defaults: Position 2 in row 3 gives x = 1 * (350 + 5) + 30 = 385 and y
            // = 27 + 2 * 25 = 77. Rows step by the control height with no extra gap.
            int x = (nPosition - 1) * (ControlWidth + iControlSpace) + ControlLeft;
            int y = 27 + (nRow - 1) * iControlHeight;//25该值有变化
            OwnerType.InvokeMember("Top", BindingFlags.SetProperty, null, c, new object[] { y });
            // Left goes through Convert.ToInt16, so an x outside the Int16 range throws.
            OwnerType.InvokeMember("Left", BindingFlags.SetProperty, null, c, new object[] { System.Convert.ToInt16(x * 1f) });
        }

        /// <summary>
        /// 见InitControl中的事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void AllEventHandle(object sender, UFIDA.Retail.Components.gerenalEventAgrs e)
        {
        }

        /// <summary>
        /// 遍历所有控件生成查询条件,没有条件时返回""
        /// </summary>
        /// <param name="ConditionDesc"></param>
        /// <param name="ErrDesc"></param>
        /// <returns></returns>
        private string BuildSqlString(ref string ConditionDesc, ref string ErrDesc)
        {
            // Visits every Save-tagged control in Controls order. Each non-empty value becomes
            // either an OR-joined Condition, a range Node, an InincludedSQL element or a plain
            // Node. Readable text is collected in ConditionDesc, separated by "~".
            string strWhere = "";
            int i = 0;
            // These locals shadow the fields of the same names and are declared outside the loop,
            // so a value set for one control carries over to later ones. They are refreshed only
            // from a RefControl in OnlyBackSQL mode or from an ExCheckBox's template Operator.
            string strLMark = "";
            string strRMark = "";
            string Operator = "";
            string sItem = "";

            Control c;

            string sValue;
            string sCaption;
            string sValueText;

            foreach (Control ctlCurrent in this.Controls)//这个位置只能取控件,不能取Panel的控件
            {
                c = ctlCurrent;
                if (c.Tag != null)
                {
                    if (c.Tag.ToString() != "Save")
                    {
                        continue;
                    }
                    // Every Save control must expose ControlValue, Caption and MyText; a missing
                    // member throws out of this method.
                    sValue = c.GetType().InvokeMember("ControlValue", BindingFlags.GetProperty, null, c, null).ToString();
                    sCaption = c.GetType().InvokeMember("Caption", BindingFlags.GetProperty, null, c, null).ToString();
                    sValueText = c.GetType().InvokeMember("MyText", BindingFlags.GetProperty, null, c, null).ToString();
                    try
                    {
                        // Reset per control so a template from an earlier control is not reused.
                        strInincludedSQl = string.Empty;
                        if (c is RefControl)
                        {
                            RefControl refC = c as RefControl;
                            if (boolOnlyBackSQL)
                            {
                                Operator = refC.Operator;
                                strLMark = refC.LMark;
                                strRMark = refC.RMark;
                            }
                            strInincludedSQl = refC.InincludedSQL;
                        }
                        if (c is ExComboBox)
                        {
                            ExComboBox combC = c as ExComboBox;
                            strInincludedSQl = combC.InincludedSQL;
                        }
                    }
                    catch { }
                    //处理枚举数据类型
                    XmlNodeList nodeList = initForm.dom.DocumentElement.SelectNodes("DetailControl/Control");
                    foreach (XmlNode Node in nodeList)
                    {
                        if (Node.SelectSingleNode("Name").Attributes.GetNamedItem("Value").Value == c.Name)
                        {
                            XmlNode nodeValueList = Node.SelectSingleNode("ValueList");
                            if (nodeValueList != null)
                            {
                                XmlNode nodeValueKey = nodeValueList.SelectSingleNode(sValue);
                                if (nodeValueKey != null)
                                {
                                    sValue = nodeValueKey.Attributes.GetNamedItem("Value").Value;
                                }
                            }
                            if (c is ExCheckBox)
                            {
                                XmlNode nodeOperator = Node.SelectSingleNode("Operator");
                                if (nodeOperator != null)
                                {
                                    Operator = nodeOperator.Attributes.GetNamedItem("Value").Value;
                                }
                            }
                            break;
                        }
                    }

                    // Controls with an empty value add nothing to either output.
                    if (sValue != "" && sValue != null)
                    {
                        if (boolOnlyBackSQL)//后台SQL
                        {
                            #region 后台SQL
                            sItem = "";
                            // Each comma-separated value becomes one parenthesized term with
                            // single quotes doubled. Example: cCode, "=", marks "'" and value
                            // "A,B" give "(cCode = 'A') OR (cCode  = 'B')" inside a Condition
                            // element.
                            string[] MyArray = sValue.Split(new char[] { ',' });
                            for (int j = 0; j < MyArray.Length; j++)
                            {
                                if (sItem == "")
                                {
                                    sItem = string.Format("({0} {1} {2}{3}{4})", c.Name, Operator, strLMark, MyArray[j].Replace("'", "''"), strRMark);
                                }
                                else
                                {
                                    sItem = string.Format("{0} OR ({1}  {2} {3}{4}{5})", sItem, c.Name, Operator, strLMark, MyArray[j].Replace("'", "''"), strRMark);
                                }
                            }
                            strWhere = string.Format("{0} <Condition Value=\"({1}) \" />", strWhere, sItem);
                            #endregion //后台Sql
                        }
                        else if (sValue.IndexOf("{##}") >= 0)//范围
                        {
                            #region 查询范围处理
                            // A range counts as two entries toward the line-break counter i, which
                            // adds "\n" after every third entry.
                            i = i + 2;
                            if (!string.IsNullOrEmpty(sValueText.Substring(0, sValue.IndexOf("{##}"))) && !string.IsNullOrEmpty(sValue.Substring(sValueText.IndexOf("{##}") + 4)))
                            {
                                ConditionDesc = ConditionDesc + "~" + sCaption + sValueText.Substring(0, sValue.IndexOf("{##}")) + "至" + sValue.Substring(sValueText.IndexOf("{##}") + 4) + (i % 3 == 0 ? "\n" : "");
                            }
                            else if (!string.IsNullOrEmpty(sValueText.Substring(0, sValue.IndexOf("{##}"))))
                            {
                                ConditionDesc = ConditionDesc + "~" + sCaption + "大于等于" + sValueText.Substring(0, sValue.IndexOf("{##}")) + sValue.Substring(sValueText.IndexOf("{##}") + 4) + (i % 3 == 0 ? "\n" : "");
                            }
                            else if (!string.IsNullOrEmpty(sValue.Substring(sValueText.IndexOf("{##}") + 4)))
                            {
                                ConditionDesc = ConditionDesc + "~" + sCaption + "小于等于" + sValue.Substring(sValueText.IndexOf("{##}") + 4) + (i % 3 == 0 ? "\n" : "");
                            }
                            // The text before "{##}" goes to Value and the text after it to
                            // Value1. For example, "10{##}20" gives Value='10' Value1='20'.
                            strWhere = strWhere + "<Node Name='" + c.Name + "' Value='" + sValue.Substring(0, sValue.IndexOf("{##}")) + "' Value1='" + sValue.Substring(sValue.IndexOf("{##}") + 4) + "'/>";
                            #endregion
                        }
                        else if (strInincludedSQl != "")
                        {
                            // Every "{0}" in the control's template receives the value, with
                            // single quotes doubled.
                            sItem = strInincludedSQl.Replace("{0}", sValue.Replace("'", "''"));
                            strWhere = String.Format("{0} <InincludedSQL Value=\"({1}) \" />", strWhere, sItem);
                            ConditionDesc = ConditionDesc + "~" + sCaption + sValueText;
                        }
                        else
                        {
                            i++;
                            ConditionDesc = ConditionDesc + "~" + sCaption + sValueText;
                            sItem = "";
                            // A plain value is written in double quotes with its single quotes
                            // doubled. Here the every-third-entry line break goes into strWhere.
                            strWhere = strWhere + "<Node Name='" + c.Name + "' Value=\"" + sValue.Replace("'", "''") + "\"/>" + (i % 3 == 0 ? "\n" : "");
                        }
                    }
                }
            }

            if (ConditionDesc != "")
                ConditionDesc = ConditionDesc.Substring(1);
            if (strWhere == "")
                return "";
            // An empty result means no conditions at all, which the caller passes on unchanged.
            return "<Where>" + strWhere + "</Where>";
        }

        private bool CheckMustinput()
        {
            // Stops at the first required control with an empty value and shows its caption
            // without the full-width colon.
            foreach (Control ctlCurrent in this.Controls)
            {
                if (ctlCurrent.Tag != null)
                {
                    if (ctlCurrent.Tag.ToString() != "Save")
                        continue;
                    string sMusinput = ctlCurrent.GetType().InvokeMember("Mustinput", BindingFlags.GetProperty, null, ctlCurrent, null).ToString();
                    string sCaption = ctlCurrent.GetType().InvokeMember("Caption", BindingFlags.GetProperty, null, ctlCurrent, null).ToString();
                    string sValue = ctlCurrent.GetType().InvokeMember("ControlValue", BindingFlags.GetProperty, null, ctlCurrent, null).ToString();
                    if (sValue == "" || sValue == null)
                    {
                        if (sMusinput == "1")
                        {
                            RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0023, sCaption.Replace("：", "")));
                            return false;
                        }
                        else if (sMusinput != "" && sMusinput != "1" && sMusinput != "0")
                        {//这个理论上永远不会运行到
                            RetailMessageBox.ShowWarning(sMusinput);
                            return false;
                        }
                        continue;
                    }
                    else
                    {
                        // For a date range control, a start later than its end blocks the query.
                        if (ctlCurrent is ExDatePickerRang)
                        {
                            if (sValue.IndexOf("{##}") >= 0)
                            {
                                if (Convert.ToDateTime(sValue.Substring(0, sValue.IndexOf("{##}"))) > Convert.ToDateTime(sValue.Substring(sValue.IndexOf("{##}") + 4)))
                                {
                                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0025);
                                    return false;
                                }
                            }
                        }
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// 校验相关性
        /// </summary>
        /// <returns></returns>
        private bool ValidatingControls(object sender)
        {
            // Each ValidatingExpression under Events/DetailControl/OnQuerying is evaluated with
            // the clicked button as sender. The first failure focuses the control named by the
            // rule and shows its ErrorInfo text, localized by template id and UI culture.
            HandleEvent he = new HandleEvent(initForm);

            XmlNodeList Notes = initForm.dom.DocumentElement.SelectNodes("Events/DetailControl/OnQuerying/ValidatingExpression");
            foreach (XmlNode Node in Notes)
            {
                if (!he.EvaluateExpression((XmlElement)Node, (Control)sender))
                {
                    #region 返回校验失败的信息
                    string ErrorInfo = Tools.GetStringAttribute((XmlElement)Node, "ErrorInfo");
                    ErrorInfo = Tools.GetXMLEventInfoResourceByKey(initForm.TemplateID, ErrorInfo, new System.Globalization.CultureInfo(SysPara.GetString("UICultureName")));
                    he.FocusControl((XmlElement)Node);
                    RetailMessageBox.ShowExclamation(ErrorInfo);
                    return false;
                    #endregion
                }
            }
            return true;
        }


        private void frmQuery_Resize(object sender, System.EventArgs e)
        {
            // Every resize resets the width to ControlWidth + 70 (420 by default) and recenters
            // the two buttons, keeping their current gap.
            Width = this.iControlWidth + 70;

            int iDistance = this.btnCancel.Left - this.btnOk.Left - this.btnOk.Width;
            this.btnOk.Left = (this.Width - this.btnOk.Width - this.btnCancel.Width - iDistance) / 2;
            this.btnCancel.Left = this.btnOk.Left + this.btnOk.Width + iDistance;

        }

        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            // BackSQLString is cleared so a caller reading it after Cancel gets an empty string.
            this.DialogResult = DialogResult.Cancel;
            this.strSelectButton = "Cancel";
            this.strBackSQLString = "";
            this.Close();
        }

        private void btnOk_Click(object sender, System.EventArgs e)
        {
            //先处理事件
            OnQuerying();

            // Required fields are checked before template validation, and both come before the
            // query text is built.
            if (!CheckMustinput())
            {
                return;
            }

            if (!ValidatingControls(sender))
            {
                return;
            }
            string sMsg = "";

            string ConditionDesc = "";
            string strWhere = BuildSqlString(ref ConditionDesc, ref sMsg);
            if (sMsg != "")
            {
                RetailMessageBox.ShowError(sMsg);
                return;
            }

            // In OnlyBackSQL mode the main form is left untouched and the caller reads
            // BackSQLString.
            if (boolOnlyBackSQL)
            {
                strBackSQLString = strWhere;
            }
            else
            {
                ListConditionString(ConditionDesc);

                // A paged grid is reset to page 1 so the new query starts at its first page.
                if (initForm.ListGrid is ExPageGrid)
                {
                    ExPageGrid aListGrid = initForm.ListGrid as ExPageGrid;
                    if (aListGrid != null)
                    {
                        aListGrid.CurrentPage = 1;
                        aListGrid.PageNum = 1;
                    }
                }
                Type t = initForm.MainForm.GetType();

                try
                {
                    // A main form without PageIndex is tolerated. WhereAs and ExecuteQuery have no
                    // such guard, so the main form must expose both.
                    t.InvokeMember("PageIndex", BindingFlags.SetProperty, null, initForm.MainForm, new object[] { 1 });
                }
                catch
                {
                }
                t.InvokeMember("WhereAs", BindingFlags.SetProperty, null, initForm.MainForm, new object[] { strWhere });


                // Template Querying handlers run after WhereAs has been set and before the query
                // executes.
                HandleEventHelper.FireFormEvent(this, initForm.dom, "Querying");//不能提到这里

                t.InvokeMember("ExecuteQuery", BindingFlags.InvokeMethod, null, initForm.MainForm, null);

                HandleEventHelper.FireFormEvent(this, initForm.dom, "Queried");
            }
            // Both modes end here with "OK" and a closed dialog.
            strSelectButton = "OK";
            DialogResult = DialogResult.OK;
            Close();
        }

        /// <summary>
        /// 触发查询事件
        /// </summary>
        private void OnQuerying()
        {
            if (Querying != null)
            {
                Querying(this, EventArgs.Empty);
            }
        }
        /// <summary>
        /// 列出查询条件
        /// </summary>
        /// <param name="ConditionDesc"></param>
        private void ListConditionString(string ConditionDesc)
        {
            ListBox lbWhere = null;
            try
            {
                // Looks only among the main form's direct children; a missing control or one that
                // is not a ListBox means nothing is listed.
                lbWhere = (ListBox)FindControl("lblWhere");
            }
            catch
            {
                lbWhere = null;
            }
            if (lbWhere == null)
                return;

            lbWhere.Items.Clear();
            if (ConditionDesc != null && ConditionDesc.Length > 0)
            {
                // Split always yields at least one entry, so a non-empty description never falls
                // through to the placeholder.
                string[] MyArray = ConditionDesc.Split(new char[] { '~' });
                if (MyArray.Length > 0)
                {
                    int iMaxWidth = 0;
                    int iTempWidth = 0;//利用这个变量实现ColumnWidth
                    Graphics g = lbWhere.CreateGraphics();
                    lbWhere.BeginUpdate();
                    foreach (string s in MyArray)
                    {
                        // ColumnWidth grows to the widest entry's measured text width plus 10
                        // pixels.
                        iTempWidth = Convert.ToInt32(g.MeasureString(s, lbWhere.Font).Width) + 10;
                        iMaxWidth = iTempWidth >= iMaxWidth ? iTempWidth : iMaxWidth;
                        lbWhere.ColumnWidth = iMaxWidth;
                        lbWhere.Items.Add(s);
                    }
                    lbWhere.EndUpdate();
                    if (lbWhere.Visible == false)
                    {
                        lbWhere.Visible = true;
                    }
                    return;
                }
            }
            // Shown when no condition was entered.
            lbWhere.Items.Add("[没有查询限制条件。]");
            if (lbWhere.Visible == false)
            {
                lbWhere.Visible = true;
            }
        }

        private Control FindControl(string ControlName)
        {
            // Only direct children of the main form are searched, and the first name match wins.
            foreach (Control c in initForm.MainForm.Controls)
            {
                if (c.Name == ControlName)
                {
                    return c;
                }
            }
            return null;
        }
        /// <summary>
        /// 克隆自己,同时克隆自己控件的内容
        /// </summary>
        /// <returns></returns>
        public frmQuery Clone()
        {
            try
            {
                // The copy is rebuilt from the same Init instance and template id. QueryValue is
                // then copied by control index, which assumes both forms built their controls in
                // the same order. Any exception is logged and null is returned.
                frmQuery clonedQuery = new frmQuery();
                clonedQuery.Init(this.InitForm, this.TemplateID);
                for (int i = 0; i < Controls.Count; i++)						//克隆自己的控件内容
                {
                    if (this.Controls[i] is IQueryControl)						//进行强制类型转换，暂时不考虑异常处理
                    {
                        IQueryControl refControl = this.Controls[i] as IQueryControl;
                        IQueryControl calControl = clonedQuery.Controls[i] as IQueryControl;
                        calControl.QueryValue = refControl.QueryValue;
                    }
                }
                return clonedQuery;
            }
            catch (System.Exception ex)
            {
                Logger.WriteLine(ex.ToString());
                return null;
            }
        }

        private void ApplyUIText()
        {
            // Resource strings replace the texts set in InitializeComponent.
            btnOk.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormQuery_btnOk_Text;
            btnCancel.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormQuery_btnCancel_Text;
        }

        protected override void Dispose(bool disposing)
        {
            // Disposes the designer container before the base form cleanup.
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// The button panel is docked at the bottom and flows right to left, so Cancel, added
        /// first, sits rightmost. The panel is the form's first child, and CancelButton lets Esc
        /// trigger the Cancel path.
        /// </summary>
        private void InitializeComponent()
        {
            this.btnOk = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.flowLayoutPanelCommand = new System.Windows.Forms.FlowLayoutPanel();
            this.flowLayoutPanelCommand.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnOk
            // 
            this.btnOk.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnOk.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnOk.Location = new System.Drawing.Point(239, 3);
            this.btnOk.Name = "btnOk";
            this.btnOk.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnOk.Size = new System.Drawing.Size(74, 28);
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
            this.btnCancel.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnCancel.Location = new System.Drawing.Point(319, 3);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnCancel.Size = new System.Drawing.Size(74, 28);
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
            // FormQuery
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.FromArgb(236, 244, 249);
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(416, 327);
            this.Controls.Add(this.flowLayoutPanelCommand);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormQuery";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "frmQuery";
            this.Resize += new System.EventHandler(this.frmQuery_Resize);
            this.flowLayoutPanelCommand.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion
    }
}
