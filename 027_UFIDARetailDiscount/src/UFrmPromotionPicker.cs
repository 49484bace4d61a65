/*
 * Hosts a borderless SelectPromotionPloy form as a child filling this picker window.
 */
using System.Windows.Forms;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 商品选择通用器
    /// </summary>
    public partial class UFrmPromotionPicker : Form
    {
        /// <summary>
        /// The field is static, so each new picker replaces the instance seen by all code reading
        /// it.
        /// </summary>
        public static SelectPromotionPloy objSelectPromotionPloy = null;
        public UFrmPromotionPicker()
        {
            objSelectPromotionPloy = new SelectPromotionPloy();

            // TopLevel must be false before the form can be added to Controls as a child control.
            objSelectPromotionPloy.TopLevel = false;
            objSelectPromotionPloy.Dock = DockStyle.Fill;
            objSelectPromotionPloy.FormBorderStyle = FormBorderStyle.None;
            objSelectPromotionPloy.Show();
            this.Controls.Add(objSelectPromotionPloy);     
        }

    }
}
