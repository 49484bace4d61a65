/*
 * A WinForms user control base that keeps a UCBaseConfig object and the control's own look in step
 * in both directions. Setting DesignModel, IsRetail or Config runs ChangeState, which decides
 * visibility and copies the config's colors, font and size onto the control, while the size, color
 * and font change handlers copy the control's current values back into the config. In design mode
 * a context menu opens FormItemSetup to edit the config, and the result is assigned back through
 * Config. The Load handler builds a per-control .cfg path from the startup folder and the
 * control's Name, and SaveConfigToFile and LoadConfigFile binary-serialize the config to and from
 * that path, so both depend on Load having run first.
 */
using System;
using System.Collections.Generic;

using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
namespace UFIDA.Retail.DualView
{
    public class UCDesignBase : UserControl
    {
        private IContainer components;
        private ContextMenuStrip contextMenuStrip;
        private ToolStripMenuItem MenuItemSetup;
        /// <summary>
        /// Starts true, so a new control has its setup menu attached and is visible until a caller
        /// turns design mode off.
        /// </summary>
        private bool designModel = true;
        UCBaseConfig myConfig = new UCBaseConfig();
        private string configPath;
        private bool isRetail = false;

        private int borderWidth = 1;
        private Color borderColor = Color.Black;

        [System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint = "GetWindowDC")]
        private static extern IntPtr GetWindowDC(IntPtr hWnd);

        [System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint = "ReleaseDC")]
        private static extern int ReleaseDC(IntPtr hWnd, IntPtr hDC);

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
            this.components = new System.ComponentModel.Container();
            this.contextMenuStrip = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.MenuItemSetup = new System.Windows.Forms.ToolStripMenuItem();
            this.contextMenuStrip.SuspendLayout();
            this.SuspendLayout();
            // 
            // contextMenuStrip
            // 
            this.contextMenuStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.MenuItemSetup});
            this.contextMenuStrip.Name = "contextMenuStrip1";
            this.contextMenuStrip.Size = new System.Drawing.Size(113, 26);
            // 
            // MenuItemSetup
            // 
            this.MenuItemSetup.Name = "MenuItemSetup";
            this.MenuItemSetup.Size = new System.Drawing.Size(112, 22);
            this.MenuItemSetup.Text = "设置(&O)";
            this.MenuItemSetup.Click += new System.EventHandler(this.MenuItemSetup_Click);
            // 
            // UCDesignBase
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ContextMenuStrip = this.contextMenuStrip;
            this.Name = "UCDesignBase";
            this.Size = new System.Drawing.Size(291, 150);
            this.Load += new System.EventHandler(this.UCDesignBase_Load);
            this.BackColorChanged += new System.EventHandler(this.UCDesignBase_BackColorChanged);
            this.FontChanged += new System.EventHandler(this.UCDesignBase_FontChanged);
            this.ForeColorChanged += new System.EventHandler(this.UCDesignBase_ForeColorChanged);
            this.SizeChanged += new System.EventHandler(this.UCDesignBase_SizeChanged);
            this.contextMenuStrip.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        public UCDesignBase()
        {
            InitializeComponent();
            // Runs after InitializeComponent because MenuItemSetup must exist, and replaces the
            // designer's menu text with the resource string.
            ApplyUIText();
        }
        /// <summary>
        /// 设计模式
        /// </summary>
        [System.ComponentModel.Browsable(false)]
        public virtual bool DesignModel
        {
            get { return designModel; }
            set
            {
                designModel = value;
                // The setup menu is attached only in design mode, so the config cannot be edited
                // from the menu once design mode is off.
                this.ContextMenuStrip = designModel ? contextMenuStrip : null;
                ChangeState();
            }
        }
        /// <summary>
        /// 控件配置
        /// </summary>
        [System.ComponentModel.Browsable(false)]
        public virtual UCBaseConfig Config
        {
            get
            {
                // A zero width or height in the config is filled from the control's current size
                // before the config is handed out, so callers and the setup form never see a zero
                // size.
                if (myConfig.Width == 0)
                {
                    myConfig.Width = this.Width;
                }
                if (myConfig.Height == 0)
                {
                    myConfig.Height = this.Height;
                }
                return myConfig;
            }
            set
            {
                myConfig = value;
                ChangeState();
            }
        }
        /// <summary>
        /// 设置是否零售模式
        /// </summary>
        public virtual bool IsRetail
        {
            set { isRetail = value;ChangeState(); }
            get { return isRetail; }
        }

        public int BorderWidth
        {
            get { return borderWidth; }
            set { borderWidth = value; }
        }

        public Color BorderColor
        {
            get { return borderColor; }
            set { borderColor = value; }
        }

        private void ChangeState()
        {
            // Reading Config goes through the getter, which may first fill a zero width or height
            // from the control.
            if (Config != null)
            {
                // Video configs keep the control visible in every mode; other configs are visible
                // if marked Shown, in design mode, if RetailShown while in retail mode, or if
                // RetailHidden while not in retail mode.
                if (Config is UCVideoConfig)
                {
                    this.Visible = true;
                }
                else
                {
                    {
                        this.Visible = (Config.PlayerVisible == PlayerVisible.Shown)
                                            || DesignModel ||
                                            ((Config.PlayerVisible == PlayerVisible.RetailShown) && isRetail) ||
                                             ((Config.PlayerVisible == PlayerVisible.RetailHidden) && !isRetail);
                    }
                }
                // Assigning these properties raises the matching changed events, whose handlers
                // write the same values back into myConfig.
                if (myConfig.BackColor != null) { this.BackColor = myConfig.BackColor; }
                if (myConfig.ForeColor != null) { this.ForeColor = myConfig.ForeColor; }
                if (myConfig.Font != null) { this.Font = myConfig.Font; }
                if (myConfig.Height != 0) { this.Height = myConfig.Height; }
                if (myConfig.Width != 0) { this.Width = myConfig.Width; }
            }
        }
        private void MenuItemSetup_Click(object sender, EventArgs e)
        {
            if (DesignModel == true)
            {
                FormItemSetup form = new FormItemSetup();
                form.ItemSetup = this.Config;
                Point localtion = new Point(Control.MousePosition.X, Control.MousePosition.Y);
                // Clamps the dialog so it stays on the primary working area: with a width of 1024,
                // mouse X 900 and form width 300, 1024 - 900 = 124 is less than 300, so X becomes
                // 724.
                if (Screen.PrimaryScreen.WorkingArea.Width - localtion.X < form.Width)
                    localtion.X = Screen.PrimaryScreen.WorkingArea.Width - form.Width;
                if (Screen.PrimaryScreen.WorkingArea.Height - localtion.Y < form.Height)
                    localtion.Y = Screen.PrimaryScreen.WorkingArea.Height - form.Height;
                form.Location = localtion;
                form.ShowDialog(this);
                // Assigning through the Config setter runs ChangeState, so the edited settings are
                // applied to the control at once.
                Config = (UCBaseConfig)(form.ItemSetup);
            }
        }

        private void UCDesignBase_Load(object sender, EventArgs e)
        {
            // Drops the last three characters of the startup folder path and appends
            // Data\XML\Config\Custom\<control Name>.cfg; configPath is set only here.
            configPath = string.Format("{0}\\Data\\XML\\Config\\Custom\\{1}.cfg",
                                              Application.StartupPath.Substring(0, Application.StartupPath.Length - 3),
                                              this.Name);
            ChangeState();
        }

        /// <summary>
        /// 保存配置到默认的文件
        /// </summary>
        public virtual void SaveConfigToFile()
        {
            System.IO.Stream stream = null;
            System.Runtime.Serialization.IFormatter bff = null;
            try
            {
                string DirectoryName = System.IO.Path.GetDirectoryName(configPath);
                // Creates the target folder first, since the FileStream open fails if the folder
                // does not exist.
                if (!System.IO.Directory.Exists(DirectoryName)) System.IO.Directory.CreateDirectory(DirectoryName);
                bff=new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter();
                // FileMode.Create overwrites any existing file, so each save replaces the whole
                // previous config.
                stream = new System.IO.FileStream(configPath, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None);
                bff.Serialize(stream, Config);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (stream != null)
                {
                    stream.Close();
                    stream.Dispose();
                }
                bff = null;
            }

        }
        /// <summary>
        /// 从默认文件中加载配置
        /// </summary>
        public virtual void LoadConfigFile()
        {
            // When no file exists the current config is kept unchanged and nothing is thrown.
            if (System.IO.File.Exists(configPath))
            {
                System.IO.Stream stream = null;
                System.Runtime.Serialization.IFormatter bff = null;
                try
                {
                    bff = new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter();
                    stream = new System.IO.FileStream(configPath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite);
                    Config = (UCBaseConfig)bff.Deserialize(stream);
                }
				catch
				{
					// Any read or deserialization failure is replaced by an exception whose
					// message is the resource text followed by the config path.
					throw new Exception(UFIDA_Retail_DualView.RES_STR_INFO_0001 + configPath);
				}
                finally
                {
                    if (stream != null)
                    {
                        stream.Close();
                        stream.Dispose();
                    }
                    bff = null;
                }
            }
        }

        private void UCDesignBase_SizeChanged(object sender, EventArgs e)
        {
            // Keeps the stored size equal to the control's size, so a later save records the size
            // set in the designer.
            myConfig.Width = this.Width;
            myConfig.Height = this.Height;
        }

        private void UCDesignBase_BackColorChanged(object sender, EventArgs e)
        {
            myConfig.BackColor = this.BackColor;
        }

        private void UCDesignBase_ForeColorChanged(object sender, EventArgs e)
        {
            myConfig.ForeColor = this.ForeColor;
        }
        private void UCDesignBase_FontChanged(object sender, EventArgs e)
        {
            myConfig.Font = this.Font;
        }

        private void ApplyUIText()
        {
            MenuItemSetup.Text = UFIDA_Retail_DualView.RES_STR_CONTROL_UCDesignBase_MenuItemSetup_Text;
        }
    }
}
