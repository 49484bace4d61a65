/*
 * Sets up the dual-screen display editor: the constructor copies the designer's look into each
 * player's Config, Load imports old images into the video player's config and then loads every
 * player's config file, and OK saves them back. The DesignModel property switches between the
 * editable layout and a full preview, reaching every UCDesignBase control through a recursive walk
 * of the control tree. Preview is left with the Escape key or the context menu, which opens only
 * in preview. RefreshForm reads the form's Tag as a data dictionary and switches the players into
 * retail mode when it has entries.
 */
#region 命名空间
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using UFIDA.Retail.DualView.Properties;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
#endregion
namespace UFIDA.Retail.DualView
{
    public partial class FormDualView : Form
    {
        /// <summary>
        /// Drops the last three characters of the startup path before adding the config folder. For
        /// example, "C:\App\bin" becomes "C:\App\" and then "C:\App\Data\XML\Config".
        /// </summary>
        private static string configDir = Path.Combine(Application.StartupPath.Remove(Application.StartupPath.Length - 3), @"Data\XML\Config");
        private static string customImageDir = Path.Combine(configDir, @"Custom\Image");

        private bool designModel = true;
        /// <summary>
        /// Binds null data first so the retail and video players start empty. The appearance values
        /// set in the designer are then copied into each Config, so a config saved before any edit
        /// matches what is on screen.
        /// </summary>
        public FormDualView()
        {
            InitializeComponent();
            this.ApplyUIText();
            this.ucRetail.BindData(null);
            this.ucMain.BindData(null);
            this.ucMain.Config.Font = this.ucMain.Font;
            this.ucHead.Config.BackColor = this.ucHead.BackColor;
            this.ucHead.Config.Font = this.ucHead.Font;
            this.ucHead.Config.ForeColor = this.ucHead.ForeColor;
            this.ucHead.Config.Height = this.ucHead.Height;
            this.ucHead.Config.Width = this.ucHead.Width;

            this.ucText.Config.BackColor = this.ucText.BackColor;
            this.ucText.Config.Font = this.ucText.Font;
            this.ucText.Config.ForeColor = this.ucText.ForeColor;
            this.ucText.Config.Height = this.ucText.Height;
            this.ucText.Config.Width = this.ucText.Width;
            this.SetStyle(ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer, true);
        }

        /// <summary>
        /// 获取或设置设计模式标志（如果为設計模式，則為true； 否則返回false）
        /// </summary>
        public bool DesignModel
        {
            get { return this.designModel; }
            // Besides passing the flag to every player, preview mode hides the button bar and the
            // three splitters so only the content shows.
            set
            {
                this.designModel = value;
                SetDesignModel(this, value);//设置所有UCDesignBase的 设计模式                
                this.palButton.Visible = value;
                this.splitter1.Visible = this.splitter2.Visible = this.splitter3.Visible = value;
            }
        }
        /// <summary>
        /// Stops descending at a UCDesignBase, so that control's own children are not visited.
        /// Other containers are searched recursively. Exceptions from the walk are swallowed.
        /// </summary>
        private void SetDesignModel(Control parent, bool model)
        {
            try
            {
                foreach (Control ControlItem in parent.Controls)
                {
                    if (ControlItem is UCDesignBase)
                        ((UCDesignBase)ControlItem).DesignModel = model;
                    else if (ControlItem.Controls.Count > 0)
                        SetDesignModel(ControlItem, model);
                }
            }
            catch { }
        }
        private void lvItem_ItemDrag(object sender, ItemDragEventArgs e)
        {
            lvItem.DoDragDrop(e.Item, DragDropEffects.Move);
        }

        private void splitContainer1_Panel2_DragEnter(object sender, DragEventArgs e)
        {
            e.Effect = DragDropEffects.Move;
        }

        /// <summary>
        /// Creates a label holding the dragged item's text. The drop point arrives in screen
        /// coordinates, so the panel offset plus the form position is subtracted to place the label
        /// inside the panel.
        /// </summary>
        private void splitContainer1_Panel2_DragDrop(object sender, DragEventArgs e)
        {
            e.Effect = e.AllowedEffect;
            Label lb = new Label();
            lb.AutoSize = true;
            Point cPoint = new Point(spControlMain.Panel2.Left + this.Left, spControlMain.Panel2.Top + this.Top);
            spControlMain.Panel2.Controls.Add(lb);
            lb.Text = ((ListViewItem)e.Data.GetData(typeof(ListViewItem))).Text;
            lb.Location = new Point(e.X - cPoint.X, e.Y - cPoint.Y);
        }

        private void lvItem_DragEnter(object sender, DragEventArgs e)
        {
            e.Effect = DragDropEffects.Move;
        }
        private void splitContainer1_Panel2_MouseDown(object sender, MouseEventArgs e)
        {
            spControlMain.Panel2.GetChildAtPoint(new Point(e.X, e.Y));
        }
        /// <summary>
        /// The Tag must hold a Dictionary&lt;string, object&gt;; any other Tag value is treated as
        /// null. Both players are bound even when it is null. A null or empty dictionary turns
        /// retail mode off on all four players, and any entry turns it on for all four.
        /// </summary>
        public void RefreshForm()
        {
            try
            {
                Dictionary<string, object> dic = Tag as Dictionary<string, object>;
                ucRetail.BindData(dic);
                ucMain.BindData(dic);
                if (dic == null || dic.Count == 0)
                {
                    ucHead.IsRetail = false;
                    ucText.IsRetail = false;
                    ucRetail.IsRetail = false;
                    ucMain.IsRetail = false;
                }
                else
                {
                    ucHead.IsRetail = true;
                    ucText.IsRetail = true;
                    ucRetail.IsRetail = true;
                    ucMain.IsRetail = true;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                Logger.WriteLine(ex.StackTrace);
            }
            Refresh();
            lvItem.Refresh();
            lvItem.Update();
        }
        private void btnClose_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        private void btnPreview_Click(object sender, EventArgs e)
        {
            DesignModel = false;
        }
        /// <summary>
        /// 右键菜单 退出预览
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void MenuItemExit_Click(object sender, EventArgs e)
        {
            if (!DesignModel)
            {
                DesignModel = true;
            }
        }
        /// <summary>
        /// Cancelling the menu while in design mode means it only appears during preview, where it
        /// is the one way back apart from Escape.
        /// </summary>
        private void contextMenuStrip_Opening(object sender, CancelEventArgs e)
        {
            e.Cancel = this.DesignModel;
        }

        /// <summary>
        /// Escape is intercepted before normal key handling so preview can be left even when a
        /// child control has focus. The key is still passed on to the base class.
        /// </summary>
        protected override bool ProcessCmdKey(ref Message msg, System.Windows.Forms.Keys keyData)
        {
            if (!DesignModel && keyData == Keys.Escape)
            {
                DesignModel = true;
            }
            return base.ProcessCmdKey(ref msg, keyData);
        }

        /// <summary>
        /// Buttons are disabled while saving so a second click cannot start another save. They are
        /// enabled again whether or not the save succeeded.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            this.Cursor = Cursors.WaitCursor;
            this.btnOk.Enabled = this.btnPreview.Enabled = false;
            try
            {
                SaveConfig(this);
                RetailMessageBox.ShowInformation("保存成功！");
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_DualView.RES_STR_INFO_0007, ex.Message));
            }
            this.Cursor = Cursors.Default;
            this.btnOk.Enabled = this.btnPreview.Enabled = true;
            // The system parameter "DualViewForm" holds another FormDualView instance. It is
            // reloaded so it shows the settings just saved.
            object o = SysPara.GetSysPara("DualViewForm");
            if (o != null && !string.IsNullOrEmpty(o.ToString()))
            {
                (o as FormDualView).ViewLoad();
            }
        }
        /// <summary>
        /// UpdateConfig runs first so the imported images are already written to the video player's
        /// config file before ViewLoad reads every config file.
        /// </summary>
        private void FormDualView_Load(object sender, EventArgs e)
        {
            UpdateConfig();
            this.ViewLoad();
        }

        /// <summary>
        /// The text players are given their content type (store name for the header, promotion info
        /// for the side panel) and start playing before the configs load. A load failure shows a
        /// warning, and design mode is still applied to all four players afterwards.
        /// </summary>
        public void ViewLoad()
        {
            this.Cursor = Cursors.WaitCursor;
            btnOk.Enabled = btnPreview.Enabled = false;
            ((UCTextConfig)this.ucHead.Config).PlayerType = TextPlayerType.StoreName;
            ((UCTextConfig)this.ucText.Config).PlayerType = TextPlayerType.PromotionInfo;
            ucHead.PlayTextList();
            ucText.PlayTextList();
            try
            {
                LoadConfig(this);
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_DualView.RES_STR_INFO_0008, ex.Message));
            }
            try
            {
                this.ucHead.DesignModel = this.designModel;
                this.ucText.DesignModel = this.designModel;
                this.ucRetail.DesignModel = this.designModel;
                this.ucMain.DesignModel = this.designModel;
            }
            catch (Exception)
            {
            }
            this.Cursor = Cursors.Default;
            btnOk.Enabled = btnPreview.Enabled = true;
        }
        /// <summary>
        /// Uses the same walk as SetDesignModel: each UCDesignBase loads its own config file, and
        /// other containers are searched recursively.
        /// </summary>
        private void LoadConfig(Control parent)
        {
            foreach (Control ControlItem in parent.Controls)
            {
                if (ControlItem is UCDesignBase)
                    ((UCDesignBase)ControlItem).LoadConfigFile();
                else if (ControlItem.Controls.Count > 0)
                    LoadConfig(ControlItem);
            }
        }
        private void SaveConfig(Control parent)
        {
            foreach (Control ControlItem in parent.Controls)
            {
                if (ControlItem is UCDesignBase)
                    ((UCDesignBase)ControlItem).SaveConfigToFile();
                else if (ControlItem.Controls.Count > 0)
                    SaveConfig(ControlItem);
            }
        }

        /// <summary>
        /// Lets the video player release its resources, then forces a collection.
        /// </summary>
        private void FormDualView_FormClosing(object sender, FormClosingEventArgs e)
        {
            ucMain.CleanUp();
            System.GC.Collect();
        }

        /// <summary>
        /// Reads the video player's binary config file (named after ucMain). If it deserializes to
        /// a UCImageConfig that holds images, each image is moved into the video player's file
        /// list. A missing file, a failed read, or a file holding another type ends the method with
        /// no change.
        /// </summary>
        private void UpdateConfig()
        {
            UCImageConfig cfg = null;

            // 用此方法，避免配置文件被用户损坏，引起的错误
            string file = string.Format(@"{0}\Data\XML\Config\Custom\{1}.cfg", Application.StartupPath.Substring(0, Application.StartupPath.Length - 3), ucMain.Name);
            if (File.Exists(file))
            {
                Stream stream = null;
                IFormatter formatter = null;
                try
                {
                    formatter = new BinaryFormatter();
                    stream = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                    cfg = formatter.Deserialize(stream) as UCImageConfig;
                }
                catch { return; }
                finally
                {
                    if (stream != null)
                    {
                        stream.Close();
                        stream.Dispose();
                    }
                    formatter = null;
                }
                if (cfg == null) return;
                if (cfg.ImageList.Count > 0)
                {
                    int i = 0;
                    // The counter starts at 1 for every image, so the third image always maps to
                    // 图像3.jpg. An image whose relative path is already in the list is skipped
                    // without being saved again, so running this on every load does not duplicate
                    // entries.
                    foreach (Image img in cfg.ImageList)
                    {
                        i++;
                        if (!Directory.Exists(customImageDir))
                        {
                            Directory.CreateDirectory(customImageDir);
                        }
                        string imgFile = Path.Combine(customImageDir, string.Format(@"图像{0}.jpg", i));
                        string fileName = Path.GetFileName(imgFile);
                        if (!((UCVideoConfig)this.ucMain.Config).FileList.Contains(Path.Combine(@"Custom\Image", fileName)))
                        {
                            img.Save(imgFile, System.Drawing.Imaging.ImageFormat.Jpeg);
                            ((UCVideoConfig)this.ucMain.Config).FileList.Add(Path.Combine(@"Custom\Image", fileName));//保存相对路径，便于转移机器
                        }
                    }
                    // Saving here writes the updated file list back before LoadConfig reads the
                    // file.
                    this.ucMain.SaveConfigToFile();
                }
            }
        }

        /// <summary>
        /// Replaces the designer's captions with the resource strings.
        /// </summary>
        private void ApplyUIText() {
            btnOk.Text = UFIDA_Retail_DualView.RES_STR_CONTROL_FormDualView_btnOk_Text;
            btnPreview.Text = UFIDA_Retail_DualView.RES_STR_CONTROL_FormDualView_btnPreview_Text;
            MenuItemExit.Text = UFIDA_Retail_DualView.RES_STR_CONTROL_FormDualView_MenuItemExit_Text;
            Text = UFIDA_Retail_DualView.RES_STR_CONTROL_FormDualView_Text;
        }
    }
}
