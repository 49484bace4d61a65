/*
 * Polls a card reader once a second and raises cardScannedEvent when it reads a card code
 * different from the last one reported. OpenCardScanner gets the device from ReadCardBaseFactory,
 * opens it, and starts the timer only if opening succeeded. Each Tick then runs
 * ReadCardByEquipment, and cardScanningEvent can veto that read. oldCardCode is the shared state
 * that suppresses repeats, so the caller must call ClearOldCardCode before the same card can be
 * reported again. CloseCardScanner closes the device and stops the timer.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.ReadCardEquipment
{
    /// <summary>
    /// 刷卡控件：打开读卡设备后每秒读一次卡，读到新卡号时发出 cardScannedEvent。
    /// </summary>
    public class CardScanner : Component
    {
        /// <summary>
        /// Owns the timer, so Dispose releases the timer together with this component.
        /// </summary>
        private IContainer components = new Container();
        private Timer timer1;
        /// <summary>
        /// Holds the last reported code. It starts empty, so the first non-empty read always counts
        /// as new.
        /// </summary>
        private string oldCardCode = string.Empty;
        private IReadCardBase Icardcom;
        /// <summary>
        /// Gates every poll. OpenCardScanner sets it, and a slow read in ReadCardByEquipment clears
        /// it.
        /// </summary>
        private bool isopenReadEquipment;

        /// <summary>刷卡成功后处理程序</summary>
        public delegate void CardScannedHandler(string cardCode);
        /// <summary>刷卡前程序，返回 false 时本次不读卡</summary>
        public delegate bool CardScanningHandler();

        [Description("刷卡成功后事件")]
        public event CardScannedHandler cardScannedEvent;
        [Description("刷卡前控制事件")]
        public event CardScanningHandler cardScanningEvent;

        public CardScanner()
        {
            timer1 = new Timer(components);
            // At 1000 ms there is one read attempt per second while the timer is enabled.
            timer1.Interval = 1000;
            timer1.Tick += new EventHandler(timer1_Tick);
        }

        public CardScanner(IContainer container)
            : this()
        {
            // Registering with the container makes the container dispose this component.
            container.Add(this);
        }

        /// <summary>打开读卡设备；失败只记日志，由 IsOpened 判断</summary>
        public void OpenCardScanner()
        {
            try
            {
                Icardcom = new ReadCardBaseFactory().GetInstance();
                isopenReadEquipment = Icardcom.OpenEquipment();
                // If OpenEquipment returns false, the timer stays off and no reads happen.
                timer1.Enabled = isopenReadEquipment;
            }
            catch (Exception e)
            {
                // After an exception, isopenReadEquipment and the timer keep their previous state,
                // so callers should check IsOpened.
                Logger.WriteLine("CardScanner无法初始化读卡器，错误：" + e.ToString());
            }
        }

        private void timer1_Tick(object sender, EventArgs e)
        {
            ReadCardByEquipment();
        }

        /// <summary>设备自动读卡；同一张卡只报一次，直到 ClearOldCardCode</summary>
        private void ReadCardByEquipment()
        {
            if (!isopenReadEquipment || Icardcom == null)
            {
                return;
            }
            // A handler that returns false skips only this tick; the next tick asks again.
            if (cardScanningEvent != null && cardScanningEvent() == false)
            {
                return;
            }
            // The timing covers only the GetStoredCardNum call.
            DateTime startReadTime = DateTime.Now;
            string strCardInfo = "";
            string cardCode = "";
            Icardcom.GetStoredCardNum(ref strCardInfo, ref cardCode);
            // For example, if three ticks read "A", "A" and "B", A is reported once and B once. An
            // empty code is never reported.
            if (cardCode != "" && cardCode != oldCardCode)
            {
                Icardcom.Equipmentbeep(10);
                oldCardCode = cardCode;
                if (cardScannedEvent != null)
                {
                    cardScannedEvent(cardCode);
                }
            }
            else if ((DateTime.Now - startReadTime).TotalSeconds > 2)
            {
                isopenReadEquipment = false;
                RetailMessageBox.Show("读卡时间过长提示");
            }
        }

        /// <summary>清空存放的卡号，以待刷同一卡号</summary>
        public void ClearOldCardCode()
        {
            oldCardCode = string.Empty;
        }

        /// <summary>关闭读卡设备</summary>
        public void CloseCardScanner()
        {
            if (Icardcom != null)
            {
                try
                {
                    if (isopenReadEquipment)
                    {
                        Icardcom.CloseAllEuipment();
                    }
                }
                catch (Exception e)
                {
                    Logger.WriteLine("CardScanner无法关闭读卡器，错误：" + e.ToString());
                }
            }
            // The timer is stopped even when Icardcom is null or closing threw.
            timer1.Enabled = false;
        }

        /// <summary>刷卡器是否已打开</summary>
        [Browsable(false)]
        public bool IsOpened
        {
            get { return isopenReadEquipment; }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
