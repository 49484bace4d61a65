/*
 * Builds a scrolling panel of value-editing controls from XML configuration elements. AddControl
 * reads the Assembly, ControlType and Name attributes and gets a control from
 * UserAssemblys.CreateControlInstance. If that control implements IValueControl, it applies
 * InitParams, Caption, ControlValue and any type-specific attributes, then adds the control to the
 * flow panel. GetControl and GetControlValue find controls again by the Name taken from the
 * element. Every child's width is derived from the panel width and ColumnCount, and is recomputed
 * whenever the container is resized.
 */
using System;
using System.Windows.Forms;
using System.Xml;
using System.Reflection;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Components
{
    public class UCValueControlContainer : UserControl
    {
        private System.ComponentModel.IContainer components;
        private FlowLayoutPanel flowLayoutPanelMain;

        /// <summary>
        /// Divisor in SetControlWidth, so zero makes the integer division throw. Changing it only
        /// affects widths the next time a control is added or the container resizes.
        /// </summary>
        private int columnCount = 2;
        public int ColumnCount
        {
            get { return columnCount; }
            set { columnCount = value; }
        }

        public UCValueControlContainer()
        {
            InitializeComponent();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.flowLayoutPanelMain = new FlowLayoutPanel();
            this.SuspendLayout();
            // 
            // flowLayoutPanelMain
            // 
            this.flowLayoutPanelMain.AutoScroll = true;
            this.flowLayoutPanelMain.Dock = DockStyle.Fill;
            this.flowLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
            this.flowLayoutPanelMain.Name = "flowLayoutPanelMain";
            this.flowLayoutPanelMain.Size = new System.Drawing.Size(356, 301);
            this.flowLayoutPanelMain.TabIndex = 0;
            // 
            // UCValueControlContainer
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Controls.Add(this.flowLayoutPanelMain);
            this.Name = "UCValueControlContainer";
            this.Size = new System.Drawing.Size(356, 301);
            this.Resize += new EventHandler(this.UCValueControlContainer_Resize);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Assembly, ControlType and Name are required: if one is missing, the indexer yields null,
        /// and the NullReferenceException is caught, logged and turned into a null return. A
        /// control that does not implement IValueControl also yields null and is never added to the
        /// panel.
        /// </summary>
        public IValueControl AddControl(XmlElement configNode)
        {
            try
            {
                string ass = configNode.Attributes["Assembly"].Value;
                string constlType = configNode.Attributes["ControlType"].Value;
                Control valueControl = UserAssemblys.CreateControlInstance(ass, constlType);
                valueControl.Name = configNode.Attributes["Name"].Value;

                // Sizing happens before the IValueControl check, so even a rejected control gets a
                // width, but only accepted ones reach the panel.
                SetControlWidth(valueControl); 

                IValueControl container = valueControl as IValueControl;
                if (container == null)
                {
                    return null;
                }
                // InitControl receives the whole InitParams element and runs before Caption and
                // ControlValue, so those two attributes are assigned after it.
                XmlElement initParametersNode = configNode.SelectSingleNode("InitParams") as XmlElement;
                if(initParametersNode != null)
                {
                    container.InitControl(initParametersNode);
                }
                if (configNode.Attributes["Caption"] != null)
                {
                    container.Caption = configNode.Attributes["Caption"].Value;
                }

                if (configNode.Attributes["ControlValue"] != null)
                {
                    container.ControlValue = configNode.Attributes["ControlValue"].Value;
                }

                #region 每个自定义控件需要的特殊属性
                // An exact type match is used, so subclasses of RefControl, ExDatePicker or
                // ExTextBox do not receive these attributes; values are passed on as raw strings.
                if (valueControl.GetType() == typeof(RefControl))
                {
                    if (configNode.Attributes["RefName"] != null)
                    {
                        (container as RefControl).RefName = configNode.Attributes["RefName"].Value;
                    }
                    if (configNode.Attributes["RefID"] != null)
                    {

                        (container as RefControl).RefID = configNode.Attributes["RefID"].Value;
                    }
                }

                if (valueControl.GetType() == typeof(ExDatePicker))
                {
                    if (configNode.Attributes["ShowCheckBox"] != null)
                    {
                        (container as ExDatePicker).ShowCheckBox = configNode.Attributes["ShowCheckBox"].Value;
                    }
                    if (configNode.Attributes["Mustinput"] != null)
                    {
                        (container as ExDatePicker).Mustinput = configNode.Attributes["Mustinput"].Value;
                    }
                    if (configNode.Attributes["Checked"] != null)
                    {
                        (container as ExDatePicker).Checked = configNode.Attributes["Checked"].Value;
                    }
                    if (configNode.Attributes["Format"] != null)
                    {
                        (container as ExDatePicker).Format = configNode.Attributes["Format"].Value;
                    }
                }

                if (valueControl.GetType() == typeof(ExTextBox))
                {
                    if (configNode.Attributes["BackText"] != null)
                    {
                        (container as ExTextBox).BackText = configNode.Attributes["BackText"].Value;
                    }
                }

                #endregion

                // The is test also matches derived types, and it applies Format to any control
                // implementing IFormatable, including one that already got Format in the
                // date-picker branch.
                if (valueControl is IFormatable)
                {
                    if (configNode.Attributes["Format"] != null)
                        (valueControl as IFormatable).Format = configNode.Attributes["Format"].Value;
                }

                this.flowLayoutPanelMain.Controls.Add(valueControl);
                return container;
            }
            catch (Exception ex)
            {
                // Only the message is logged, so a caller cannot tell a failure from a
                // non-IValueControl type; both return null.
                Logger.WriteLine(ex.Message);
                return null;
            }
        }

        /// <summary>
        /// The ControlCollection string indexer finds a child by its Name key and gives null when
        /// none matches; null is also returned when the match is not an IValueControl.
        /// </summary>
        public string GetControlValue(string controlName)
        {
            IValueControl control = flowLayoutPanelMain.Controls[controlName] as IValueControl;
            if (control == null)
            {
                return null;
            }
            else
                return control.ControlValue;
        }
        public IValueControl GetControl(string controlName)
        {
            IValueControl control = flowLayoutPanelMain.Controls[controlName] as IValueControl;
            return control;
        }
        private void UCValueControlContainer_Resize(object sender, EventArgs e)
        {
            foreach (Control c in this.flowLayoutPanelMain.Controls)
            {
                // This covers every child of the panel, not only those added through AddControl.
                SetControlWidth(c);
            }
        }
        private void SetControlWidth(Control valueControl)
        {
            // Integer division; for example, a panel 356 wide with ColumnCount 2 gives (356 - 40)
            // / 2 = 158 for each control.
            valueControl.Width = (this.flowLayoutPanelMain.Width - 40) / ColumnCount;
        }
    }   
}
