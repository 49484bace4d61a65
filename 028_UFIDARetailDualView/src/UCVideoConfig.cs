/*
 * Serializable settings for an image or video area and its sales grid. A new config plays an empty
 * file list in sequence with interval 30 and shows the grid. The two column maps start null until
 * filled; FormColVisible creates ColumnVisible on its first OK. Members marked Browsable(false)
 * are hidden from the property grid but are still serialized.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;

namespace UFIDA.Retail.DualView
{
    /// <summary>
    /// 图片、视频播放区域的配置，以及其零售信息页（销售明细表格）的设置
    /// </summary>
    [Serializable]
    public class UCVideoConfig : UCBaseConfig
    {
        /// <summary>
        /// 播放顺序
        /// </summary>
        public enum PlayOrder
        {
            Sequence,
            Random
        }

        private List<string> fileList = new List<string>();
        private PlayOrder order = PlayOrder.Sequence;
        private int interval = 30;
        private bool gridVisible = true;
        /// <summary>
        /// A non-generic Hashtable, so its values come back as object and must be cast to bool when
        /// read.
        /// </summary>
        private Hashtable columnVisible;
        /// <summary>
        /// Stays null until assigned, so readers must check it before looking up a width.
        /// </summary>
        private Dictionary<string, int> columnWidth;

        /// <summary>
        /// 播放的文件，为相对于 Data\XML\Config 的路径
        /// </summary>
        [Browsable(false)]
        public List<string> FileList { get { return fileList; } set { fileList = value; } }

        public PlayOrder Order { get { return order; } set { order = value; } }

        /// <summary>
        /// 图片的显示间隔（计时器间隔为其 10 倍毫秒）
        /// </summary>
        public int Interval { get { return interval; } set { interval = value; } }

        /// <summary>
        /// 有零售数据时是否显示销售明细表格
        /// </summary>
        public bool GridVisible { get { return gridVisible; } set { gridVisible = value; } }

        /// <summary>
        /// 表格列名 → 是否可见
        /// </summary>
        [Browsable(false)]
        public Hashtable ColumnVisible { get { return columnVisible; } set { columnVisible = value; } }

        /// <summary>
        /// 表格列名 → 列宽
        /// </summary>
        [Browsable(false)]
        public Dictionary<string, int> ColumnWidth { get { return columnWidth; } set { columnWidth = value; } }
    }
}
