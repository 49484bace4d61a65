/*
 * Language row that reuses the drop-down row behavior, adding only a way to set its logo image
 * directly.
 */
namespace UFIDA.Retail.ControlPanel
{
    using System.ComponentModel;
    using System.Drawing;
    using System.Windows.Forms;

    public class RowLanguageUserControl : RowDropDownUserControl
    {
        private IContainer components;

        public RowLanguageUserControl()
        {
            this.InitializeComponent();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new Container();
            base.AutoScaleMode = AutoScaleMode.Font;
        }

        /// <summary>
        /// LoadRowStyle never sets the logo for Language rows, so callers supply it here.
        /// </summary>
        public void SetLogoImage(Image image)
        {
            this.RowLogo.Image = image;
        }
    }
}
