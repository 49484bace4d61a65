/*
 * Keeps printing state for the receipt screen in plain fields with pass-through properties. It
 * holds the last sale and return receipt IDs and numbers, whether the last receipt may be
 * reprinted, the bill date, a printed flag, a hashtable of print data, and the item list to print.
 * CreateNewModelPrint resets only the receipt IDs, numbers, reprint flag, bill date and printed
 * flag. The print data, item list and IsPrintLast keep their values across it.
 */
using System;
using System.Collections;
using UFIDA.Retail.Common;
namespace UFIDA.Retail.Discount
{
    public class ModelPrint
    {
        /// <summary>
        /// 可打印上张小票(为true就显示)
        /// </summary>
        private bool _bCanPrintLastReceipt = false;

        /// <summary>
        /// 上张小票ID;
        /// </summary>
        private string _sLastReceiptId = "";

        /// <summary>
        /// 上张退货小票;
        /// </summary>
        private string _sLastBackReceiptId = "";

        /// <summary>
        /// 上张小票号;
        /// </summary>
        private string _sLastReceiptNo = "";

        /// <summary>
        /// 上张退货小票号;
        /// </summary>
        private string _sLastBackReceiptNo = "";

        /// <summary>
        /// 单据日期
        /// </summary>
        private DateTime _billDate = Tools.CreateBillDate();//2008-12-1获取的是硬件时间，问题为没有定义在界面，无法通过修改系统时间来修改

        /// <summary>
        /// 是否已经打印过(打印过则为true,否则为false)
        /// </summary>
        private bool _IsPrint = false;

        //打印数据信息
        private Hashtable printData = new Hashtable();

        //私有变量：商品数据集
        private ItemData itemData;


        /// <summary>
        /// The constructor does no work; field initializers have already taken a bill date from
        /// Tools.CreateBillDate and created an empty print-data table.
        /// </summary>
        public ModelPrint()
        {
        } 
        /// <summary>
        /// 创建一个新的打印对象，一些状态的初始化
        /// </summary>
        public void CreateNewModelPrint()
        {
            // Clears the previous-receipt references used when reprinting the last ticket.
            this._sLastReceiptId = ""; //停上张重打印时，在初始化末用到

            this._sLastBackReceiptId = "";  //停上张重打印时，在初始化末用到

            this._sLastReceiptNo = "";  //上张票据号   停上张重打印时，在初始化末用到

            this._sLastBackReceiptNo = "";  //上张之前销单号 停上张重打印时，在初始化末用到
            
            this._bCanPrintLastReceipt = false; //存在停上张的按钮状态; 
            
            // A fresh bill date is taken on every reset, so a date stored through BillDate lasts
            // only until the next reset.
            this._billDate = Tools.CreateBillDate(); //单据日期: 时间有问题
            
            // The printed flag goes back to false so the new receipt is treated as not yet
            // printed.
            this._IsPrint = false; //是否已经打印过
        }

        #region 参照的时点
        /// <summary>
        /// 参照的时点(上次参照时还未打印的则是true,否则false)
        /// </summary>
        public bool IsPrintLast
        {
            // Backed by isPrintLast, declared at the end of the class; its initializer runs before
            // the constructor, so it starts false.
            set
            {
                isPrintLast = value;
            }
            get
            {
                return isPrintLast;
            }
        }

        /// <summary>
        /// 小票号属性(属性外部使用与处理上次参照清除重打印设置用到)
        /// </summary>
        public String LastReceiptNo //小票号
        {
            set
            {
                _sLastReceiptNo = value;
            }
            get
            {
                return _sLastReceiptNo;
            }
        }


        /// <summary>
        /// 单据日期属性(属性外部使用与处理上次参照清除重打印设置用到)
        /// </summary>
        public DateTime BillDate //单据日期
        {
            set
            {
                _billDate = value;
            }
            get
            {
                return _billDate;
            }
        }

        #endregion

        #region 小票ID

        /// <summary>
        /// 小票ID属性(属性外部使用与处理上次参照清除重打印设置用到)
        /// </summary>
        public String LastReceiptId //小票ID
        {
            set
            {
                _sLastReceiptId = value;
            }
            get
            {
                return _sLastReceiptId;
            }
        }

        /// <summary>
        /// 退货小票ID属性(属性外部使用与处理上次参照清除重打印设置用到)
        /// </summary>
        public String LastBackReceiptId
        {
            set
            {
                _sLastBackReceiptId = value;
            }
            get
            {
                return _sLastBackReceiptId;
            }
        }

        /// <summary>
        /// 退货小票号属性(属性外部使用与处理上次参照清除重打印设置用到)
        /// </summary>
        public String LastBackReceiptNo
        {
            set
            {
                _sLastBackReceiptNo = value;
            }
            get
            {
                return _sLastBackReceiptNo;
            }
        }

        /// <summary>
        /// 可否打印上一小票属性(可打印为true,否则为false)
        /// </summary>
        public bool CanPrintLastReceipt
        {
            set
            {
                _bCanPrintLastReceipt = value;
            }
            get
            {
                return _bCanPrintLastReceipt;
            }
        }
        /// <summary>
        /// 是否已经打印过属性(打印过为 true，否则为false)
        /// </summary>
        public bool IsPrint
        {
            set
            {
                _IsPrint = value;
            }
            get
            {
                return _IsPrint;
            }
        }

        #endregion
        #region 打印小票属性(打印数据信息的签入签出属性)
       
        /// <summary>
        /// The getter hands out the same Hashtable instance, so callers that add entries change the
        /// stored data directly. The setter replaces the whole table and accepts null.
        /// </summary>
        public Hashtable PrintData
        {
            set
            {
                printData = value;
            }
            get
            {
                return printData;
            }
        }
        #endregion

        /// <summary>
        /// 商品打印列表
        /// </summary>
        public ItemData ItemDataToPrint
        {
            // Stores the given ItemData reference; it stays null until assigned and is not cleared
            // by CreateNewModelPrint.
            set { itemData = value; }
            get { return itemData; }
        }

        /// <summary>
        /// Not reset by CreateNewModelPrint; only the IsPrintLast setter changes it.
        /// </summary>
        bool isPrintLast = false;
    }
}
