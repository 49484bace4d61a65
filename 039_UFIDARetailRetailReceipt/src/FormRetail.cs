/*
 * Holds the state of the retail sales form as fields: the panels, grids, shortcut buttons and
 * labels of its layout, background workers and a timer, hooks for a digital scale, a card reader
 * and a line display, VIP member details kept as strings, cash-code amounts kept as doubles, and
 * integers for paging. None of these fields has an initializer, so each holds its type's default
 * (null, false or zero) until other code assigns it. Dispose releases the components container on
 * an explicit dispose and then passes control to the base Form.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Components;
using UFIDA.Retail.Discount;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.NPos;
using UFIDA.Retail.NPos.DigitalScale;
using UFIDA.Retail.ReadCardEquipment;

namespace UFIDA.Retail.RetailReceipt
{
	public partial class FormRetail : Form, ICheckableForm, IDataWindow
	{
		/// <summary>
		/// Being const, the value 78 is fixed at compile time and copied into each place that uses
		/// it, so it cannot be changed while the program runs.
		/// </summary>
		private const int iShortCutWidth = 78;

		/// <summary>
		/// Container that Dispose releases; if it is never assigned it stays null, and Dispose then
		/// skips it.
		/// </summary>
		private IContainer components;

		private Panel top;

		private FlowLayoutPanel leftUp;

		private Panel GroupItemPick;

		public Panel RetailInfo;

		private Panel bill_bottom;

		private Panel MainFrame;

		private Panel ItemInfoPanel;

		private FlowLayoutPanel RowBtnLeft;

		public Panel PanelVipInfo;

		private Panel LeftPanel;

		private FlowLayoutPanel leftDown;

		public Panel RowEditPanel;

		private FlowLayoutPanel btn_down;

		private FlowLayoutPanel PicPanel;

		private FlowLayoutPanel topleft;

		private PictureBox LogoPic;

		private FlowLayoutPanel topRightTop;

		private FlowLayoutPanel topRightDown;

		private System.Windows.Forms.Label SysDate;

		private TableLayoutPanel headInfoPanel;

		public UControlDataGrid myGridView;

		private UControlShowTextNew ucRetailInfo;

		private BackgroundWorker backgroundWorker1;

		private BackgroundWorker backWorkerForOnLine;

		private FlowLayoutPanel ItemPanel;

		private FlowLayoutPanel flowLayoutPanel1;

		private PictureBox picItem;

		private TableLayoutPanel tableLayoutPanel1;

		private System.Windows.Forms.Label label1;

		private TableLayoutPanel VIPPanel;

		public UControlLabelInfo VIPCustNameLab;

		public UControlLabelInfo VIPLevel;

		public UControlLabelInfo VIPPoint;

		public System.Windows.Forms.Label StatusLab;

		private UControlShortCutNew btnGridDown;

		private UControlShortCutNew btnGridUp;

		private UControlShortCutNew btnGridLeft;

		private UControlShortCutNew btnGridRight;

		public System.Windows.Forms.Label staPrintlab;

		public UControlLabelInfo vipCardCodeLab;

		private System.Windows.Forms.Panel panel1;

		private System.Windows.Forms.Panel HeadPanel;

		private System.Windows.Forms.FlowLayoutPanel flowLayoutPanel2;

		private UControlShortCutNew btndown1;

		private UControlShortCutNew btnup1;

		private System.Windows.Forms.Panel StroeNamePanel;

		private System.Windows.Forms.Panel GridViewPanel;

		private FlowLayoutPanel GridDirectionPanel;

		private TableLayoutPanel tableLayoutPanel2;

		private BackgroundWorker backgroundWorker2;

		private System.Windows.Forms.TabControl tabControlRight;

		private System.Windows.Forms.TabPage tabItem;

		private System.Windows.Forms.TabPage tabPromotion;

		private System.Windows.Forms.Panel ItemSelect;

		public System.Windows.Forms.Panel groupItemPicker;

		private System.Windows.Forms.Panel PromotionSelect;

		public UTextInfo VipSearchTxtBox;

		public UButton VipSearchBtn;

		public URefControl VipSearchTxt;

		private Panel search_down;

		private Panel panel3;

		public URefControl refItem;

		private Panel panel4;

		private Panel panel5;

		private System.Windows.Forms.Timer timer2;

		public bool isGathering;

		public IDigitalScale digitalScale;

		public bool showStocuQuantity;

		private string fdecVipDiscountRate;

		private string fintWechatID;

		private string fchrOpenID;

		private string fchrVipMobilePhone;

		private string fchrPointBalance;

		private string fchrVipCustomerName;

		private string fchrVipCardClassName;

		private bool fintCard;

		private bool isChecked;

		private bool isVipFromOwe;

		/// <summary>
		/// The cash-code amounts below start at 0.0, and the cash-code strings start at null until
		/// assigned.
		/// </summary>
		private double iBalance;

		private double CashCodeTopGatheringMoney;

		private double CashCodeBeforeMoney;

		private double CashCodeBeforeDisMoney;

		private string CashCodeMobilePhone;

		private string CashCodeMemo;

		private string CashCode;

		private CardScanner cardScanner1;

		private bool TimerTranFlag;

		public ReadCardBaseFactory cardcom;

		public IReadCardBase Icardcom;

		public bool isopenReadEquipment;

		private bool m_blnOK;

		private IDiscount objIDiscount;

		private int currentRow;

		private ILineDisplayControlExt disPlayControl;

		private ReturnType curReturnType;

		/// <summary>
		/// Static, so one value is shared by every FormRetail instance in the process, and a date
		/// set through one form is seen by all the others.
		/// </summary>
		private static DateTime dtCurVouchDate;

		private bool printOnOff;

		public int GridViewLineCount;

		private bool isFillItem;

		private bool pickUpSelfDoing;

		private bool changeNoDoing;

		private bool isWXPayBack;

		public bool CancelAllExecPromotion;

		private System.Drawing.Font fontBillDate;

		private System.Drawing.Font fontShortCut;

		private System.Drawing.Font fontTotal;

		private FontApplier fontManager;

		private bool systemPrintOnOff;

		private bool isSaleByVipPoint;

		private bool IsReSetHead;

		private int row;

		private int col;

		/// <summary>
		/// These public paging counters all start at zero and can be read or changed by code
		/// outside the form.
		/// </summary>
		public int iPrvPageItemCount;

		public int iCurPageItemCount;

		public int iMaxItemOnePage;

		public int iMaxCountALine;

		public int iCurIndex;

		public int iCurPageIndex;

		public int iMaxPages;

		private List<XmlNode> shortCutList;

		public UNumbericText uc3;

		public UControlShortCutNew ucQuantityAdd;

		public UControlShortCutNew ucQuantitySub;

		private bool IsMoveCursor;

		private int ItemInfoPageNum;

		private double LineCount;

		private bool isLastInfoPage;

		private bool ItemFillControl;

		/// <summary>
		/// Public tables that stay null until assigned, so readers must allow for null before the
		/// first assignment.
		/// </summary>
		public DataTable DoneBack;

		public DataTable DoneSale;

		private UFrmItemPicker frmItemPicker;

		private UFrmPromotionPicker frmPromotionPicker;

		public bool isSaleBack;

		private bool showHelp;

		private bool workerDone;

		private System.Windows.Forms.PictureBox picAnimation;

		private CallBack resultCallBack;

		private DigitalScaleDataChangeDelegate DigitalScaleDataChangeHandler;

		private bool isExistReferData;

		public bool deleteVipRestoreDiscount;
		/// <summary>
		/// Standard Form dispose pattern: disposing is true when called through Dispose(), and
		/// false when called from the finalizer.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			// Managed objects are touched only on the explicit path, because during finalization
			// the container may already have been collected; the null check covers a form whose
			// container was never assigned.
			if (disposing && components != null)
			{
				components.Dispose();
			}
			// Runs on both paths and after the container is released, so the base Form's own
			// handle and resources are freed whether or not components existed.
			base.Dispose(disposing);
		}
	}
}
