/*
 * Wraps the component library's text box and passes ReadOnly and SelectAll through to its inner
 * TextBox.
 */
namespace UFIDA.Retail.GatheringReceipt.UserControls
{
    /// <summary>
    /// 储值卡收款界面的输入框：组件库的带边框文本框，另可设只读和全选文字
    /// </summary>
    public class UTextBox : UFIDA.Retail.Components.UTextBox
    {
        /// <summary>是否只读</summary>
        public bool ReadOnly
        {
            // Reads and writes the inner box directly; no state is kept here.
            get { return this.TextBox.ReadOnly; }
            set { this.TextBox.ReadOnly = value; }
        }

        /// <summary>选中全部文字</summary>
        public void SelectAll()
        {
            this.TextBox.SelectAll();
        }
    }
}
