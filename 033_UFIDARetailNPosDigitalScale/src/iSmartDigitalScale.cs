/*
 * Drives a scale through a native library. Once Open succeeds, a Windows Forms timer polls the
 * device every 200 ms and each reading is parsed into net and tare text. A net value is published
 * only after the same value has been read on two consecutive polls. Publishing stores it in
 * netWeight, signals autoEvent so a waiting NetWeight getter can return, and raises
 * DigitalScaleDataChangeEvent with the status flags. A Mutex that Open creates and Close closes
 * guards each native call, so Zero and Tare need Open to have run first.
 */
namespace UFIDA.Retail.NPos.DigitalScale {
    using System.Threading;
    using System.Diagnostics;
    using System.Text;
    using System;
    using System.Windows.Forms;
    using UFIDA.Retail.Common;

    internal class iSmartDigitalScale : IDigitalScale {
        /// <summary>
        /// Starts unsignalled and resets after each successful wait, so one published reading
        /// releases at most one NetWeight read.
        /// </summary>
        AutoResetEvent autoEvent = new AutoResetEvent(false);

        #region 底层DLL使用的API
        /// <summary>
        /// All four entry points load from this fixed absolute path; if the library is missing
        /// there, the first call throws.
        /// </summary>
        [System.Runtime.InteropServices.DllImport(@"C:\iSmartSystem\pos_ad_dll.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall, EntryPoint = "read_standard_stdcall", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
        public static extern int read_standard_stdcall(Byte[] str);
        [System.Runtime.InteropServices.DllImport(@"C:\iSmartSystem\pos_ad_dll.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall, EntryPoint = "send_zero_stdcall", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
        public static extern int send_zero_stdcall();
        [System.Runtime.InteropServices.DllImport(@"C:\iSmartSystem\pos_ad_dll.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall, EntryPoint = "send_tare_stdcall", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
        public static extern int send_tare_stdcall(StringBuilder sb);
        [System.Runtime.InteropServices.DllImport(@"C:\iSmartSystem\pos_ad_dll.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall, EntryPoint = "clear_tare_stdcall", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
        public static extern int clear_tare_stdcall(StringBuilder sb);
        #endregion

        private decimal netWeight = 0.000M;
        private DigitalScaleData configData;
        private System.Windows.Forms.Timer timer1;
        private DigitalScaleDataChangeEventHandler DigitalScaleDataChangeHandler;
        /// <summary>
        /// The cached instance returned by DigitalScale(); the public constructor does not touch
        /// it.
        /// </summary>
        private static iSmartDigitalScale digitalScale = null;
        private Mutex mut;

        private bool isOpen = false;
        private DataSendMode sendMode;
        private object tag;
        /// <summary>
        /// Static, so every instance shares it. It holds the previous poll's net value for the
        /// two-equal-readings check in FormatDataVaule.
        /// </summary>
        private static decimal lastNum;

        /// <summary>
        /// 配置数据
        /// </summary>
        public DigitalScaleData ConfigData {
            get {
                return this.configData;
            }
            set {
                this.configData = value;
            }
        }

        #region IDigitalScale 成员

        public event DigitalScaleDataChangeEventHandler DigitalScaleDataChangeEvent {
            add {
                // Handlers are collected in a private delegate so that FormatDataVaule can test it
                // for null and invoke it directly.
                this.DigitalScaleDataChangeHandler += value;
            }
            remove {
                this.DigitalScaleDataChangeHandler -= value;
            }
        }
        /// <summary>
        /// iSmartDigitalScale
        /// </summary>
        protected iSmartDigitalScale() {
            
        }
        /// <summary>
        /// iSmartDigitalScale
        /// </summary>
        public static iSmartDigitalScale DigitalScale() {
            // Creates the instance and loads its configuration only on the first call. Later calls
            // return the same object without reloading the configuration.
            if (digitalScale == null) {
                digitalScale = new iSmartDigitalScale();
                digitalScale.InitDigitalScale();
            }
            return digitalScale;
        }

        public void InitDigitalScale() {
            // Reads the saved settings through DigitalScaleConfig and keeps its DigitalScaleData
            // as this driver's configuration.
            DigitalScaleConfig dsd = new DigitalScaleConfig();
            configData = dsd.DigitalScaleData;
        }
        /// <summary>
        /// 依据传入的配置信息初始化电磅接口
        /// </summary>
        /// <param name="data"></param>
        public iSmartDigitalScale(DigitalScaleData data) {
            // Bypasses both the cached instance and DigitalScaleConfig; the caller supplies the
            // settings.
            this.configData = data;
        }

        /// <summary>
        /// 开启磅
        /// </summary>
        public bool Open()
        {
            try
            {
                // Polling starts only when the DigitalScaleEnabled system parameter is true;
                // otherwise isOpen stays false and nothing is created.
                if (Tools.GetBoolSysPara("DigitalScaleEnabled"))
                {
                    if (mut == null)
                    {
                        mut = new Mutex();
                    }

                    // Reusing an existing timer keeps timer1_Tick from being attached twice when
                    // Open is called again without Close.
                    if (timer1 == null)
                    {
                        timer1 = new System.Windows.Forms.Timer();
                        timer1.Tick += new EventHandler(timer1_Tick);
                    }
                    // With polls every 200 ms, NetWeight's 300 ms wait spans one or two ticks.
                    timer1.Interval = 200;
                    timer1.Start();
                    Trace.WriteLine("Start OK");

                    return isOpen = true;
                }
                else
                {
                    Trace.WriteLine("Start Faile");
                    return isOpen = false;
                }
                
            }catch(Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                return isOpen = false;
            }
        }
        /// <summary>
        /// 停止电磅
        /// </summary>
        public bool Close()
        {
            if (timer1 != null)
            {
                // Detaching the handler before dropping the timer stops any further tick from
                // reaching the mutex that is closed next.
                timer1.Tick -= new EventHandler(timer1_Tick);
                timer1.Stop();
                timer1 = null;
            }
            if (mut != null)
            {
                // After this, Zero and Tare have no mutex until Open runs again.
                mut.Close();
                mut = null;
            }
            isOpen = false;
            return true;
        }

        public bool IsOpen
        {
            get
            {
                return isOpen;
            }
        }

        /// <summary>
        /// 置零
        /// </summary>
        public bool Zero() {
           
            // Requires Open to have created mut. The lock keeps the zero command from overlapping
            // a timer poll.
            mut.WaitOne();
            Int32 li_ret = iSmartDigitalScale.send_zero_stdcall();
            mut.ReleaseMutex();
            // Reports true only when the native call returns 240, the same code timer1_Tick
            // requires before it parses a reading.
            if (li_ret == 240) {
                return true;
            } else {
                return false;
            }
        }
        /// <summary>
        /// 去皮
        /// </summary>
        public string Tare() {
           
            StringBuilder sbTare = new StringBuilder();
            mut.WaitOne();
            // Clears any existing tare first and then sends a tare of 0.000; each native call
            // takes the mutex separately.
            Int32 li_ret = iSmartDigitalScale.clear_tare_stdcall(sbTare);
            System.Diagnostics.Trace.WriteLine("clear_tare_stdcall li_ret:" + li_ret);
            System.Diagnostics.Trace.WriteLine("clear_tare_stdcall sbTare:" + sbTare);
            mut.ReleaseMutex();

            // The buffer is emptied and refilled with "0.000", which is the value passed to
            // send_tare_stdcall.
            sbTare.Remove(0, sbTare.Length);
            sbTare.Append("0.000");

            mut.WaitOne();
            System.Diagnostics.Trace.WriteLine("send_tare_stdcall sbTare:" + sbTare);
            li_ret = iSmartDigitalScale.send_tare_stdcall(sbTare);
            System.Diagnostics.Trace.WriteLine("send_tare_stdcall li_ret:" + li_ret);
            System.Diagnostics.Trace.WriteLine("send_tare_stdcall sbTare:" + sbTare);
            mut.ReleaseMutex();

            // Returns the buffer's text after the call when the result is 240, and "-1" otherwise.
            if (li_ret == 240) {
                return sbTare.ToString();
            } else {
                return "-1";
            }
        }

        public DataSendMode SendMode
        {
            get
            {
                return sendMode;
            }
            set
            {
                sendMode = value;
            }
        }

        public object Tag
        {
            get
            {
                return tag;
            }
            set
            {
                tag = value;

            }
        }

        public decimal NetWeight {
            get {
                bool flag = true;
                while (flag) {
                    // Waits at most 300 ms for FormatDataVaule to publish a weight. On timeout,
                    // netWeight is overwritten with -1 and returned, so -1 means no fresh reading
                    // arrived. The loop body always runs exactly once.
                    bool signaled = autoEvent.WaitOne(300, false);
                    if (signaled) {
                        flag = false;
                    } else {
                        netWeight = -1;
                        flag = false;
                    }
                }
                return netWeight;
            }
            set {
                netWeight = value;
            }
        }
        #endregion

		private void timer1_Tick(object sender, EventArgs e)
		{
			Int32 rel = 0;
			// The first byte carries the status bits, and the remaining 31 bytes carry the reading
			// text.
			Byte[] buffer = new Byte[32]; // 32字节缓冲区
			string buffStr = string.Empty;

			try
			{
				// Needs the mutex from Open; any exception thrown in this block is caught and
				// logged below.
				mut.WaitOne();
				rel = iSmartDigitalScale.read_standard_stdcall(buffer);
				mut.ReleaseMutex();
				System.Diagnostics.Trace.WriteLine("li_ret:" + rel.ToString());
				switch(rel)
				{
                    // Only a result of 240 is parsed. A result of -1, -2 or any other code ends
                    // the tick with no update.
                    default:
					    if(rel == 240)
					    {
						    Byte status = buffer[0];
						    System.Diagnostics.Trace.WriteLine("status:" + status.ToString());

						    // In Stable mode a reading is used only when status bit 0x01 is set;
						    // in Continuous mode every reading is used.
						    if (((status & 0x01) == 0x01 && (this.SendMode == DataSendMode.Stable)) ||  this.SendMode == DataSendMode.Continuous)
						    {
							    // Decodes bytes 1 to 31 with the system's default ANSI code page.
							    buffStr = System.Text.Encoding.Default.GetString(buffer, 1, buffer.Length - 1);
							    System.Diagnostics.Trace.WriteLine("s:" + buffStr);
							    if (!string.IsNullOrEmpty(buffStr))
							    {
								    this.FormatDataVaule(status, buffStr);
							    }
						    }
					    }
                    break;
                    case (-1):
                    case (-2):
                        break;

				}
			}
			catch(Exception ex)
			{
				Trace.WriteLine(ex.Message);
				Trace.WriteLine(ex.StackTrace);
			}
		}

		private void FormatDataVaule(Byte status,string s)
		{
			try
			{
				// Expects the net text at characters 0-6 and the tare text at 8-14; a shorter
				// string makes Substring throw, and the error is only logged. For "  1.250
				// 0.000", strNet is "  1.250" and strTare is "  0.000".
				string strNet = s.Substring(0, 7);
				string strTare = s.Substring(8, 7);
				System.Diagnostics.Trace.WriteLine("strNet:" + strNet );
				System.Diagnostics.Trace.WriteLine("strTare:" +strTare);

                decimal newNum = Convert.ToDecimal(strNet);
                // A new value is only remembered and is published when the next poll reads the
                // same value. For example, polls of 1.250, 1.260, 1.260 publish 1.260 on the third
                // poll, and a steady 1.260 is republished on every later poll.
                if (newNum != lastNum)
                {
                    lastNum = newNum;
                }
                else
                {

                    decimal val = Convert.ToDecimal(strNet);

                    // Readings at or below 0.002, including negatives, are published as 0; for
                    // example 0.002 becomes 0, but 0.003 stays 0.003.
                    if (val <= 0.002M)
                    {
                        val = 0;
                    }

                    this.netWeight = val;
                    // Signalled before the event is raised, whether or not any handler is
                    // attached.
                    autoEvent.Set();
                    if (this.DigitalScaleDataChangeHandler != null)
                    {
                        DigitalScaleEventArgs e = new DigitalScaleEventArgs();
                        //1 标志有效的重量
                        //2 零点状态
                        //4 去皮状态
                        if ((status & 0x01) == 0x01)
                        {
                            e.IsStable = true;
                        }
                        else
                        {
                            e.IsStable = false;
                        }
                        if ((status & 0x02) == 0x02)
                        {
                            e.IsZero = true;
                        }
                        else
                        {
                            e.IsZero = false;
                        }
                        if ((status & 0x04) == 0x04)
                        {
                            e.IsTare = true;
                        }
                        else
                        {
                            e.IsTare = false;
                        }

                        System.Diagnostics.Trace.WriteLine("IsStable:" + e.IsStable.ToString());
                        System.Diagnostics.Trace.WriteLine("IsZero:" + e.IsZero.ToString());
                        System.Diagnostics.Trace.WriteLine("IsTare:" + e.IsTare.ToString());

                        // Net carries the clamped value, while Tare carries the raw 7-character
                        // text from the buffer.
                        e.Net = val.ToString();
                        e.Tare = strTare;
                        this.DigitalScaleDataChangeHandler(this, e);
                    }
                }
			}
			catch(Exception ex)
			{
				Trace.WriteLine(ex.Message);
				Trace.WriteLine(ex.StackTrace);
			}
		}
    }
}
