/*
 * A TreeView is preloaded with three 16×16 icons. The DataSet constructor also builds a two-level
 * tree: a fixed root node and one child per row of the DataSet's first table, with the child's
 * text from fchrReferName and its Tag from fchrReferID. The other two constructors set up only the
 * image list and add no nodes.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Data;
using System.Windows.Forms;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// Summary description for ExTreeView.
    /// </summary>
    public class ExTreeView: System.Windows.Forms.TreeView
    {
        /// <summary>
        /// Set only by the DataSet constructor and read only by InitOwner.
        /// </summary>
        System.Data.DataSet m_oInitDs;
        private System.Windows.Forms.ImageList imgList;

        public ExTreeView()
        {
            InitializeComponent();
            //
            // Preload treeview imagelist
            //
            InitImageList();
            ImageList = imgList;
        }

        /// <summary>
        /// The image list is assigned before InitOwner so that the image indexes the nodes use
        /// already refer to loaded icons.
        /// </summary>
        public ExTreeView(System.Data.DataSet InitDs)
        {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();
            m_oInitDs = InitDs;
            //
            // Preload treeview imagelist
            //
            InitImageList();
            ImageList = imgList;
            InitOwner(true);
        }

        public ExTreeView(string InitStr)
        {
            InitializeComponent();
            //
            // Preload treeview imagelist
            //
            InitImageList();
            ImageList = imgList;
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
        }

        #region Component Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            // 
            // ExTreeView
            // 
        }
        //初始化Tree结构
        private void InitOwner( bool IsDataSet )
        {
            // The root's Tag is an empty string, and it shows icon 0 whether or not it is
            // selected.
            TreeNode RootNode = Nodes.Add("参照模板目录");
            RootNode.Tag = "";
            RootNode.ImageIndex = 0;
            RootNode.SelectedImageIndex = 0;			
            TreeNode GatherParentNode;
            // When the DataSet has no tables, the tree keeps only the root.
            if (m_oInitDs.Tables.Count <= 0)
            {
                return;
            }
            foreach (DataRow dr in m_oInitDs.Tables[0].Rows)
            {
                // Each row becomes a direct child of the root. The child shows icon 1 normally and
                // icon 2 when selected, and its ID is stored in Tag as a string. A missing column
                // throws during construction.
                GatherParentNode = RootNode.Nodes.Add(dr["fchrReferName"].ToString());
                GatherParentNode.ImageIndex = 1;
                GatherParentNode.SelectedImageIndex = 2;
                GatherParentNode.Tag = dr["fchrReferID"].ToString();
            }
        }
        //初始化Image列表
        private void InitImageList()
        {
            // The icons are read from fixed file paths in this order. Positions 0, 1 and 2 must
            // match the ImageIndex values InitOwner uses. Image.FromFile throws if a file cannot
            // be read, so construction fails.
            imgList = new System.Windows.Forms.ImageList();
            imgList.ImageSize = new System.Drawing.Size(16,16);
            imgList.Images.Add(Image.FromFile("E:\\vs7\\csharp\\UDRP.Retail.Receipt\\UFIDA.Retail.Components\\CDROM02.ICO"));
            imgList.Images.Add(Image.FromFile("E:\\vs7\\csharp\\UDRP.Retail.Receipt\\UFIDA.Retail.Components\\Book01a.ICO"));
            imgList.Images.Add(Image.FromFile("E:\\vs7\\csharp\\UDRP.Retail.Receipt\\UFIDA.Retail.Components\\Book01b.ICO"));            
        }
        #endregion
    }
}
