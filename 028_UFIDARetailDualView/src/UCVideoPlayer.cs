/*
 * A user control that rotates a configured list of images and videos in a panel through a
 * DirectShow filter graph, and can also show the current sale lines with quantity and amount
 * totals. The configuration object supplies the file list, play order, interval and grid settings;
 * Init rebuilds the file list view from it and PlayFileList starts the first file. A 100 ms timer
 * moves to the next file whenever the shared status becomes Stopped, which happens in WndProc when
 * a video reports completion, or in the picture timer after a still image has been shown long
 * enough. BindData copies sale rows and totals into the grid and the total labels on both tabs.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Data;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Collections;
using UFIDA.Retail.DualView.Properties;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.DualView
{
    public partial class UCVideoPlayer : UCDesignBase
    {
        /// <summary>
        /// Remove drops the last three characters of the startup path, so a path such as C:\App\bin
        /// becomes C:\App\ and the config folder is resolved under it. Entries in the file list are
        /// stored relative to this folder, for example Custom\Image\a.jpg.
        /// </summary>
        private static string configDir = System.IO.Path.Combine(Application.StartupPath.Remove(Application.StartupPath.Length - 3), "Data\\XML\\Config");
        private static string imageDir = System.IO.Path.Combine(configDir, "Image");
        private static string customImageDir = System.IO.Path.Combine(configDir, "Custom\\Image");
        private static string customVideoDir = System.IO.Path.Combine(configDir, "Custom\\Video");
        /// <summary>
        /// Position in the configured file list of the file now playing; Init resets it to 0 and
        /// timer_Tick advances it.
        /// </summary>
        private int fileIndex = 0;
        /// <summary>
        /// Drives rotation: every tick checks whether the current file has stopped and, if so,
        /// plays the next one.
        /// </summary>
        private Timer timer = new Timer();
        /// <summary>
        /// Counts display time for still images; timer1_Tick stops it and marks the file Stopped
        /// after more than 100 ticks.
        /// </summary>
        private Timer picTimer = new Timer();
        private Random rnd = new Random();
        /// <summary>
        /// Number of picture-timer ticks since that timer was last enabled; reset to 0 when the
        /// limit is passed.
        /// </summary>
        private int count = 0;
        private const int WM_APP = 0x8000;
        /// <summary>
        /// Private window message that the filter graph posts to this control; 0x8000 + 1 gives
        /// 0x8001, which WndProc matches.
        /// </summary>
        private const int WM_GRAPHNOTIFY = WM_APP + 1;
        private const int EC_COMPLETE = 0x01;
        /// <summary>
        /// Combined in Play as 0x40000000 | 0x02000000 = 0x42000000, making the video window a
        /// child of panel1 that clips its own children.
        /// </summary>
        private const int WS_CHILD = 0x40000000;
        private const int WS_CLIPCHILDREN = 0x02000000;
        private System.ComponentModel.ComponentResourceManager resources;
        // 定义变量
        private QuartzTypeLib.FilgraphManager m_objFilterGraph;
        /// <summary>
        /// All the interfaces below are casts of the same filter graph object, so CleanUp clears
        /// them before the underlying COM object is released.
        /// </summary>
        private QuartzTypeLib.IBasicAudio m_objBasicAudio;
        private QuartzTypeLib.IVideoWindow m_objVideoWindow;
        private QuartzTypeLib.IMediaEvent m_objMediaEvent;
        private QuartzTypeLib.IMediaEventEx m_objMediaEventEx;
        private QuartzTypeLib.IMediaPosition m_objMediaPosition;
        private QuartzTypeLib.IMediaControl m_objMediaControl;
        private enum MediaStatus { None, Stopped, Paused, Running };
        /// <summary>
        /// Shared handshake between the player and the timers: Play sets Running, and WndProc,
        /// timer1_Tick, CleanUp or a failed Play set Stopped, which timer_Tick takes as the cue to
        /// start the next file.
        /// </summary>
        private MediaStatus m_CurrentStatus = MediaStatus.None;
        /// <summary>
        /// Grid data source; the Retail table is created and attached to this set in
        /// UCVideoPlayer_Load and refilled by BindData.
        /// </summary>
        private DataSet dsRetail = new DataSet();
        private DataTable dtRetail = new DataTable();
        /// <summary>
        /// Starts as an empty configuration, and the Config setter only replaces it with a non-null
        /// value.
        /// </summary>
        private UCVideoConfig myConfig = new UCVideoConfig();

        public UCVideoPlayer()
        {
            // ApplyUIText must run after InitializeComponent because it writes to the controls
            // created there.
            this.InitializeComponent();
            this.ApplyUIText();
            this.resources = new System.ComponentModel.ComponentResourceManager(typeof(UCVideoPlayer));
        }
        #region DesignModel
        /// <summary>
        /// 设计模式
        /// </summary>
        [System.ComponentModel.Description("设计模式")]
        public override bool DesignModel
        {
            get { return base.DesignModel; }
            set
            {
                // Changing the mode reruns Init, which shows the file list only in design mode,
                // restarts playback from the first file and switches the tab headers on or off.
                base.DesignModel = value;
                this.Init();
                this.PlayFileList();
                this.ShowTabPageTitle();
            }
        }
        #endregion

        public override bool IsRetail
        {
            set
            {
                base.IsRetail = value;
                // The sale grid tab (index 1) is chosen only for retail use with the grid enabled;
                // otherwise the video tab is shown.
                if (this.IsRetail && this.myConfig.GridVisible)
                {
                    this.ctcRetail.SelectedIndex = 1;
                }
                else
                {
                    this.ctcRetail.SelectedIndex = 0;
                }
            }
            get
            {
                return base.IsRetail;
            }
        }

        public override void LoadConfigFile()
        {
            // The interval is set to 30 before the base load, so it stays 30 unless the loaded
            // configuration supplies a value; Init multiplies it by 10 to get a 300 ms picture
            // tick.
            this.myConfig.Interval = 30;
            base.LoadConfigFile();

            if (this.myConfig != null)
            {
                if (!this.myConfig.GridVisible)
                {
                    // With the grid disabled, the grid tab is hidden and the video tab is selected
                    // and shown.
                    this.dataGridViewRetail.Visible = false;
                    this.ctcRetail.TabPages[1].Hide();
                    this.ctcRetail.SelectedIndex = 0;
                    this.ctcRetail.TabPages[0].Show();
                }
                else
                {
                    if (this.myConfig.ColumnVisible == null)
                    {
                        this.myConfig.ColumnVisible = new Hashtable();
                    }
                    if (this.myConfig.ColumnVisible != null)
                    {
                        foreach (DictionaryEntry entry in this.myConfig.ColumnVisible)
                        {
                            // Any stored value other than the text true, in any letter case, hides
                            // the column; keys are column names such as ColPrice.
                            this.dataGridViewRetail.Columns[entry.Key.ToString()].Visible = (entry.Value.ToString().ToLower() == "true") ? true : false;
                        }
                    }
                }
                // Saved widths are applied only to columns that are visible at this point, after
                // the visibility settings above.
                if (this.myConfig.ColumnWidth != null)
                {
                    foreach (DataGridViewColumn c in this.dataGridViewRetail.Columns)
                    {
                        if (c.Visible && this.myConfig.ColumnWidth.ContainsKey(c.Name))
                        {
                            // Tools.GetIntColumnValue turns the stored entry into the int width
                            // that the column needs.
                            c.Width = Tools.GetIntColumnValue(this.myConfig.ColumnWidth[c.Name]);
                        }
                    }
                }
            }
        }

        #region Config
        /// <summary>
        /// 组件配置对象
        /// </summary>
        public override UCBaseConfig Config
        {
            get
            {
                // A zero width or height is treated as not yet set and filled with the control's
                // current size, for example 490 by 459 from the designer.
                if (this.myConfig.Width == 0)
                {
                    this.myConfig.Width = this.Width;
                }
                if (this.myConfig.Height == 0)
                {
                    this.myConfig.Height = this.Height;
                }
                return this.myConfig;
            }
            set
            {
                // A null value is ignored and the current configuration stays; any non-null value
                // must be a UCVideoConfig or the cast throws InvalidCastException.
                if (value != null)
                {
                    base.Config = value;
                    this.myConfig = (UCVideoConfig)value;
                    // Init rebuilds the file list and resets the position, so playback restarts
                    // from the first file of the new configuration.
                    this.Init();
                    this.PlayFileList();
                }
            }
        }

        #region Init()
        /// <summary>
        /// 初始化
        /// </summary>
        private void Init()
        {
            try
            {
                // The file list and its splitter are only visible in design mode, where files can
                // be added or removed.
                this.lvFileList.Visible = this.splitter1.Visible = this.DesignModel;

                if (this.myConfig != null)
                {
                    // The list view and its image list are cleared together so each item's
                    // ImageIndex matches the image added for it.
                    this.fileIndex = 0;
                    this.lvFileList.Items.Clear();
                    this.imageListForLv.Images.Clear();
                    foreach (string s in this.myConfig.FileList)
                    {
                        ListViewItem lvi = new ListViewItem(Path.GetFileName(s));
                        Image img = null;
                        string ext = Path.GetExtension(s).ToUpper();
                        try
                        {
                            // The check is on the upper-cased extension, so .wmv and .WMV both
                            // count as video; every other extension is treated as an image and
                            // loaded as its own thumbnail.
                            if (ext != ".AVI" && ext != ".MPG" && ext != ".MPEG" && ext != ".WMV")
                            {
                                img = Image.FromFile(Path.Combine(configDir, s));
                            }
                            else
                            {
                                img = Resources.video;
                            }

                        }
                        catch
                        {
                            // A file that cannot be read as an image falls back to the title
                            // resource, so the item still appears in the list.
                            img = Resources.title;
                        }
                        if (img == null)
                        {
                            img = Resources.title;
                        }
                        // The Tag keeps the config-relative path; the delete and preview handlers
                        // combine it with configDir.
                        lvi.Tag = s;
                        this.imageListForLv.Images.Add(img);
                        lvi.ImageIndex = this.imageListForLv.Images.Count - 1;
                        this.lvFileList.Items.Add(lvi);
                        img.Dispose();
                    }

                    // With the default interval of 30 this gives 300 ms per tick, so an image is
                    // shown for about 101 × 300 ms ≈ 30 s before timer1_Tick marks it Stopped.
                    this.picTimer.Interval = this.myConfig.Interval * 10;

                    this.tableLayoutPanelRetail.BackColor = this.myConfig.BackColor;
                    this.tableLayoutPanelRetail.ForeColor = this.myConfig.ForeColor;
                }
            }
            catch { }
        }
        #endregion
        #endregion

        private void UCVideoPlayer_Load(object sender, EventArgs e)
        {
            // Timer handlers are attached only outside the Visual Studio designer, so rotation
            // never runs there.
            if (!this.DesignMode)
            {
                this.timer.Interval = 100;
                this.timer.Tick += new EventHandler(timer_Tick);

                this.picTimer.Interval = 100;
                this.picTimer.Tick += new EventHandler(timer1_Tick);
            }
            dtRetail.TableName = "Retail";
            DataColumn colItemCode = new DataColumn("ItemCode");
            DataColumn colItemName = new DataColumn("ItemName");
            DataColumn colUnitName = new DataColumn("UnitName");
            DataColumn colQuantity = new DataColumn("Quantity", Type.GetType("System.Double"));
            DataColumn colPrice = new DataColumn("Price", Type.GetType("System.Double"));
            DataColumn colAmount = new DataColumn("Amount", Type.GetType("System.Double"));
            DataColumn colQuotePrice = new DataColumn("QuotePrice", Type.GetType("System.Double"));

            // Each column is added only if missing, so a second Load does not add duplicates; the
            // names match the DataPropertyName of the designer grid columns.
            if (!this.dtRetail.Columns.Contains("ItemCode"))
            {
                this.dtRetail.Columns.Add(colItemCode);
            }
            if (!this.dtRetail.Columns.Contains("ItemName"))
            {
                this.dtRetail.Columns.Add(colItemName);
            }
            if (!this.dtRetail.Columns.Contains("UnitName"))
            {
                this.dtRetail.Columns.Add(colUnitName);
            }
            if (!this.dtRetail.Columns.Contains("Quantity"))
            {
                this.dtRetail.Columns.Add(colQuantity);
            }
            if (!this.dtRetail.Columns.Contains("Price"))
            {
                this.dtRetail.Columns.Add(colPrice);
            }
            if (!this.dtRetail.Columns.Contains("QuotePrice"))
            {
                this.dtRetail.Columns.Add(colQuotePrice);
            }
            if (!this.dtRetail.Columns.Contains("Amount"))
            {
                this.dtRetail.Columns.Add(colAmount);
            }
            // The table is added to the set once; the grid binds to the set with the table name as
            // DataMember.
            if (!this.dsRetail.Tables.Contains("Retail"))
            {
                this.dsRetail.Tables.Add(this.dtRetail);
            }
            this.dataGridViewRetail.DataSource = this.dsRetail;
            this.dataGridViewRetail.DataMember = this.dtRetail.TableName;

            // Display formats for quantity, prices and amount come from system parameters, so the
            // grid rounds the same way as the total labels.
            this.dataGridViewRetail.Columns["ColQuantity"].DefaultCellStyle.Format = SysPara.FormatQuantity();
            this.dataGridViewRetail.Columns["ColPrice"].DefaultCellStyle.Format = SysPara.FormatPrice();
            this.dataGridViewRetail.Columns["ColQuotePrice"].DefaultCellStyle.Format = SysPara.FormatPrice();
            this.dataGridViewRetail.Columns["ColAmount"].DefaultCellStyle.Format = SysPara.FormatMoney();
        }
        #region dataGridViewRetail_ColumnWidthChanged()
        private void dataGridViewRetail_ColumnWidthChanged(object sender, DataGridViewColumnEventArgs e)
        {
        }
        #endregion


        #region PlayFileList()
        /// <summary>
        /// 播放文件队列
        /// </summary>
        private void PlayFileList()
        {
            try
            {
                // Nothing happens for an empty list; the file at fileIndex, 0 after Init, is
                // played first.
                if (this.myConfig != null && this.myConfig.FileList.Count > 0)
                {
                    // Rotation runs only outside design mode; in design mode the chosen file plays
                    // once and the list stays on it.
                    this.timer.Enabled = this.myConfig.FileList.Count > 0 && !this.DesignModel;
                    this.Play(Path.Combine(configDir, this.myConfig.FileList[this.fileIndex]));
                    string ext = Path.GetExtension(this.myConfig.FileList[this.fileIndex]).ToUpper();
                    // Videos end through the completion event in WndProc, while images need the
                    // picture timer to end their display time.
                    if (ext != ".AVI" && ext != ".MPG" && ext != ".MPEG" && ext != ".WMV")
                    {
                        this.picTimer.Enabled = true;
                    }
                }
            }
            catch { }
        }
        #endregion

        #region ShowTabPageTitle()
        private void ShowTabPageTitle()
        {
            // Tab headers are shown only while designing, so both pages can be reached; at run
            // time the tab control shows just the selected page.
            if (DesignModel)
            {
                this.ctcRetail.HideTabs = false;
            }
            else
            {
                this.ctcRetail.HideTabs = true;
            }
        }
        #endregion

        #region timer_Tick
        private void timer_Tick(object sender, EventArgs e)
        {
            try
            {
                if (this.myConfig != null && this.myConfig.FileList.Count > 0)
                {
                    // A new file starts only when the current one is Stopped; while Running, ticks
                    // do nothing.
                    if (this.m_CurrentStatus == MediaStatus.Stopped)
                    {
                        if (this.myConfig.Order == UCVideoConfig.PlayOrder.Sequence)
                        {
                            // In sequence order the index wraps: with 3 files, index 2 becomes 3,
                            // which is greater than 2, so it goes back to 0.
                            this.fileIndex++;
                            if (this.fileIndex > this.myConfig.FileList.Count - 1)
                            {
                                this.fileIndex = 0;
                            }
                        }
                        else
                        {
                            // Next(0, Count) returns 0 to Count−1, so random order can pick the
                            // same file again.
                            this.fileIndex = rnd.Next(0, this.myConfig.FileList.Count);
                        }
                        this.Play(Path.Combine(configDir, this.myConfig.FileList[this.fileIndex]));
                        string ext = Path.GetExtension(this.myConfig.FileList[this.fileIndex]).ToUpper();
                        if (ext != ".AVI" && ext != ".MPG" && ext != ".MPEG" && ext != ".WMV")
                        {
                            this.picTimer.Enabled = true;
                        }
                    }
                }
                else
                {
                    // With no files left the rotation timer switches itself off; PlayFileList
                    // enables it again.
                    timer.Enabled = false;
                }
            }
            catch
            {
                // Any failure while starting the next file stops rotation until PlayFileList
                // enables the timer again.
                this.timer.Enabled = false;
            }
        }
        #endregion

        #region timer1_Tick
        private void timer1_Tick(object sender, EventArgs e)
        {
            this.count++;
            // The limit is passed on the 101st tick; marking the file Stopped lets timer_Tick move
            // on at its next 100 ms tick.
            if (this.count > 100)
            {
                this.picTimer.Enabled = false;
                this.count = 0;
                this.m_CurrentStatus = MediaStatus.Stopped;
            }
        }
        #endregion


        #region menuItemAddFile_Click(添加文件)
        private void menuItemAddFile_Click(object sender, EventArgs e)
        {
            OpenFileDialog dialog = new OpenFileDialog();
            // The filter must stay in label|pattern pairs separated by |, or setting Filter throws
            // ArgumentException; the resource strings appended below continue it.
            string filter = "JPEG(*.JPG;*.JPEG;*.JPE;*.JFIF)|*.JPG;*.JPEG;*.JPE;*.JFIF|GIF(*.GIF)";
            filter += UFIDA_Retail_DualView.RES_STR_INFO_0034;
            filter += UFIDA_Retail_DualView.RES_STR_INFO_0035;
            filter += UFIDA_Retail_DualView.RES_STR_INFO_0036;
            filter += UFIDA_Retail_DualView.RES_STR_INFO_0037;
            dialog.Filter = filter;
            dialog.Multiselect = true;

            if (DialogResult.OK == dialog.ShowDialog())
            {
                foreach (string file in dialog.FileNames)
                {
                    string fileName = Path.GetFileName(file);

                    // A file whose name is already listed as a Custom\Image entry is reported and
                    // skipped.
                    if (this.myConfig.FileList.Contains(Path.Combine("Custom\\Image", fileName)))
                    {
                        MessageBox.Show(string.Format(UFIDA_Retail_DualView.RES_STR_INFO_0063, fileName), UFIDA_Retail_DualView.RES_STR_INFO_0006, MessageBoxButtons.OK, MessageBoxIcon.Information);
                        continue;
                    }
                    string desFile = string.Empty;
                    Image img = null;
                    ListViewItem lvi = new ListViewItem(fileName);
                    string ext = Path.GetExtension(file).ToUpper();
                    try
                    {
                        // Selected files are copied, overwriting any file of the same name, into
                        // Custom\Image or Custom\Video under the config folder, and the config
                        // list records the relative path.
                        if (ext != ".AVI" && ext != ".MPG" && ext != ".MPEG" && ext != ".WMV")
                        {
                            if (!Directory.Exists(customImageDir))
                            {
                                Directory.CreateDirectory(customImageDir);
                            }
                            desFile = Path.Combine(customImageDir, fileName);
                            File.Copy(file, desFile, true);
                            // Loading the copied image both gives the thumbnail and raises an
                            // exception for an unreadable file, which skips it before it is added
                            // to the list.
                            img = Image.FromFile(desFile);

                            this.myConfig.FileList.Add(Path.Combine("Custom\\Image", fileName));
                            lvi.Tag = Path.Combine("Custom\\Image", fileName);
                        }
                        else
                        {
                            if (!Directory.Exists(customVideoDir))
                            {
                                Directory.CreateDirectory(customVideoDir);
                            }
                            desFile = Path.Combine(customVideoDir, fileName);
                            File.Copy(file, desFile, true);
                            img = Resources.video;

                            this.myConfig.FileList.Add(Path.Combine("Custom\\Video", fileName));
                            lvi.Tag = Path.Combine("Custom\\Video", fileName);
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failed copy or load is logged and only that file is skipped; the
                        // others are still added.
                        UFIDA.Retail.Utility.Logger.WriteLine(ex.Message);
                        continue;
                    }
                    this.imageListForLv.Images.Add(img);
                    lvi.ImageIndex = this.imageListForLv.Images.Count - 1;
                    this.lvFileList.Items.Add(lvi);
                    img.Dispose();
                }
                // The configuration is saved once after all files, then playback restarts at the
                // current position.
                this.SaveConfigToFile();
                this.PlayFileList();
            }

        }
        #endregion

        private void lvFileList_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Delete)
            {
                // The Delete key runs the same confirmed delete as the menu item; the handler does
                // not use its arguments.
                this.menuItemDelFile_Click(null, null);
            }
        }

        #region menuItemDelFile_Click(删除文件)
        private void menuItemDelFile_Click(object sender, EventArgs e)
        {
            if (DialogResult.OK == MessageBox.Show(UFIDA_Retail_DualView.RES_STR_INFO_0009, UFIDA_Retail_DualView.RES_STR_INFO_0006, MessageBoxButtons.OKCancel, MessageBoxIcon.Question))
            {
                foreach (ListViewItem item in this.lvFileList.SelectedItems)
                {
                    string fileName = (string)item.Tag;
                    try
                    {
                        // Playback is stopped and the graph released before the file is deleted,
                        // since the playing file may be the one being removed; the status is left
                        // Stopped, so a running rotation timer moves to another file on its next
                        // tick.
                        this.CleanUp();
                        object oFormState = SysPara.GetSysPara("DualViewForm");
                        GC.Collect();
                        // Clearing the attributes removes a read-only flag that would otherwise
                        // make File.Delete fail.
                        File.SetAttributes(Path.Combine(configDir, fileName), FileAttributes.Normal);
                        File.Delete(Path.Combine(configDir, fileName));
                    }
                    catch (Exception)
                    {
                    }
                    // The entry is removed from the list view and the configuration even if
                    // deleting the file from disk failed.
                    this.lvFileList.Items.Remove(item);
                    this.myConfig.FileList.Remove(fileName);
                }
                // Saved once after all selected items are handled.
                this.SaveConfigToFile();
            }
        }
        #endregion

        private void lvImageList_SelectedIndexChanged(object sender, EventArgs e)
        {
            try
            {
                if (this.lvFileList.SelectedItems.Count > 0)
                {
                    // Selecting an item plays it at once as a preview; errors from Play are
                    // ignored here.
                    this.Play(Path.Combine(configDir, (string)this.lvFileList.SelectedItems[0].Tag));
                }
            }
            catch { }
        }

        #region BindData
        /// <summary>
        /// 绑定销售数据
        /// </summary>
        /// <param name="dcData"></param>
        public void BindData(Dictionary<string, object> dcData)
        {
            string tblSaleMoney = string.Empty;
            string tblQuantity = string.Empty;
            // Null or empty input takes the else branch and resets the grid and totals to zero.
            if (dcData != null && dcData.Count != 0)
            {
                foreach (KeyValuePair<string, object> entry in dcData)
                {
                    // RetailInfo carries the sale lines as a DataTable; its f-prefixed source
                    // columns are copied into the grid's own column names below, so a source table
                    // missing one of them throws.
                    if (entry.Key.ToString() == "RetailInfo")
                    {
                        DataTable source = entry.Value as DataTable;
                        if (source != null)
                        {
                            // Old rows are cleared and committed before refilling, so the grid
                            // never shows a mix of old and new lines.
                            dtRetail.Rows.Clear();
                            dtRetail.AcceptChanges();
                            dataGridViewRetail.Refresh();
                            dataGridViewRetail.Update();
                            foreach (DataRow dr in source.Rows)
                            {
                                DataRow newDr = dtRetail.NewRow();
                                newDr["ItemCode"] = dr["fchrItemCode"];
                                newDr["ItemName"] = dr["fchrItemName"];
                                newDr["UnitName"] = dr["fchrUnitName"];
                                newDr["Quantity"] = dr["flotQuantity"];
                                newDr["Price"] = dr["flotPrice"];
                                newDr["QuotePrice"] = dr["flotQuotePrice"];
                                newDr["Amount"] = dr["flotMoney"];

                                dtRetail.Rows.Add(newDr);
                            }
                            // Accepting changes leaves every new row Unchanged, so the next Clear
                            // starts from a committed table.
                            dtRetail.AcceptChanges();
                            dsRetail.AcceptChanges();
                        }
                    }
                    else if (entry.Key.ToString() == "FactSellMoneyTotal")
                    {
                        // Totals arrive as separate entries and are turned into text for the
                        // labels; a missing entry leaves its labels unchanged.
                        tblSaleMoney = Tools.GetStringColumnValue(entry.Value);
                    }
                    else if (entry.Key.ToString() == "QuantityTotal")
                    {
                        tblQuantity = Tools.GetStringColumnValue(entry.Value);
                    }
                }
                if (dtRetail.Rows.Count > 0)
                {
                    // The last row, normally the line just entered, is selected and its first
                    // visible cell made current, which scrolls the grid to it; a hidden column
                    // cannot hold the current cell, hence the Visible check.
                    this.dataGridViewRetail.Rows[dtRetail.Rows.Count - 1].Selected = true;

                    foreach (DataGridViewColumn col in this.dataGridViewRetail.Columns)
                    {
                        if (col.Visible)
                        {
                            this.dataGridViewRetail.CurrentCell = dataGridViewRetail.Rows[dtRetail.Rows.Count - 1].Cells[col.Index];
                            break;
                        }
                    }
                }
                if (!string.IsNullOrEmpty(tblSaleMoney))
                {
                    // Both tabs have their own total labels, and each pair gets the same text.
                    this.lblAmount.Text = tblSaleMoney;
                    this.lblAmount1.Text = tblSaleMoney;
                }
                if (!string.IsNullOrEmpty(tblQuantity))
                {
                    this.lblQuantity.Text = tblQuantity;
                    this.lblQuantity1.Text = tblQuantity;
                }
            }
            else
            {
                this.dtRetail.Rows.Clear();
                // Zero is formatted with the same system formats as the grid, for example 0.00
                // with a two-decimal format.
                this.lblQuantity.Text = System.Convert.ToDouble(0).ToString(SysPara.FormatQuantity());
                this.lblAmount.Text = System.Convert.ToDouble(0).ToString(SysPara.FormatMoney());
                this.lblQuantity1.Text = System.Convert.ToDouble(0).ToString(SysPara.FormatQuantity());
                this.lblAmount1.Text = System.Convert.ToDouble(0).ToString(SysPara.FormatMoney());
            }
        }
        #endregion

        #region Play
        /// <summary>
        /// 播放
        /// </summary>
        private void Play(string fileName)
        {
            try
            {
                //关闭已打开的视频、图片
                this.CleanUp();
                // A new graph is built for every file; RenderFile picks the filters for the file
                // and throws if it cannot be rendered.
                this.m_objFilterGraph = new QuartzTypeLib.FilgraphManager();
                this.m_objFilterGraph.RenderFile(fileName);

                this.m_objBasicAudio = this.m_objFilterGraph as QuartzTypeLib.IBasicAudio;

                // 设置显示窗口
                this.m_objVideoWindow = this.m_objFilterGraph as QuartzTypeLib.IVideoWindow;
                // The video window is made a child of panel1 and sized to its client area, so
                // playback appears inside the panel.
                this.m_objVideoWindow.Owner = (int)this.panel1.Handle;
                this.m_objVideoWindow.WindowStyle = WS_CHILD | WS_CLIPCHILDREN;
                this.m_objVideoWindow.SetWindowPosition(this.panel1.ClientRectangle.Left, this.panel1.ClientRectangle.Top, this.panel1.ClientRectangle.Width, this.panel1.ClientRectangle.Height);

                // 从窗口获取接口
                this.m_objMediaEvent = this.m_objFilterGraph as QuartzTypeLib.IMediaEvent;
                this.m_objMediaEventEx = this.m_objFilterGraph as QuartzTypeLib.IMediaEventEx;
                // Graph events are posted to this control as WM_GRAPHNOTIFY, which WndProc handles
                // to detect the end of a video.
                m_objMediaEventEx.SetNotifyWindow((int)this.Handle, WM_GRAPHNOTIFY, 0);
                this.m_objMediaPosition = this.m_objFilterGraph as QuartzTypeLib.IMediaPosition;
                this.m_objMediaControl = m_objFilterGraph;
                this.m_objMediaControl.Run();
                // Running blocks timer_Tick until completion, the picture timer or CleanUp sets
                // Stopped.
                this.m_CurrentStatus = MediaStatus.Running;
            }
            catch (Exception ex)
            {
                UFIDA.Retail.Utility.Logger.WriteLine(ex.Message);
                // On failure the status is set to Stopped so rotation can move on, and the
                // exception is rethrown for the caller's handler.
                this.m_objVideoWindow = null;
                this.m_CurrentStatus = MediaStatus.Stopped;
                throw;
            }
        }
        #endregion

        #region CleanUp
        /// <summary>
        /// 关闭资源
        /// </summary>
        public void CleanUp()
        {
            // 停止播放
            if (this.m_objMediaControl != null)
                this.m_objMediaControl.Stop();
            // Stopped is set even when nothing was playing, so timer_Tick treats the control as
            // idle.
            this.m_CurrentStatus = MediaStatus.Stopped;

            // 撤销通知
            if (this.m_objMediaEventEx != null)
                this.m_objMediaEventEx.SetNotifyWindow(0, 0, 0);

            // 隐藏播放窗口
            if (this.m_objVideoWindow != null)
                this.m_objVideoWindow.Visible = 0;

            // 释放资源
            if (this.m_objMediaControl != null) this.m_objMediaControl = null;
            // The interface fields all refer to the one graph object; they are cleared so nothing
            // uses them after it is released.
            if (this.m_objMediaPosition != null) this.m_objMediaPosition = null;
            if (this.m_objMediaEventEx != null) this.m_objMediaEventEx = null;
            if (this.m_objMediaEvent != null) this.m_objMediaEvent = null;
            if (this.m_objVideoWindow != null) this.m_objVideoWindow = null;
            if (this.m_objBasicAudio != null) this.m_objBasicAudio = null;
            if (this.m_objFilterGraph != null)
            {
                // ReleaseComObject returns the remaining reference count of the wrapper; the loop
                // calls it until that count reaches 0.
                do { }
                while (System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_objFilterGraph) > 0);
                this.m_objFilterGraph = null;
            }
        }
        #endregion
        protected override void WndProc(ref Message m)
        {
            // Only the graph's own message is handled here; all messages, this one included, still
            // go to base.WndProc.
            if (m.Msg == WM_GRAPHNOTIFY)
            {
                try
                {
                    // The loop drains every queued event; GetEvent with a timeout of 0 throws once
                    // the queue is empty, which ends the loop through the empty catch.
                    while (true)
                    {
                        int evCode; 
                        int param1; 
                        int param2;
                        this.m_objMediaEventEx.GetEvent(out evCode, out param1, out param2, 0);
                        // Each event's parameters are freed straight after reading, as the media
                        // event interface requires.
                        this.m_objMediaEventEx.FreeEventParams(evCode, param1, param2);

                        // At the end of a video the graph is stopped and rewound to 0, and the
                        // Stopped status lets timer_Tick start the next file.
                        if (evCode == EC_COMPLETE)
                        {
                            this.m_objMediaControl.Stop();
                            this.m_objMediaPosition.CurrentPosition = 0;
                            this.m_CurrentStatus = MediaStatus.Stopped;
                        }
                    }
                }
                catch (Exception)
                {
                }
            }

            base.WndProc(ref m);
        }

        private void panel1_SizeChanged(object sender, EventArgs e)
        {
            try
            {
                // Keeps the video window fitted to panel1's client area when the panel is resized.
                if (this.m_objVideoWindow != null)
                {
                    this.m_objVideoWindow.SetWindowPosition(this.panel1.ClientRectangle.Left, this.panel1.ClientRectangle.Top, this.panel1.ClientRectangle.Width, this.panel1.ClientRectangle.Height);
                }
            }
            catch { }
        }
        #region ApplyUIText
        private void ApplyUIText()
        {
            // Replaces the designer's fixed text with resource strings; both quantity labels and
            // both amount title labels share one string each.
            menuItemAddImage.Text   =   UFIDA_Retail_DualView.RES_STR_CONTROL_UCVideoPlayer_menuItemAddImage_Text;
	        menuItemDelImage.Text   =   UFIDA_Retail_DualView.RES_STR_CONTROL_UCVideoPlayer_menuItemDelImage_Text;
	        tabPage1.Text   =   UFIDA_Retail_DualView.RES_STR_CONTROL_UCVideoPlayer_tabPage1_Text;
	        tabPage2.Text   =   UFIDA_Retail_DualView.RES_STR_CONTROL_UCVideoPlayer_tabPage2_Text;
	        ColItemCode.HeaderText  =   UFIDA_Retail_DualView.RES_STR_CONTROL_UCVideoPlayer_ColItemCode_HeaderText;
	        ColItemName.HeaderText  =   UFIDA_Retail_DualView.RES_STR_CONTROL_UCVideoPlayer_ColItemName_HeaderText;
	        ColUnitName.HeaderText  =   UFIDA_Retail_DualView.RES_STR_CONTROL_UCVideoPlayer_ColUnitName_HeaderText;
	        ColQuantity.HeaderText  =   UFIDA_Retail_DualView.RES_STR_CONTROL_UCVideoPlayer_ColQuantity_HeaderText;
	        ColPrice.HeaderText     =   UFIDA_Retail_DualView.RES_STR_CONTROL_UCVideoPlayer_ColPrice_HeaderText;
	        ColAmount.HeaderText    =   UFIDA_Retail_DualView.RES_STR_CONTROL_UCVideoPlayer_ColAmount_HeaderText;
	        lblQuantityTitle.Text   =   UFIDA_Retail_DualView.RES_STR_CONTROL_UCVideoPlayer_lblQuantityTitle_Text;
	        lblQuantity.Text        =   UFIDA_Retail_DualView.RES_STR_CONTROL_UCVideoPlayer_lblQuantity_Text;
	        lblQuantity1.Text       =   UFIDA_Retail_DualView.RES_STR_CONTROL_UCVideoPlayer_lblQuantity_Text;
	        lblAmount.Text          =   UFIDA_Retail_DualView.RES_STR_CONTROL_UCVideoPlayer_lblAmount_Text;
	        lblAmountTitle.Text     =   UFIDA_Retail_DualView.RES_STR_CONTROL_UCVideoPlayer_lblAmountTitle_Text;
	        lblAmountTitle1.Text    =   UFIDA_Retail_DualView.RES_STR_CONTROL_UCVideoPlayer_lblAmountTitle_Text;

        }
        #endregion

        /// <summary>
        /// 设置列可见事件
        /// </summary>
        private void menuItemColVisible_Click(object sender, System.EventArgs e)
        {
            FormColVisible setVisible = new FormColVisible();
            setVisible.StartPosition = FormStartPosition.CenterParent;
            // The dialog gets the grid and the shared configuration object, so its changes are
            // made to the same object that SaveConfigToFile later writes.
            setVisible.DataGrid = this.dataGridViewRetail;
            setVisible.VideoConfig = this.myConfig;
            if (DialogResult.OK == setVisible.ShowDialog())
            {
                // After OK the grid's visibility is brought in line with the configuration's
                // GridVisible flag.
                if (this.dataGridViewRetail.Visible != this.myConfig.GridVisible)
                {
                    this.dataGridViewRetail.Visible = this.myConfig.GridVisible;
                }
            }
        }

        public override void SaveConfigToFile()
        {
            // Widths of visible columns are recorded, adding new names and overwriting old ones;
            // hidden columns keep any width saved before, and the base class then writes the
            // configuration.
            if (this.myConfig.ColumnWidth == null)
            {
                this.myConfig.ColumnWidth = new Dictionary<string, int>();
            }
            foreach (DataGridViewColumn c in this.dataGridViewRetail.Columns)
            {
                if (c.Visible)
                {
                    if (!this.myConfig.ColumnWidth.ContainsKey(c.Name))
                    {
                        this.myConfig.ColumnWidth.Add(c.Name, c.Width);
                    }
                    else
                    {
                        this.myConfig.ColumnWidth[c.Name] = c.Width;
                    }
                }
            }
            base.SaveConfigToFile();
        }
    }
}
