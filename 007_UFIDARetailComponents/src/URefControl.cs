using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 参照控件（零售单和触摸屏界面所用）：RefControl，另有触摸屏样式、标题外观和清除按钮的设置
    /// </summary>
    public class URefControl : RefControl
    {
        private static bool isContinueQuery;
        private bool isTouchPanelStyle;
        private int refElementWidth = 80;
        private int refElementHeight = 60;
        private bool showFilterCondition = true;
        private bool isChangeSize = true;
        private string textDataType = string.Empty;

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
            set { textDataType = value ?? string.Empty; }
        }

        /// <summary>
        /// 标题标签
        /// </summary>
        public Label lblCaption
        {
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
            get { return this.Controls["btnClear"].Visible; }
            set { this.Controls["btnClear"].Visible = value; }
        }

        /// <summary>
        /// 打开的选择窗体
        /// </summary>
        public new Form SelectForm
        {
            get { return base.SelectForm; }
        }

        /// <summary>
        /// 打开选择窗体（同选择按钮）
        /// </summary>
        public void ShowSelectForm()
        {
            ((Button)this.Controls["btnSelect"]).PerformClick();
        }
    }
}
