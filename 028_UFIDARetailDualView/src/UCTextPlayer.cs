/*
 * Shows configured text either as a fixed label or as rows that scroll upward and fade out near
 * the top. Assigning a config, changing design mode or the Load event runs Init, which measures
 * one character and sets the timer, and then PlayTextList, which picks the mode from how many
 * texts there are. In scrolling mode GetStringRows cuts the texts into rows, and Start resets a
 * pixel offset. Each timer tick then lowers the offset by one and repaints, and the Paint handler
 * draws the visible rows through a warped path. A single advertisement text also gets a company
 * logo, chosen from the receipt template settings.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Globalization;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Utility;
using System.Drawing.Text;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.DualView
{
    public class UCTextPlayer : UCDesignBase
    {
        #region 字段区域
        #region 模板文件相关
        float iTextPosition = 2;//指定文字字符串的起始打印位置
        /// <summary>
        /// Replaced by the Config setter; LoadConfigFile sets its Interval before the base load
        /// runs.
        /// </summary>
        UCTextConfig myConfig = new UCTextConfig();
        #endregion
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Vertical layout format, used only when measuring in vertical mode; Init sets it to null
        /// in horizontal mode.
        /// </summary>
        private StringFormat sFormat;
        /// <summary>
        /// 设置字体的大小
        /// </summary>
        private float iFontSize;
        /// <summary>
        /// 画图面
        /// </summary>
        private Graphics g;
        
        /// <summary>
        /// Reused by every GetLogo call and loaded again from the receipt template each time.
        /// </summary>
        private System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();
        //播放时间间隔计时器
        private System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer();
        /// <summary>
        /// Display rows built by GetStringRows; the paint loop walks them from last to first.
        /// </summary>
        private string[] m_text = new string[0];
        /// <summary>
        /// Pixel shift added to the Y position of each row; it drops by one per tick, so the rows
        /// move up.
        /// </summary>
        private int m_scrollingOffset;
        /// <summary>
        /// Width kept by the top edge of the warp, in percent; at 100 the top edge spans the full
        /// width and the text is not narrowed.
        /// </summary>
        private int m_topPartSizePercent = 100;
        /// <summary>
        /// Font used to draw the rows, and its Size is the spacing between rows; the Config setter
        /// replaces it with the configured font.
        /// </summary>
        private System.Drawing.Font m_font = new System.Drawing.Font("宋体", 18, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
        #endregion
        /// <summary>
        /// 构造函数
        /// </summary>
        public UCTextPlayer()
        {
            InitializeComponent();
            //解决闪屏问题
            this.SetStyle(ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer, true);
        }

        #region 属性
        /// <summary>
        /// 获取或设置一个值，指示控件是否处于设计模式。
        /// </summary>
        /// <value><c>true</c> if design model; otherwise, <c>false</c>.</value>
        public override bool DesignModel
        {
            get
            {
                return base.DesignModel;
            }
            set
            {
                // Running Init and PlayTextList again applies the new mode at once, because
                // PlayTextList checks DesignModel when it enables the timer.
                base.DesignModel = value;
                Init();
                PlayTextList();
            }
        }

        /// <summary>
        /// 使用myConfig设置播放间隔
        /// </summary>
        public override void LoadConfigFile()
        {
            // Sets the default interval before the base load runs; Init multiplies it by 4, so 5
            // gives a 20 ms timer tick.
            myConfig.Interval = 5;
            //底层还是读取了控件xml
            base.LoadConfigFile();
        }

        /// <summary>
        /// 基类方法，获取或设置UCTextPlayer配置
        /// </summary>
        /// <value>The config.</value>
        public override UCBaseConfig Config
        {
            get
            {
                // A zero width or height in the config is filled from the current control size
                // before the config is returned, so callers see real dimensions.
                if (myConfig.Width == 0)
                {
                    myConfig.Width = Width;
                }
                if (myConfig.Height == 0)
                {
                    myConfig.Height = Height;
                }
                return myConfig;
            }
            set
            {
                // A null config is ignored and the current one is kept. Any other value must be a
                // UCTextConfig, or the cast throws InvalidCastException after the base has already
                // taken the value.
                if (value != null)
                {
                    base.Config = value;
                    myConfig = (UCTextConfig)value;
                    m_font = myConfig.Font;
                    Init();
                    PlayTextList();
                }
            }
        }
        #endregion

        #region 方法区域
        /// <summary>
        /// Prepares measuring and timing state for PlayTextList; reading Handle creates the window
        /// handle if there is none yet. iFontSize is one character's height plus 2 in horizontal
        /// mode, or its width in vertical layout plus 2, and GetStringRows uses it as the space one
        /// character needs.
        /// </summary>
        private void Init()
        {
            Refresh();
            iTextPosition = 2;
            g = Graphics.FromHwnd(Handle);

            if (myConfig != null && myConfig.TextDirection == TextPlayDirection.vertical)
            {
                sFormat = new StringFormat();
                sFormat.FormatFlags = StringFormatFlags.DirectionVertical;
                iFontSize = g.MeasureString("用", myConfig.Font, Width, sFormat).Width + 2;
            }
            else
            {
                sFormat = null;
                iFontSize = g.MeasureString("用", myConfig.Font).Height + 2;
            }

            // The config interval times 4, in milliseconds; this overwrites any value set earlier
            // through the Interval property.
            timer.Interval = myConfig.Interval*4;
        }

        /// <summary>
        /// Hooks the tick handler once, at load, then builds the display from the current config.
        /// </summary>
        private void UCTextPlayer_Load(object sender, EventArgs e)
        {
            timer.Tick += timer_Tick;
            Init();
            PlayTextList();
        }

        /// <summary>
        /// 单据模板文件
        /// </summary>
        private void GetXmlDocument()
        {
            string templateName = "单据_零售单模板";
            try
            {
                // Builds DataPath\xml\Receipt\<template file>.xml; any failure while building the
                // path or loading is swallowed, and GetLogo goes on with whatever xmlDoc holds.
                string fileName = string.Format("{0}\\xml\\Receipt\\{1}.xml", Tools.GetStringSysPara("DataPath"), Tools.GetTemplateFile(templateName));
                xmlDoc.Load(fileName);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Returns the logo shown beside an advertisement text, or null. If IsDefaultLogo is
        /// exactly the string True, the bundled image for the UI culture is used: ZH-CN in any
        /// letter case gets the Chinese file and any other culture gets the English one. Otherwise
        /// the custom logo from MakeLogoPic is used.
        /// </summary>
        private Image GetLogo()
        {
            GetXmlDocument();
            if (xmlDoc != null)
            {
                XmlNode logoNode = xmlDoc.SelectSingleNode("Root/CorpLogo");
                if (logoNode != null)
                {
                    string corpLogo = logoNode.Attributes["IsDefaultLogo"].Value;
                    if (corpLogo.Equals("True"))
                    {
                        CultureInfo _currentCulture = new CultureInfo(SysPara.GetString("UICultureName"));
                        var sName = _currentCulture.Name.ToUpper() == "ZH-CN" ? "Comlogo_Ch.png" : "Comlogo_En.png";
                        return GetImage(sName);
                    }
                    else
                    {
                        Image logoImage = MakeLogoPic();
                        if (logoImage != null)
                        {
                            return logoImage;
                        }
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Looks in an Images folder inside the parent of the startup folder; for example, startup
        /// D:\App\Bin gives D:\App\Images\&lt;name&gt;. Any failure, including a missing file,
        /// yields null, and the returned image keeps its file open for as long as the image lives.
        /// </summary>
        private Image GetImage(string ImageName)
        {
            try
            {
                var directoryInfo = new DirectoryInfo(Application.StartupPath);//要取得工程路径
                var imagePath_psPos = directoryInfo.Parent.FullName + "\\Images\\" + ImageName;
                var image = Image.FromFile(imagePath_psPos);
                return image;//not dispose
            }
            catch (Exception ex)
            {
                return null;
            }
        }

        /// <summary>
        /// Uppercases DataPath and replaces DATA with Images, so D:\App\Data becomes D:\APP\Images,
        /// and then loads CorpLogo.jpg from there. Returns null when the file is absent or any step
        /// fails.
        /// </summary>
        private Image MakeLogoPic()
        {
            Image imagez = null;
            string pathch = Tools.GetStringSysPara("DataPath");
            pathch = pathch.ToUpper().Replace("DATA", "Images");
            pathch = string.Format("{0}\\{1}.jpg", pathch, "CorpLogo");
            try
            {
                if (!File.Exists(pathch))
                {
                    return imagez;
                }

                FileStream stream = new FileStream(pathch, FileMode.Open);
                Image image1 = Image.FromStream(stream);
                // The clone is made before the stream closes, because an image from FromStream
                // needs its stream for its whole life.
                Image return_Image = image1.Clone() as Image;
                stream.Close();
                //生产根据前端指定的尺寸缩小后的图片
                int height = 57;
                int x = 0;
                int y = 0;
                int width = return_Image.Width;
                int height1 = return_Image.Height;
                int width1 = 116;
                // The whole source image is stretched into a fixed 116 x 57 bitmap, and its aspect
                // ratio is not kept; 116 matches the picture box width used in PlayTextList.
                Image bitmap = new Bitmap(width1, height);
                Graphics g = Graphics.FromImage(bitmap);
                g.InterpolationMode = InterpolationMode.High;
                g.SmoothingMode = SmoothingMode.HighQuality;
                g.Clear(Color.Transparent);
                g.DrawImage(return_Image, new Rectangle(0, 0, width1, height), new Rectangle(x, y, width, height1),
                    GraphicsUnit.Pixel);
                imagez = bitmap;
            }
            catch
            {
                imagez = null;
            }
            return imagez;
        }

        /// <summary>
        /// 播放文字，分两种模式，一种是横向播放，一种是竖直播放
        /// </summary>
        public void PlayTextList()
        {
            // With a null or empty text list nothing changes, and the current controls and timer
            // stay as they are.
            if (myConfig.TextList != null && myConfig.TextList.Length > 0)
            {
                //固定显示 兼容ucpanel多种场合下调用
                if (myConfig.TextList.Length == 1)
                {
                    // Advertisement mode leaves the timer as it was. The label is added before the
                    // logo, so the Fill label takes the space left over by the Left-docked
                    // picture.
                    if (myConfig.PlayerType == TextPlayerType.Advertisement)
                    {
                        Controls.Clear();
                        Label textLabel = new Label();
                        textLabel.Text = myConfig.TextList[0];
                        textLabel.TextAlign = ContentAlignment.MiddleLeft;
                        textLabel.AutoSize = false;
                        textLabel.Dock = DockStyle.Fill;
                        textLabel.ForeColor = myConfig.ForeColor;
                        textLabel.Margin = new Padding(8, 0, 0, 0);
                        Controls.Add(textLabel);
                        //获取一个图片
                        Image iImage = GetLogo();
                        if (iImage != null)
                        {
                            //加载到label左侧
                            PictureBox pbx = new PictureBox();
                            ((ISupportInitialize)pbx).BeginInit(); //begin
                            pbx.Image = iImage;
                            pbx.Width = 116;
                            pbx.Dock = DockStyle.Left;
                            pbx.Margin = new Padding(4, 0, 0, 0);
                            this.Controls.Add(pbx);
                            ((ISupportInitialize)pbx).EndInit(); //end
                        }
                    }
                    else
                    {
                        Controls.Clear();
                        Label textLabel = new Label();
                        textLabel.Text = myConfig.TextList[0];
                        textLabel.TextAlign = ContentAlignment.MiddleCenter;
                        textLabel.AutoSize = false;
                        textLabel.Dock = DockStyle.Fill;
                        textLabel.ForeColor = myConfig.ForeColor;
                        Controls.Add(textLabel);
                        // A single text that is not an advertisement is static, so the timer
                        // stops.
                        timer.Enabled = false;
                    }
                }
                else
                {
                    // Removes the labels of an earlier single-text display, which would otherwise
                    // cover the painted rows.
                    Controls.Clear();
                    //显示广告
                    DrawString(myConfig.TextList);
                    timer.Enabled = (myConfig.TextList.Length > 1 && !DesignModel);//设计模式不滚动
                    // Start moves the offset back, so the rows begin again from below.
                    Start();
                }
            }
        }

        /// <summary>
        /// 时间间隔事件
        /// timer的事件触发显示和参数设置
        /// </summary>
        private void timer_Tick(object sender, EventArgs e)
        {
            // Moves the rows one pixel per tick; with the default 20 ms tick they climb 50 pixels
            // per second.
            m_scrollingOffset--;
            Invalidate();
        }

        /// <summary>
        /// 滚屏
        /// </summary>
        /// <param name="sText"></param>
        private void DrawString(string[] sText)
        {
            // Only rebuilds the rows; the drawing happens in the Paint handler.
            m_text = GetStringRows(sText);
        }

        /// <summary>
        /// 重新绘制窗体
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The paint event args.</param>
        private void palText_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
        {
            try
            {
                e.Graphics.SmoothingMode = SmoothingMode.AntiAlias;

                e.Graphics.FillRectangle(new SolidBrush(BackColor), ClientRectangle);
                var graphicsPath = new GraphicsPath();

                int j = 0;
                for (int i = m_text.Length - 1; i >= 0; i -= 1)
                {
                    // Rows are centred across the width and stacked upward from the bottom edge,
                    // m_font.Size apart. With height 104, size 18, three rows and offset 0, rows
                    // 2, 1 and 0 land at Y 86, 68 and 50.
                    Point p = new Point((int)((this.ClientSize.Width - e.Graphics.MeasureString(m_text[i], this.m_font).Width) / 2), (int)(m_scrollingOffset + this.ClientSize.Height - (m_text.Length - i) * this.m_font.Size));
                    // Only rows at least partly inside the control are added, and j counts them.
                    if (p.Y + this.Font.Size > 0 && p.Y < Height)
                    {
                        graphicsPath.AddString(m_text[i], this.m_font.FontFamily, (int)this.m_font.Style, this.m_font.Size, p, StringFormat.GenericTypographic);
                        j++;
                    }
                }
                // No visible row with a negative offset means every row has left the top, so the
                // offset is reset and the rows start again from below.
                if (j == 0 && m_scrollingOffset < 0)
                {
                    m_scrollingOffset = (int)this.Font.SizeInPoints * m_text.Length;
                }

                // For example, width 306 at 50 percent gives i3 = 153, so the top edge runs from
                // 76 to 230 while the bottom edge spans 0 to 306, which narrows the text toward
                // the top. At 100 percent the corners match the client rectangle.
                int i3 = (int)(Width * m_topPartSizePercent / 100f);
                PointF[] warpPoints = new PointF[4];
                warpPoints[0] = new PointF((Width - i3) / 2, 0);
                warpPoints[1] = new PointF(Width - (Width - i3) / 2, 0);
                warpPoints[2] = new PointF(0, Height);
                warpPoints[3] = new PointF(Width, Height);
                graphicsPath.Warp(warpPoints, this.ClientRectangle, null, WarpMode.Perspective);
                e.Graphics.FillPath(new SolidBrush(ForeColor), graphicsPath);
                graphicsPath.Dispose();
                // Opaque background at the top, fading to transparent at the bottom, painted over
                // the text so rows fade out as they climb.
                using (Brush backBrush = new LinearGradientBrush(new Point(0, 0), new Point(0, Height), Color.FromArgb(255, BackColor), Color.FromArgb(0, BackColor)))
                {
                    e.Graphics.FillRectangle(backBrush, ClientRectangle);
                }
            }
            catch (Exception ex)
            {
                // Drawing errors are logged, and the frame may be left partly drawn rather than
                // throwing out of Paint.
                Logger.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// Flattens all texts into display rows. Each \r\n ends a row and is dropped. A row also
        /// ends when iFontSize times its character count would exceed the width in horizontal mode
        /// or the height in vertical mode. For example, iFontSize 20 and width 306 give 15
        /// characters per row, since 16 characters would need 320. Empty texts add no row.
        /// </summary>
        private string[] GetStringRows(string[] texts)
        {
            List<string> textList = new List<string>();
            for (int i = 0; i < texts.Length; i++)
            {
                var s = texts[i];
                int start = 0;
                int previous = 0;
                int count = s.Length;
                for (int j = 0; j < count; j++)
                {
                    previous = j;
                    // The last character closes the current row with everything from start.
                    if (j == count - 1)
                        textList.Add(s.Substring(start));
                    else if (previous + 1 < s.Length && s.Substring(previous, 2) == "\r\n")
                    {
                        textList.Add(s.Substring(start, previous - start));
                        // Also skips the \n, because the loop's j++ after continue moves past it;
                        // a trailing \r\n therefore adds no empty row.
                        start = j + 2;
                        previous = j = j + 1;
                        continue;
                    }
                    else
                    {
                        if (myConfig.TextDirection == TextPlayDirection.horizon)
                        {
                            if (iFontSize * (previous - start + 1) > this.Width)
                            {
                                textList.Add(s.Substring(start, previous - start));
                                // The character that overflowed becomes the first one of the next
                                // row.
                                start = previous;
                            }
                        }
                        else
                        {
                            if (iFontSize * (previous - start + 1) > this.Height)
                            {
                                textList.Add(s.Substring(start, previous - start));
                                start = previous;
                            }
                        }
                    }
                }
            }
            return textList.ToArray();
        }


        /// <summary>
        /// Timer interval in milliseconds; each Init call replaces it with the config interval
        /// times 4.
        /// </summary>
        public int Interval
        {
            get { return timer.Interval; }
            set { timer.Interval = value; }
        }

        /// <summary>
        /// Same drawing steps as the Paint handler above, but without the exception logging.
        /// </summary>
        private void OnPaint(object sender, System.Windows.Forms.PaintEventArgs e)
        {
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias;

            e.Graphics.FillRectangle(new SolidBrush(BackColor), ClientRectangle);
            var graphicsPath = new GraphicsPath();

            int j = 0;
            for (int i = m_text.Length - 1; i >= 0; i -= 1)
            {
                Point p = new Point((int)((this.ClientSize.Width - e.Graphics.MeasureString(m_text[i], this.m_font).Width) / 2), (int)(m_scrollingOffset + this.ClientSize.Height - (m_text.Length - i) * this.m_font.Size));
                if (p.Y + this.Font.Size > 0 && p.Y < Height)
                {
                    graphicsPath.AddString(m_text[i], this.m_font.FontFamily, (int)this.m_font.Style, this.m_font.Size, p, StringFormat.GenericTypographic);
                    j++;
                }
            }
            if (j == 0 && m_scrollingOffset < 0)
            {
                m_scrollingOffset = (int)this.Font.SizeInPoints * m_text.Length;
            }

            int i3 = (int)(Width * m_topPartSizePercent / 100f);
            PointF[] warpPoints = new PointF[4];
            warpPoints[0] = new PointF((Width - i3) / 2, 0);
            warpPoints[1] = new PointF(Width - (Width - i3) / 2, 0);
            warpPoints[2] = new PointF(0, Height);
            warpPoints[3] = new PointF(Width, Height);
            graphicsPath.Warp(warpPoints, this.ClientRectangle, null, WarpMode.Perspective);
            e.Graphics.FillPath(new SolidBrush(ForeColor), graphicsPath);
            graphicsPath.Dispose();
            using (Brush backBrush = new LinearGradientBrush(new Point(0, 0), new Point(0, Height), Color.FromArgb(255, BackColor), Color.FromArgb(0, BackColor)))
            {
                e.Graphics.FillRectangle(backBrush, ClientRectangle);
            }
        }

        /// <summary>
        /// Pushes the rows down by the control font's point size times the row count, then starts
        /// the timer; for example, 9 points and 4 rows put them 36 pixels below their resting
        /// position.
        /// </summary>
        public void Start()
        {
            m_scrollingOffset = (int)this.Font.SizeInPoints * m_text.Length;
            timer.Start();
        }

        /// <summary>
        /// Halts scrolling but keeps the offset, so calling Start again begins from below rather
        /// than resuming.
        /// </summary>
        public void Stop()
        {
            timer.Stop();
        }

        /// <summary>
        /// Same step as timer_Tick: one pixel up, then a repaint.
        /// </summary>
        private void OnTimerTick(object sender, System.EventArgs e)
        {
            m_scrollingOffset--;
            Invalidate();
        }
        #endregion

        /// <summary>
        /// Releases the designer components only on explicit disposal, then lets the base release
        /// the rest.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer setup: sets the default size and wires Load to UCTextPlayer_Load and Paint to
        /// palText_Paint.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // UCTextPlayer
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Name = "UCTextPlayer";
            this.Size = new System.Drawing.Size(306, 104);
            this.Load += new System.EventHandler(this.UCTextPlayer_Load);
            this.Paint += new System.Windows.Forms.PaintEventHandler(this.palText_Paint);
            this.ResumeLayout(false);

        }
    }
}
