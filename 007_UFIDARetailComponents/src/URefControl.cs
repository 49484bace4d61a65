/*
 * Wraps the base reference control's own text box in a bordered UTextBox frame and exposes the
 * caption label, clear button and select form, plus settings for the touch-panel select form. The
 * constructor moves the box into the frame and wires focus between the two. Setting ShowSelectForm
 * to false cancels every opening of the select form.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 参照控件（零售单和触摸屏界面所用）：RefControl，文本框带边框（UTextBox），另有触摸屏样式、标题外观和清除按钮的设置
    /// </summary>
    public class URefControl : RefControl
    {
        /// <summary>
        /// One frame per instance; the constructor discards the frame's own input box and uses the
        /// reference's box instead.
        /// </summary>
        private readonly UTextBox textFrame = new UTextBox();
        private bool showSelectForm = true;
        /// <summary>
        /// Static, so one value is shared by every URefControl and read through IsContinueQuery.
        /// </summary>
        private static bool isContinueQuery;
        private bool isTouchPanelStyle;
        private int refElementWidth = 80;
        private int refElementHeight = 60;
        private bool showFilterCondition = true;
        private bool isChangeSize = true;
        private string textDataType = string.Empty;

        public URefControl()
        {
            // The reference's own text box goes into the frame in place of the frame's box.
            TextBox box = base.TextBox;
            TextBox frameBox = textFrame.TextBox;
            // The frame's original box is removed and disposed first, so the frame ends up holding
            // only the reference's box.
            textFrame.Controls.Remove(frameBox);
            frameBox.Dispose();
            // The frame takes the box's old bounds, so the visible input keeps its place in the
            // layout.
            textFrame.Bounds = box.Bounds;
            this.Controls.Remove(box);
            // The frame takes its font from its box, so the box has one of its own.
            box.Font = this.Font;
            textFrame.TextBox = box;
            textFrame.Controls.Add(box);
            // Copying the tab index keeps the control's tab order as it was before the box moved.
            textFrame.TabIndex = box.TabIndex;
            this.Controls.Add(textFrame);
            // The frame is repainted whenever its box gains or loses focus.
            box.GotFocus += delegate { textFrame.Refresh(); };
            box.LostFocus += delegate { textFrame.Refresh(); };
            // Focus that lands on the frame is passed on to the box, so the user can always type.
            textFrame.GotFocus += delegate { box.Focus(); };
            this.ShowLine = false;
            // Setting e.Cancel here stops the select form from opening whenever ShowSelectForm is
            // false.
            this.SelectFormOpenning += delegate(object sender, gerenalEventAgrs e)
            {
                if (!showSelectForm)
                {
                    e.Cancel = true;
                }
            };
        }

        protected override void OnFontChanged(EventArgs e)
        {
            base.OnFontChanged(e);
            // Keeps the frame's font the same as the control's font after every font change.
            textFrame.Font = this.Font;
        }

        /// <summary>
        /// 带边框的文本框（TextBox 为其中的输入框）
        /// </summary>
        public new UTextBox TextBox
        {
            get { return textFrame; }
        }

        /// <summary>
        /// 清除按钮、提示文字标签
        /// </summary>
        public Button ClearButton
        {
            get { return this.btnClear; }
        }

        public Label LabelBackCap
        {
            get { return this.lblBackCap; }
        }

        /// <summary>
        /// 参照没有查到数据时是否不弹出选择窗体（触摸屏选择窗体读取）
        /// </summary>
        public static bool IsContinueQuery
        {
            get { return isContinueQuery; }
            set { isContinueQuery = value; }
        }

        /// <summary>
        /// 触摸屏样式：系统参数 IsTouchPanel 也打开时，关联单据从触摸屏选择窗体（UFormSelect）取当前行
        /// </summary>
        public bool IsTouchPanelStyle
        {
            get { return isTouchPanelStyle; }
            set { isTouchPanelStyle = value; }
        }

        /// <summary>
        /// 触摸屏选择窗体中每个选项的宽度、高度
        /// </summary>
        public int RefElementWidth
        {
            get { return refElementWidth; }
            set { refElementWidth = value; }
        }

        public int RefElementHeight
        {
            get { return refElementHeight; }
            set { refElementHeight = value; }
        }

        /// <summary>
        /// 触摸屏选择窗体是否显示过滤条件
        /// </summary>
        public bool ShowFilterCondition
        {
            get { return showFilterCondition; }
            set { showFilterCondition = value; }
        }

        /// <summary>
        /// 是否随界面调整大小
        /// </summary>
        public bool IsChangeSize
        {
            get { return isChangeSize; }
            set { isChangeSize = value; }
        }

        /// <summary>
        /// 文本的数据类型（text、number）
        /// </summary>
        public string TextDataType
        {
            get { return textDataType; }
            // A null value is stored as an empty string, so the getter never returns null.
            set { textDataType = value ?? string.Empty; }
        }

        /// <summary>
        /// 标题标签
        /// </summary>
        public Label lblCaption
        {
            // The child control is looked up by name; if no child is named "lblCaption" this
            // returns null, and CaptionFont and CaptionForeColor then throw.
            get { return (Label)this.Controls["lblCaption"]; }
        }

        public Font CaptionFont
        {
            get { return lblCaption.Font; }
            set { lblCaption.Font = value; }
        }

        public Color CaptionForeColor
        {
            get { return lblCaption.ForeColor; }
            set { lblCaption.ForeColor = value; }
        }

        /// <summary>
        /// 是否显示清除按钮
        /// </summary>
        public bool ShowBtnClear
        {
            get { return this.btnClear.Visible; }
            set { this.btnClear.Visible = value; }
        }

        /// <summary>
        /// 打开的选择窗体
        /// </summary>
        public new Form SelectForm
        {
            get { return base.SelectForm; }
            // Because of the "as" cast, a form that is not a frmSelect is stored as null.
            set { base.SelectForm = value as frmSelect; }
        }

        /// <summary>
        /// 本控件是否打开参照选择窗体：否时选择按钮、回车和离开都不查询参照，由界面自己的事件处理
        /// </summary>
        public bool ShowSelectForm
        {
            get { return showSelectForm; }
            set
            {
                showSelectForm = value;
                // Turning this off also sets FillControlOnTextLeave to false, and turning it back
                // on does not restore that setting.
                if (!value)
                {
                    this.FillControlOnTextLeave = false;
                }
            }
        }

        /// <summary>
        /// 打开选择窗体（同选择按钮；控件不显示时也可用）
        /// </summary>
        public void DoSelectClick(object sender)
        {
            // Calls the select button's click handler directly with EventArgs.Empty, so it works
            // even when the button is not on screen.
            this.btnSelect_Click(sender, EventArgs.Empty);
        }

        public void btnSelectClick()
        {
            // Passes SelectButton as the sender, as if the button itself had been clicked.
            this.DoSelectClick(this.SelectButton);
        }
    }
}
