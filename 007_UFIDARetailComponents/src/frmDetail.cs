/*
 * Hosts a fixed-size dialog for entering or viewing detail rows, built at runtime from an XML
 * layout through InitForm and an Init object. InitForm builds the controls, then InitData reads
 * the names of the focus, id and command-bar controls from attributes on the layout's root
 * element, a zero-width reset button is added and form events are wired. On Load those names are
 * resolved to controls, the command bar's Exit button becomes the form's Cancel button, its
 * onCommandDone event is hooked, and the caption and temp-save visibility are set for add or edit
 * mode. After each Next, Previous or Delete command, Finish and Delete are re-enabled from
 * expressions filled in with current control values, and focus returns to the first enabled,
 * visible input. While the form is active, readings from an optional digital scale are passed to
 * DigitalScaleDataChangeHandler on the UI thread.
 */
namespace UFIDA.Retail.Components
{
    using System;
    using System.Windows.Forms;
    using System.Xml;
    using UFIDA.Retail.Common;
    using UFIDA.Retail.NPos.DigitalScale;

    /// <remarks>
    /// 明细录入窗体
    /// 处理明细数据操作界面
    /// </remarks>
    public class frmDetail : Form, IEditForm
    {
        private readonly System.ComponentModel.Container components;
        public bool IsAdd;
        private System.Windows.Forms.Form _childForm;
        private System.Xml.XmlElement _configNode;
        /// <summary>
        /// Resolved from the _s_ name fields by FindControls on Load; the adding and editing
        /// controls only decide, through AutoTabOrder, whether OnFormLoad runs its own focus
        /// branch.
        /// </summary>
        private Control _o_firstcontrol_whileadding;
        private Control _o_firstcontrol_whileediting;
        private Control _o_idcontrol;
        private System.Windows.Forms.Form _oMyParent;
        /// <summary>
        /// Filled by InitData from root attributes of the built layout; a missing attribute leaves
        /// an empty string, because XmlElement.GetAttribute returns empty rather than null.
        /// </summary>
        private string _s_detailcommands;
        private string _s_firstcontrol_whileadding;
        private string _s_firstcontrol_whileediting;
        private string _s_idcontrol;
        private System.Windows.Forms.Control _sourceControl;
        private bool bHasChanged;
        private bool bHasMoved;
        private bool bHasSaved;
        private bool bNewButton;
        public XmlDocument docCreatFrm;
        private Control detailButton;
        public IDigitalScale digitalScale;
        /// <summary>
        /// Captured right after BuildForm; frmDetail_SizeChanged restores them on every resize, so
        /// the built size is kept, while a width of 0 before InitForm leaves earlier resizes alone.
        /// </summary>
        private int iHeight;
        private int iWidth;
        private bool isEdit;
        private object oObj;
        /// <summary>
        /// Kept so Reset can rebuild the form with the same builder.
        /// </summary>
        private Init Init;
        private bool _remainDetailForm;
        private string m_DetailControlName;
        public bool openDigitalScale;

        /// <summary>
        /// Called through Invoke from DigitalScaleDataChangeEvent; while it is null, scale readings
        /// are ignored.
        /// </summary>
        public DigitalScaleDataChangeDelegate DigitalScaleDataChangeHandler;

        /// <summary>
        /// Searched by name in GetControlByName when enable expressions are evaluated.
        /// </summary>
        private readonly ValueControls valueControls = new ValueControls();
        public delegate void DigitalScaleDataChangeDelegate(object sender,DigitalScaleEventArgs e);
        /// <summary>
        /// ApplyUIText runs after InitializeComponent, so the resource caption replaces the
        /// designer default text.
        /// </summary>
        public frmDetail()
        {
            InitializeComponent();
            ApplyUIText();
            BackColor = Style.Instance.MainFormColor;
        }

        /// <summary>导航结点</summary>
        public XmlElement ConfigNode
        {
            get { return _configNode; }
            set { _configNode = value; }
        }

        /// <remarks>打开的子窗体</remarks>
        public System.Windows.Forms.Form ChildForm
        {
            get { return _childForm; }
            set { _childForm = value; }
        }

        /// <remarks>触发打开明细行录入,哪里触发出来的</remarks>
        public Control SourceControl
        {
            get { return _sourceControl; }
            set { _sourceControl = value; }
        }

        ///<summary>
        ///表体按钮的体现
        ///</summary>        
        public CommandButton CommandButtons
        {
            // Looks only at top-level controls and their direct children and returns the first
            // CommandButton it meets; a command bar nested any deeper yields null.
            get
            {
                foreach (Control oControl in Controls)
                {
                    if (oControl is CommandButton)
                    {
                        return oControl as CommandButton;
                    }
                    foreach (Control cc in oControl.Controls)
                    {
                        if (cc is CommandButton)
                        {
                            return cc as CommandButton;
                        }
                    }
                }
                return null;
            }
        }

        /// <summary>表格XML配置</summary>
        public XmlDocument XmlDoc
        {
            get { return docCreatFrm; }
            set { docCreatFrm = value; }
        }

        /// <summary>记录表格</summary>
        public Object ParentGrid
        {
            get { return oObj; }
            set { oObj = value; }
        }

        /// <summary>父窗体</summary>
        public System.Windows.Forms.Form MyParent
        {
            get { return _oMyParent; }
            set { _oMyParent = value; }
        }

        ///<summary>
        ///已保存标识
        ///是否已经保存了新增或编辑的记录
        ///如果不取消，退出时还是应该更新列表界面
        ///</summary>
        public bool HasSaved
        {
            get { return bHasSaved; }
            set { bHasSaved = value; }
        }

        /// <remarks>
        /// 单据明细录入时，要求按任意键都能发生跳转，减少用户动作
        /// </remarks>
        public bool HasMoved
        {
            get { return bHasMoved; }
            set { bHasMoved = value; }
        }

        /// <summary>自定义明细录入控件</summary>
        public string DetailControlName
        {
            get { return m_DetailControlName; }
            set { m_DetailControlName = value; }
        }

        /// <summary>编辑模式标识</summary>
        public bool IsEdit
        {
            get { return isEdit; }
            set { isEdit = value; }
        }

        /// <summary>取得当前明细录入的控件集合</summary>
        public ValueControls OwnValueControls
        {
            get { return valueControls; }
        }

        /// <remarks>
        /// 自动新增下一条明细录入
        /// </remarks>
        public bool HasNewDetail
        {
            get { return bNewButton; }
            set { bNewButton = value; }
        }

        ///<summary>
        /// 修改完成之后是否保留在录入页面
        ///</summary>
        public bool RemainDetailForm
        {
            get { return _remainDetailForm; }
            set { _remainDetailForm = value; }
        }

        /// <summary>
        ///  是否修改了数据
        /// </summary>
        public bool HasChanged
        {
            get { return bHasChanged; }
            set { bHasChanged = value; }
        }

        #region 窗体 方法
        /// <summary>
        /// 必须的设计器方法 
        /// </summary>
        private void InitializeComponent()
        {
            SuspendLayout();
            AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            ClientSize = new System.Drawing.Size(480, 341);
            FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "frmDetail";
            ShowInTaskbar = false;
            StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            Text = "明细录入";
            Load += frmDetail_Load;
            SizeChanged += frmDetail_SizeChanged;
            DoubleClick += frmDetail_DoubleClick;
            Closing += frmDetail_Closing;
            Activated += frm_Activated;
            Deactivate += frm_Deactivate;
            ResumeLayout(false);
        }

        /// <summary>
        /// Layout source priority: the XmlDoc document when set, then a non-empty
        /// DetailControlName, otherwise the default "Detail" layout. The control width is half of
        /// what remains after 90 pixels are taken off; for example, a form Width of 500 gives (500
        /// - 90) / 2 = 195.
        /// </summary>
        public void InitForm(Init init)
        {
            Init = init;
            // sourceForm and DetailForm point back to this form before BuildForm runs.
            init.sourceForm = this;
            init.ToolBarHeight = 10;
            init.ControlLeft = 30;
            init.ControlSpace = 30;
            init.ControlWidth = (Width - 90)/2;
            init.DetailForm = this;
            if (docCreatFrm != null)
            {
                init.BuildForm("Detail", "DetailControl", docCreatFrm);
            }
            else
            {
                if (DetailControlName != null && DetailControlName.Length > 0)
                {
                    init.BuildForm("Detail", DetailControlName);
                }
                else
                {
                    init.BuildForm("Detail");
                }
            }
            // Read after BuildForm, so the size the builder leaves is the one SizeChanged keeps.
            iWidth = Width;
            iHeight = Height;

            // Must follow BuildForm, since it reads the attributes of the document the builder
            // produced in init.dom.
            InitData(init.dom);
            AddResetButton();
            HandleEventHelper.InitFormEvents(this, init.dom.DocumentElement);
        }

        /// <summary>
        /// The button is added directly to the form with zero width; clicking it only moves focus
        /// back to the first editable input.
        /// </summary>
        private void AddResetButton()
        {
            var btnReset = new Button();
            btnReset.Text = UFIDA_Retail_Components.RES_STR_INFO_0214;
            btnReset.Width = 0;
            btnReset.Click += btnReset_Click;
            Controls.Add(btnReset);
        }

        private void btnReset_Click(object sender, EventArgs e)
        {
            FocusFirstEditControl();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Requires an earlier InitForm call, because the stored Init is reused; every control is
        /// dropped and rebuilt, and the layout attributes are read again.
        /// </summary>
        public void Reset()
        {
            Controls.Clear();
            InitForm(Init);
        }

        private void frmDetail_SizeChanged(object sender, EventArgs e)
        {
            if (iWidth != 0)
            {
                Width = iWidth;
                Height = iHeight;
            }
        }
        #endregion

        #region 窗体 加载关闭方法
        /// <summary>
        /// OnFormLoad resolves detailButton first, so SetFormStatus can find the command bar
        /// through GetCommandControl.
        /// </summary>
        private void frmDetail_Load(object sender, EventArgs e)
        {
            OnFormLoad();
            SetFormStatus();
        }
        
        private void OnFormLoad()
        {
            // Must run first, because every later step reads detailButton or the resolved focus
            // controls.
            FindControls();
			if (detailButton != null)
			{
				// With Exit set as CancelButton, pressing Escape triggers the same Exit command as
				// the button.
				CancelButton =  ( detailButton as CommandButton ).GetButton( DetailCommand.Exit );
			}
            // AutoTabOrder returns false only when both the first-add and first-edit controls were
            // found; only then does focus depend on whether the command bar is read-only.
            if (!AutoTabOrder())
            {

                if (detailButton != null)
                {
                    //修改
                    if (!(detailButton as CommandButton).ReadOnly)
                    {
                        FocusFirstEditControl();
                    }
                    else
                    {
                        //查看
                        (detailButton as CommandButton).SetCommand(DetailCommand.Next, true);
                    }
                }
            }
            //注册明细界面按钮操作
            RegisterDetailCommandEvent();

            // A failure while setting focus is only logged, so loading continues.
            try
            {
                FocusFirstEditControl();
            }
            catch (Exception ex)
            {
                UFIDA.Retail.Utility.Logger.WriteLine(ex.Message);
            }
        }
       
        /// <summary>
        /// Adding mode uses the resource caption and add mode. Temp-save is shown only when Tag is
        /// "Detail": for a frmMain parent it is hidden when TemplateID contains any of the four
        /// listed substrings, and any other parent always shows it. Edit mode hides temp-save. If
        /// no command bar is found, the method returns before the caption translation below.
        /// </summary>
        private void SetFormStatus()
        {
            if( !IsEdit )
            {
                Text = UFIDA_Retail_Components.RES_STR_INFO_0215;
                var oCommand = GetCommandControl();
                if (oCommand == null)
                {
                    return;
                }
                oCommand.SetAddMode();

                if (Tag != null && Tag.ToString() == "Detail")
                {
                    var parentFrom = MyParent as frmMain;
                    if (parentFrom != null )
                    {
                        var init = parentFrom.init;
                        if (init != null)
                        {
                            if (init.TemplateID.Contains("档案") || init.TemplateID.Contains("寄存") || init.TemplateID.Contains("要货申请") || init.TemplateID.Contains("单据_充值赠品_W"))
                            {
                                oCommand.SetTempSaveVisible(false);
                            }
                            else
                            {
                                oCommand.SetTempSaveVisible(true);
                            }
                        }
                    }
                    else//解决订货批销收款，促销满返，单据报表进来时不是frmMain类型parentFrom == null
                    {
                        oCommand.SetTempSaveVisible(true);
                    }
                }
                else
                {
                    oCommand.SetTempSaveVisible(false);
                }
            }
            else
            {
                var oCommand = GetCommandControl();
                if (oCommand == null)
                {
                    return;
                }
                oCommand.SetTempSaveVisible(false);
            }
            // Only exact caption matches are translated; for example, a caption of "修改" with
            // UICultureName zh-TW stays unchanged, because that caption is handled only for en-US.
            if (Text == "编辑" && Common.SysPara.GetString("UICultureName") == "zh-TW")
            {
                Text = "編輯";
            }
            else if (Text == "编辑" && Common.SysPara.GetString("UICultureName") == "en-US")
            {
                Text = "Edit";
            }
            else if (Text == "修改" && Common.SysPara.GetString("UICultureName") == "en-US")
            {
                Text = "Modify";
            }
            else if (Text == "查看" && Common.SysPara.GetString("UICultureName") == "en-US")
            {
                Text = "View";
            }
        }

        /// <summary>定位焦点到第一个控件上</summary>
        public void FocusFirstEditControl()
        {
            // No value panel, an empty panel or no qualifying control all leave focus where it is.
            var alFocusableControl = GetFocusableControlList();
            if (alFocusableControl == null || alFocusableControl.Count == 0)
            {
                return;
            }

            int iIndex = GetFocusControlIndex(alFocusableControl);
            if (iIndex < 0)
            {
                return;
            }

            var oFirstControl = alFocusableControl[iIndex] as Control;
            oFirstControl.Select();
            oFirstControl.Focus();
        }

        /// <summary>获取可以将焦点设进去的控件</summary>
        private int GetFocusControlIndex(System.Collections.ArrayList alFocusableControl)
        {
            // A control qualifies when it has a public EnableControl property that converts to
            // true, a width above zero and is visible; the first match wins. For example, a panel
            // of [control without the property, hidden enabled input, visible enabled input] gives
            // index 2, and no match gives -1.
            int iIndex = -1;
            for (int i = 0; i < alFocusableControl.Count; i++)
            {
                var ctl = ((Control)alFocusableControl[i]);

                Type objType = ctl.GetType();
                var pInfo = objType.GetProperty("EnableControl");
                //是否可输入的控件
                if (pInfo != null)
                {
                    bool enableControl = Convert.ToBoolean(pInfo.GetValue(ctl, null));
                    if (enableControl)//还需判断Visible，不可见则不应获焦
                    {
                        if (ctl.Width > 0 && ctl.Visible)
                        {
                            iIndex = i;
                            break;
                        }
                    }
                }
            }
            return iIndex;
        }

        /// <summary>是否能将焦点设置进去</summary>
        private bool IsFocusableControl(System.Windows.Forms.Control control)
        {
            // Only checks that an EnableControl property exists, not its value, unlike
            // GetFocusControlIndex.
            Type objType = control.GetType();
            var pInfo = objType.GetProperty("EnableControl");
            if (pInfo != null)
            {
                return true;
            }
            return false;
        }

        /// <summary>获取可以将焦点聚焦的控件列表</summary>
        private System.Collections.ArrayList GetFocusableControlList()
        {
            // The list follows the panel's own Controls order, which decides which control counts
            // as "first".
            var alFocusableControl = new System.Collections.ArrayList();
            //找到控件区
            var oFlowLayoutPanel = HandleEventHelper.FindControl(ApplicationConstraints.ValueControlPanelName, this) as FlowLayoutPanel;
            if (oFlowLayoutPanel == null)
            {
                return null;
            }

            foreach (Control ctl in oFlowLayoutPanel.Controls)
            {
                alFocusableControl.Add(ctl);
            }

            return alFocusableControl;
        }

        /// <summary>
        /// After Finish, focus moves to the Next button. After Next, Delete or Previous, the enable
        /// states are recomputed from the new values and focus returns to the first input. Exit
        /// does nothing here.
        /// </summary>
        private void frmDetail_onCommandDone(object sender, DetailCommandEventArgs e)
        {
            switch (e.CurrentCommand)
            {
                case DetailCommand.Finish:
                    if (detailButton != null)
                    {
                        (detailButton as CommandButton).FocusCommand(DetailCommand.Next);
                    }
                    break;
                case DetailCommand.Next:
                    EnableCommands();
                    FocusFirstEditControl();
                    break;
                case DetailCommand.Delete:
                    EnableCommands();
                    FocusFirstEditControl();
                    break;
                case DetailCommand.Previous:
                    EnableCommands();
                    FocusFirstEditControl();
                    break;
                case DetailCommand.Exit:
                    break;
            }
        }

        /// <summary>
        /// A null EnableFinish leaves both buttons unchanged, and an empty one returns before
        /// Delete is looked at, so the Delete expression is only evaluated when Finish has a
        /// non-empty one; a null or empty EnableDelete leaves Delete as it is.
        /// </summary>
        private void EnableCommands()
        {
            if (detailButton == null)
            {
                return;
            }
            string strCondition = (detailButton as CommandButton).EnableFinish;
            if (strCondition != null)
            {
                if (strCondition.Length <= 0)
                {
                    return;
                }
                bool bEnable = Common.SysPara.EvaluateExpression(strCondition, ReplaceControlValueCallBack);
                (detailButton as CommandButton).SetCommand(DetailCommand.Finish, bEnable);
                //删除
                strCondition = (detailButton as CommandButton).EnableDelete;
                if (strCondition != null)
                {
                    if (strCondition.Length <= 0)
                    {
                        return;
                    }
                    bEnable = Common.SysPara.EvaluateExpression(strCondition, ReplaceControlValueCallBack);
                    (detailButton as CommandButton).SetCommand(DetailCommand.Delete, bEnable);
                }
            }
        }

        private string ReplaceControlValueCallBack(System.Text.RegularExpressions.Match omatch)
        {
            // The control name is the match without its first and last character; for example, a
            // 5-character match yields its middle 3 characters.
            string sName = omatch.Value.Substring(1, omatch.Value.Length - 2);
            Control ctl = GetControlByName(sName);
            if (ctl == null)
            {
                // An unknown name becomes an empty string in the evaluated expression.
                return "";
            }
            object valueInner = "";
            try
            {
                // ControlValue is read by reflection, so any control type that exposes that
                // property works; a failed read also yields an empty string.
                valueInner = ctl.GetType().InvokeMember("ControlValue", System.Reflection.BindingFlags.GetProperty, null, ctl, null);
            }
            catch
            {
                valueInner = "";
            }
            return valueInner.ToString();
        }
        
        private void frmDetail_DoubleClick(object sender, EventArgs e)
        {
            // Double-clicking the form puts the active control's Name in the caption.
            Text = ActiveControl.Name;
        }

        private CommandButton GetCommandControl()
        {
            var oCommand = detailButton as CommandButton;
            if (oCommand == null)
            {
                // Falls back to the second child of the toolbar panel named by
                // ApplicationConstraints.ToolBarPanelName; if that child is not a CommandButton,
                // the result is null.
                oCommand = Controls[ApplicationConstraints.ToolBarPanelName].Controls[1] as CommandButton;
            }
            return oCommand;
        }
        #endregion

        /// <summary>
        /// If no command ran yet (Undefined), clicking Exit in code makes closing from the title
        /// bar go through the same exit handling as the Exit button.
        /// </summary>
        private void frmDetail_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            var oCommand = GetCommandControl();
            if (oCommand == null)
            {
                return;
            }

            if (oCommand.DetailCommand == DetailCommand.Undefined)
            {
                oCommand.GetButton(DetailCommand.Exit).PerformClick();
            }
        }

        private void CustomApplyUIText()
        {
        }

        private void ApplyUIText()
        {
            Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmDetail_Text;
        }

        /// <summary>
        /// Opens the port only if it is closed, subscribes for readings, resets NetWeight to zero
        /// and then blocks the UI thread for 300 ms.
        /// </summary>
        private void frm_Activated(object sender, EventArgs e)
        {
            //修改增加串口是否打开逻辑是否成功
            if (openDigitalScale && digitalScale != null)
            {
                if (!digitalScale.IsOpen)
                    digitalScale.Open();

                digitalScale.DigitalScaleDataChangeEvent += DigitalScaleDataChangeEvent;

                digitalScale.NetWeight = 0.000M;

                System.Threading.Thread.Sleep(300);
            }
        }

        private void frm_Deactivate(object sender, EventArgs e)
        {
            if (openDigitalScale && digitalScale != null)
            {
                // Pairs with the subscription in frm_Activated, so each activate and deactivate
                // cycle adds and then removes one handler.
                digitalScale.DigitalScaleDataChangeEvent -= DigitalScaleDataChangeEvent;
            }
        }
        
        private void DigitalScaleDataChangeEvent(object sender, DigitalScaleEventArgs e)
        {
            // Invoke runs the handler on the form's UI thread and waits for it; the
            // IsHandleCreated check avoids calling Invoke before a window handle exists, which
            // would throw.
            if (IsHandleCreated && DigitalScaleDataChangeHandler != null)
                Invoke(DigitalScaleDataChangeHandler, new object[] { sender, e });
        }

        private bool AutoTabOrder()
        {
            if (_o_firstcontrol_whileediting == null || _o_firstcontrol_whileadding == null)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// True only when the id control exists and its ControlValue, read by reflection, is a
        /// non-empty string; a missing control, a failed read or a null or empty value all give
        /// false.
        /// </summary>
        private bool IsEditing()
        {
            if (_o_idcontrol == null)
            {
                return false;
            }

            object valueInner = null;
            try
            {
                valueInner = _o_idcontrol.GetType().InvokeMember("ControlValue", System.Reflection.BindingFlags.GetProperty, null, _o_idcontrol, null);
            }
            catch
            {
                valueInner = null;
            }

            if (valueInner != null && valueInner.ToString().Length > 0)
            {
                return true;
            }

            return false;
        }

        private void FindControls()
        {
            //首控件编辑状态
            _o_firstcontrol_whileediting = HandleEventHelper.FindControl(_s_firstcontrol_whileediting, this);
            //首控件新增状态
            _o_firstcontrol_whileadding = HandleEventHelper.FindControl(_s_firstcontrol_whileadding, this);
            //标识控件
            _o_idcontrol = HandleEventHelper.FindControl(_s_idcontrol, this);
            //明细按钮
            detailButton = HandleEventHelper.FindControl(_s_detailcommands, this) as CommandButton;
        }

        private void RegisterDetailCommandEvent()
        {
            // The check is for the exact type, so the handler is not attached to a subclass of
            // CommandButton.
            if (detailButton != null && detailButton.GetType().Equals(typeof(CommandButton)))
            {
                (detailButton as CommandButton).onCommandDone +=
                    frmDetail_onCommandDone;
            }
        }

        private Control GetControlByName(string sName)
        {
            // Blank or null names return null before the collection is searched.
            if (sName == null || sName.Trim().Length <= 0)
            {
                return null;
            }

            if (valueControls == null)
            {
                return null;
            }

            valueControls.MoveFirst();
            while (valueControls.MoveNext())
            {
                // The comparison ignores case by upper-casing both names.
                if (sName.ToUpper().Equals(valueControls.CurrentControl.Name.ToUpper()))
                {
                    return valueControls.CurrentControl;
                }
            }
            return null;
        }

        private void InitData(XmlDocument oDom)
        {
            //属性初始化
            if (oDom == null || oDom.DocumentElement == null)
            {
                return;
            }
            _s_firstcontrol_whileediting = oDom.DocumentElement.GetAttribute("FirstEditControl");
            _s_firstcontrol_whileadding = oDom.DocumentElement.GetAttribute("FirstAddControl");
            _s_idcontrol = oDom.DocumentElement.GetAttribute("IdControl");
            _s_detailcommands = oDom.DocumentElement.GetAttribute("DetailCommands");
            // RemainDetailForm comes from the root attribute of the same name through
            // Common.Tools.GetBoolAttribute.
            RemainDetailForm = Common.Tools.GetBoolAttribute(oDom.DocumentElement, "RemainDetailForm");
        }
    }
}
