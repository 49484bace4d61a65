/*
 * A panel drawn as a caption strip: a filled ActiveCaption background, an embedded icon and the
 * Title text. The layout is horizontal when the panel is docked Top or Bottom, and vertical when
 * it is docked Left or Right. The strip is painted both in OnPaint and immediately whenever Title
 * is set.
 */
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Reflection;

namespace UFIDA.Retail.TouchKeys
{
    /// <summary>
    /// 拖动虚拟键盘的面板
    /// </summary>
    public class UCPanel : Panel
    {
        private IContainer components;
        private string title = string.Empty;

        public UCPanel()
        {
            //设置属性防止闪烁
            SetStyle(ControlStyles.DoubleBuffer, true);
            SetStyle(ControlStyles.AllPaintingInWmPaint, true);

            InitializeComponent();
        }

        /// <summary>
        /// 设置拖动面板的标题
        /// </summary>
        public string Title
        {
            get { return title; }
            set
            {
                title = value;
                // Drawing directly on a Graphics created from Handle shows the new title without
                // waiting for a repaint. Reading Handle creates the window handle if it does not
                // exist yet.
                DrawTitle(Graphics.FromHwnd(Handle));
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // UCPanel
            // 
            this.Name = "UCPanel";
            this.Size = new System.Drawing.Size(320, 30);
            this.ResumeLayout(false);

        }

        // 画标题
        private void DrawTitle(Graphics g)
        {
            StringFormat sf = new StringFormat();
            Assembly assembly = Assembly.GetExecutingAssembly();//加载程序集
            // Icon(Type, string) loads the embedded resource 执行.ico from this type's namespace.
            // The icon is loaded again on every draw.
            Icon icon = new Icon(this.GetType(), "执行.ico"); 

            // A Dock of None or Fill matches no case, so nothing is drawn.
            switch (this.Dock)
            {
                case DockStyle.Top:
                case DockStyle.Bottom:
                    g.FillRectangle(new SolidBrush(SystemColors.ActiveCaption), new Rectangle(Location, Size));
                    g.DrawIcon(icon, new Rectangle(1, 6, 16, 16));
                    g.DrawString(Title, Font, new SolidBrush(SystemColors.ActiveCaptionText), new PointF(18, 6));
                    break;
                case DockStyle.Left:
                case DockStyle.Right:
                    g.FillRectangle(new SolidBrush(SystemColors.ActiveCaption), new Rectangle(Location, Size));
                    // Vertical text lets the title run down the side strip. The icon sits at the
                    // top and the text starts 18 pixels down.
                    sf.FormatFlags = StringFormatFlags.DirectionVertical;
                    g.DrawIcon(icon, new Rectangle(6, 1, 16, 16));
                    g.DrawString(Title, Font, new SolidBrush(SystemColors.ActiveCaptionText), new PointF(6, 18), sf);
                    break;
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            // The title is drawn before base.OnPaint, so Paint event handlers draw on top of it.
            DrawTitle(e.Graphics);
            base.OnPaint(e);
        }
    }
}
