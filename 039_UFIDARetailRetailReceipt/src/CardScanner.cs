/*
 * Wraps a card-reader device from ReadCardBaseFactory in a component that polls it with a WinForms
 * timer. OpenCardScanner creates and opens the device and, if opening succeeds, starts a
 * one-second timer. Each tick calls ReadCardByEquipment, which first asks cardScanningEvent for
 * permission, then reads the card number and raises cardScannedEvent when the number is non-empty
 * and differs from the last one reported. oldCardCode holds that last number, so the same card is
 * reported once until ClearOldCardCode empties it. isopenReadEquipment, also exposed by IsOpened,
 * gates each read, and CloseCardScanner closes the device and stops the timer.
 */
using System;
using System.Windows.Forms;
using UFIDA.Retail.Utility;
using UFIDA.Retail.ReadCardEquipment;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 刷卡(VVD)控件
    /// </summary>
    public partial class CardScanner : System.ComponentModel.Component
    {
        #region 成员变量定义...
        /// <summary>
        /// Last card number passed to cardScannedEvent; an equal read is ignored, and an empty
        /// string means nothing has been reported since construction or the last clear.
        /// </summary>
        private string oldCardCode = string.Empty;
        private decimal cardMoney = -1;
        string stringreadcard = "";//读取Vip卡余额存储值卡值
        /// <summary>
        /// 处理读卡器插拔插件运行时错误
        /// </summary>
        ReadCardBaseFactory cardcom;
        /// <summary>
        /// 声明和创建读卡设备对象
        /// </summary>
        IReadCardBase Icardcom;
        /// <summary>
        /// 是否打开读卡器
        /// </summary>
        bool isopenReadEquipment;
        /// <summary>
        /// 定时器停止标记
        /// </summary>
        bool TimerTranFlag = false;
        /// <summary>
        /// 读取到卡的标记
        /// </summary>
        bool isRead = false;
        #endregion

        #region 委托定义...
        /// <summary>
        /// 刷卡成功后处理程序
        /// </summary>
        public delegate void CardScannedHandler(string cardCode);
        /// <summary>
        /// 刷卡前程序
        /// </summary>
        public delegate bool CardScanningHandler();
        #endregion
        /// <summary>
        /// 刷卡成功
        /// </summary>
        [System.ComponentModel.Description("刷卡成功后事件")]
        public event CardScannedHandler cardScannedEvent;
        /// <summary>
        /// 刷卡前事件
        /// </summary>
        [System.ComponentModel.Description("刷卡前控制事件")]
        public event CardScanningHandler cardScanningEvent;

        /// <summary>
        /// 构造函数
        /// </summary>
        public CardScanner()
        {
            InitializeComponent();
        }
        /// <summary>
        ///  构造函数（带参数的构造函数）
        /// </summary>
        /// <param name="container"></param>
        public CardScanner(System.ComponentModel.IContainer container)
        {
            // Adding the component to the container lets the container dispose it together with
            // its owner.
            container.Add(this);
            InitializeComponent();
        }
        /// <summary>
        /// 打开读卡设备
        /// </summary>
        public void OpenCardScanner()
        {
            try
            {

                // If creating or opening the device throws, the error is only logged, no timer is
                // started, and isopenReadEquipment keeps its earlier value, which is false on a
                // fresh component.
                cardcom = new ReadCardBaseFactory();
                Icardcom = cardcom.GetInstance();
                isopenReadEquipment = Icardcom.OpenEquipment();

                if (isopenReadEquipment)
                {
                    timer1.Enabled = true;
                    TimerTranFlag = true;
                    StartTime();
                }
            }
            catch (Exception e)
            {
                Logger.WriteLine("CardScanner无法初始化读卡器，错误：" + e.ToString());
            }
        }
        /// <summary>
        /// 开始读卡计时器
        /// </summary>
        public void StartTime()
        {
            this.timer1.Enabled = true;
            TimerTranFlag = true;
            // With 1000 ms the device is polled about once a second; a WinForms timer ticks on the
            // UI thread, so each read runs there synchronously.
            timer1.Interval = 1000;
            timer1.Tick += new EventHandler(this.timer1_Tick);
        }

        private void timer1_Tick(object sender, EventArgs e)
        {
            ReadCardByEquipment();
        }
        /// <summary>
        /// 设备自动读卡
        /// </summary>
        private void ReadCardByEquipment()
        {
            String strCardInfo = "";
            if (isopenReadEquipment)//如果打开读卡器
            {
                if ((object)Icardcom != null)
                {
                    // A subscriber returning false skips this tick's read, and polling resumes on
                    // the next tick; with several subscribers only the last one's return value
                    // counts.
                    if (cardScanningEvent != null)
                    {
                        if (cardScanningEvent() == false)
                            return;
                    }

                    DateTime startReadTime = DateTime.Now;
                    string ICCardNum = "";
                    // The device fills both ref arguments, but only ICCardNum is used here.
                    Icardcom.GetStoredCardNum(ref strCardInfo, ref ICCardNum);

                    DateTime endReadTime = DateTime.Now;
                    // Example: successive reads "A", "A", "B" raise the event for "A" once and
                    // then for "B"; an empty read never raises it.
                    if (ICCardNum != "" && ICCardNum != oldCardCode)
                    {
                        isRead = true;
                        Icardcom.Equipmentbeep(10);
                        // oldCardCode is updated before the event, so a handler that calls
                        // ClearOldCardCode clears the code just reported.
                        oldCardCode = ICCardNum;
                        this.cardScannedEvent(ICCardNum);
                    }
                    else
                    {
                        int minute = endReadTime.Minute - startReadTime.Minute;
                        int second = endReadTime.Second - startReadTime.Second;

                        if (second > 2 || minute > 1)
                        {
                            // Setting the flag false makes every later tick skip reading, although
                            // the timer keeps running, until OpenCardScanner succeeds again.
                            isopenReadEquipment = false;
                            RetailMessageBox.Show("读卡时间过长提示");
                        }
                    }
                }
                TimerTranFlag = true;
            }
        }

        /// <summary>
        /// 清空存放的卡号，以待刷同一卡号
        /// </summary>
        public void ClearOldCardCode()
        {
            // Once cleared, the next read of the same card is treated as new and reported again.
            if (!string.IsNullOrEmpty(this.oldCardCode))
            {
                this.oldCardCode = string.Empty;
            }
        }
        /// <summary>
        /// 关闭读卡设备
        /// </summary>
        public void CloseCardScanner()
        {
            // Without a device object, because opening was never tried or its creation failed,
            // only the timer is stopped.
            if ((object)Icardcom != null)
            {
                try
                {
                    if (this.isopenReadEquipment)
                    {
                        Icardcom.CloseAllEuipment();
                    }
                }
                catch (Exception e)
                {
                    Logger.WriteLine("CardScanner无法关闭读卡器，错误：" + e.ToString());
                }
            }
            // The timer is disabled whether or not the device closed cleanly.
            this.timer1.Enabled = false;
        }
        /// <summary>
        /// 获取刷卡器是否已打开
        /// </summary>
        [System.ComponentModel.Browsable(false)]
        public bool IsOpened
        {
            // Also becomes false after a slow read in ReadCardByEquipment, not only when opening
            // fails.
            get { return this.isopenReadEquipment; }
        }
    }
}
