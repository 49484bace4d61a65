/*
 * Holds the state for a dialog that edits the extra fields of one retail detail line. That line
 * reaches the form through ParentRow, whose setter also caches the line's retail and e-commerce
 * detail IDs. IsECOrder, IsReferData and IsUniteItem read columns of the same row, so they only
 * give true after ParentRow has been set. Tables of serial numbers, saving card numbers and e-gift
 * token numbers sit beside the dialogs used to enter them. The constructor builds the designer
 * controls, applies UI text, then restyles the form.
 */
using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Discount;

namespace UFIDA.Retail.RetailReceipt
{
    public partial class frmFreeItems : UFormBase
    {
        /// <summary>
        /// Because it is static, this table is shared by every instance of the form rather than
        /// belonging to one dialog.
        /// </summary>
        public  static System.Data.DataTable dtOldSerialNo;//自选记录旧的序列号
        //输入序列号对话框
        private UFIDA.Retail.Components.frmSerialNo dlgSerialNo;
        /// <summary>
        /// Unlike the static old-value table above, this one is per instance, so each form holds
        /// its own entered serials.
        /// </summary>
        public System.Data.DataTable dtPreSerialNo;//对话框中已经录入的序列
        public static System.Data.DataTable dtOldSavingCardNO;//自选记录旧储值卡编码
        //储值卡对话框
        private UFIDA.Retail.Components.frmSavingCardNO dlgSavingCardNO;
        public System.Data.DataTable dtPreSavingCardNO;//对话框中已经录入的储值卡卡号
        private bool isSavingCard;

        public static System.Data.DataTable dtOldGiftToKenNO;//自选记录旧电子卡券编码
        //输入电子卡对话框
        private UFIDA.Retail.Components.frmUnSerialGiftToKenNo dlgGiftToKenNO;
        public System.Data.DataTable dtPreGiftToKenNO;//对话框中已经录入的电子卡券
        private bool isGiftToKen;

        private bool isSerialno;
        private int iBackRule;
        /// <summary>
        /// Read and written only through ParentFormRetail.
        /// </summary>
        private FormRetail formRetail;
        private bool isSN;
        private bool isGiftToken;
        private bool isElecGiftToken;//电子卡券标记发放方式
        private int iPresentType;

        private System.ComponentModel.IContainer components;
        private UFIDA.Retail.Components.UTextInfo txtMemo;
        private UFIDA.Retail.Components.URefControl cmbProMode;
        private System.Data.DataRow _parentRow;
        private System.Windows.Forms.DataGrid _parentGrid;
        private URefControl refPos;
        private int intTabIndex;
        private int intMaxTop;
        private ImageList imageList1;
        private UFIDA.Retail.Components.UButton btnStockQuantity = new UFIDA.Retail.Components.UButton();
        private UFIDA.Retail.Components.UButton btnOk = new UFIDA.Retail.Components.UButton();
        private UFIDA.Retail.Components.UButton btnCal = new UFIDA.Retail.Components.UButton();
        public UFIDA.Retail.Discount.ItemData itemData;
        //记录对应零售明细的序号,对应零售明细中的flotRowNo
        public int iCurrentRowIndex = -1;
        private UFIDA.Retail.Components.UButton btnLeft = new UFIDA.Retail.Components.UButton();
        private UFIDA.Retail.Components.UButton btnRight = new UFIDA.Retail.Components.UButton();

        //对应的零售明细ID
        private string retailVouchDetailID = string.Empty;
        //对应的电商订单明细ID
        private string ecOrderDetailID = string.Empty;
        public bool isOnlyPos = false;
        private int iAddHeight;
        #region Properties

        public FormRetail ParentFormRetail
        {
            get
            {
                return formRetail;
            }
            set
            {
                formRetail = value;
            }
        }
        #region 单据是否是从电商订单处理过来
        /// <summary>
        /// 单据是否是从电商订单处理过来
        /// </summary>
        private bool IsECOrder
        {
            get
            {
                bool isOrder = false;
                // With no row assigned, the result is false.
                if (this.ParentRow != null)
                {
                    // Either the plain or the DRP e-commerce detail ID is enough; an empty string
                    // in both columns gives false.
                    if (Tools.GetStringColumnValue(this.ParentRow["fchrECOrderDetailID"]).Length > 0
                        || Tools.GetStringColumnValue(this.ParentRow["fchrDRPECOrderDetailID"]).Length > 0)
                    {
                        isOrder = true;
                    }
                }
                return isOrder;
            }
        }
        #endregion

        #region 单据是否是参照退货
        /// <summary>
        /// 数量为负且有参照的零售明细ID时为参照退货
        /// </summary>
        private bool IsReferData
        {
            get
            {
                bool isRefer = false;
                // For example, quantity -2 with a referenced detail ID gives true, while quantity
                // 0 or 3 gives false because only negative quantities qualify.
                if ((ParentRow != null) &&
                    (Tools.GetDblColumnValue(ParentRow["flotQuantity"]) < 0))
                {
                    // DBNull.ToString() returns an empty string, so a database null here counts as
                    // no reference.
                    if (!string.IsNullOrEmpty(ParentRow["fchrCoRetailDetailID"].ToString()))
                        isRefer = true;
                }
                return isRefer;
            }
        }
        #endregion

        #region 一物一码
        /// <summary>
        /// 单据是否是一物一码传过来的
        /// </summary>
        private bool IsUniteItem
        {
            get
            {
                bool isUniItem = false;
                // Only a model value of exactly 0 gives true, and a null row gives false.
                if ((ParentRow != null) && Tools.GetIntColumnValue(ParentRow["ftinItemModel"]) == 0)
                {
                    isUniItem = true;
                }
                return isUniItem;
            }
        }
        #endregion
        
        #endregion

        /// <summary>
        /// 库存量表格控件
        /// </summary>
        private UFIDA.Retail.Components.UCGridStockQuantity objUCGridStockQuantity = new UFIDA.Retail.Components.UCGridStockQuantity();

        /// <summary>
        /// 初始高度
        /// </summary>
        private int initHeight = -99;

        /// <summary>
        /// 是否可见物料库存控件,判断重新绘制图形
        /// </summary>
        private int isInit = 1;

        /// <summary>
        /// 用于记录库存量是从哪个POS取得的
        /// </summary>
        private string stockQuantityPosID = string.Empty;
        /// <summary>
        /// Panel container that is used to paint gradient background.
        /// </summary>
        private Panel pnContainer = new Panel();
        #region Initialization

        /// <summary>
        /// InitializeComponent must run first, because the lines below override properties that the
        /// designer code sets.
        /// </summary>
        public frmFreeItems()
        {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();
            ApplyUIText();
            // The designer sets both BackColor and TransparencyKey to Silver. Replacing BackColor
            // here means the form body no longer matches the key colour, so it is not drawn
            // transparent.
            this.BackColor = Color.WhiteSmoke;
            // Double buffering reduces flicker when the Paint handler wired in InitializeComponent
            // redraws the form.
            this.SetStyle(ControlStyles.OptimizedDoubleBuffer, true);
        }


        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // The component container, which owns imageList1, is released only on an explicit
            // dispose, not from a finalizer.
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
        }

        #endregion

        #region OS 生成的代码

        /// <summary>
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmFreeItems));
            this.imageList1 = new System.Windows.Forms.ImageList(this.components);
            this.BottomPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.Size = new System.Drawing.Size(642, 150);
            // 
            // btnClose
            // 
            this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnClose.Location = new System.Drawing.Point(588, 0);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(230, 187);
            this.btnCancel.Visible = false;
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(125, 187);
            this.btnOK.Visible = false;
            // 
            // BottomPanel
            // 
            this.BottomPanel.Location = new System.Drawing.Point(0, 178);
            this.BottomPanel.Margin = new System.Windows.Forms.Padding(0);
            this.BottomPanel.Size = new System.Drawing.Size(650, 57);
            // 
            // imageList1
            // 
            this.imageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
            this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList1.Images.SetKeyName(0, "");
            this.imageList1.Images.SetKeyName(1, "");
            // 
            // frmFreeItems
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.Silver;
            this.BackgroundImage = null;
            this.BorderColor = System.Drawing.SystemColors.Control;
            this.CancelButton = this.btnClose;
            this.ClientSize = new System.Drawing.Size(650, 235);
            this.ControlBox = false;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmFreeItems";
            this.RightToLeftLayout = true;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.Text = "录入明细其他项";
            this.TransparencyKey = System.Drawing.Color.Silver;
            this.Load += new System.EventHandler(this.frmFreeItems_Load);
            this.Paint += new System.Windows.Forms.PaintEventHandler(this.frmFreeItems_Paint);
            this.Shown += new System.EventHandler(this.frmFreeItems_Shown);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.frmFreeItems_FormClosed);
            this.BottomPanel.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion

        /// <summary>
        /// Write-only; the value is kept in _parentGrid.
        /// </summary>
        public System.Windows.Forms.DataGrid ParentGridDetail
        {
            set
            {
                _parentGrid = value;
            }
        }
        /// <summary>
        /// 预售状态
        /// </summary>
        public int PresellState
        {
            set
            {
                this.fintPresellState = value;
            }
            get
            {
                return this.fintPresellState;
            }
        }
        /// <summary>
        /// Backing field for PresellState; it starts at 0 until a value is assigned.
        /// </summary>
        private int fintPresellState;

        /// <summary>
        /// 对应的零售明细行
        /// </summary>
        public System.Data.DataRow ParentRow
        {
            get
            {
                return this._parentRow;
            }
            // Assigning null replaces the row but leaves retailVouchDetailID and ecOrderDetailID
            // at their previous values.
            set
            {
                this._parentRow = value;
                if (this._parentRow != null)
                {
                    // Both IDs are read once at assignment, so later edits to the row's columns
                    // are not reflected in these cached fields.
                    this.retailVouchDetailID = Tools.GetStringColumnValue(this._parentRow["fchrRetailVouchDetailID"]);
                    this.ecOrderDetailID = Tools.GetStringColumnValue(this._parentRow["fchrECOrderDetailID"]);
                }
            }
        }

        /// <summary>
        /// 商品ID
        /// </summary>
        public string ProductID
        {
            get
            {
                return this._productID;
            }
            set
            {
                this._productID = value;
            }
        }

        /// <summary>
        /// Starts empty rather than null, so callers reading ProductID before it is set get "".
        /// </summary>
        private string _productID = "";

        /// <summary>
        /// PosName
        /// </summary>
        public string PosName
        {
            get
            {
                return this._posName;
            }
            set
            {
                this._posName = value;
            }
        }
        /// <summary>
        /// Starts empty rather than null, like _productID.
        /// </summary>
        private string _posName = "";
    }
}
