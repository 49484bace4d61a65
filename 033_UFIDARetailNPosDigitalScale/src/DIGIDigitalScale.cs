/*
 * Polls a scale through functions of a native DLL and publishes the weights it reads. Open starts
 * a 200 ms timer; each tick calls read_standard into an 18-byte buffer under a mutex and, when the
 * status byte allows, hands the text to FormatDataVaule. That method publishes a reading only when
 * the net value equals the one from the previous poll. It stores the value in netWeight, signals
 * autoEvent for the NetWeight getter and raises DigitalScaleDataChangeEvent with status flags.
 * Tare shares the mutex with the timer, so it needs Open to have run first.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;
using System.Diagnostics;
using System.Timers;
using System.Threading;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.NPos.DigitalScale
{
    /// <summary>
    /// DIGI电子称
    /// </summary>
    internal class DIGIDigitalScale : IDigitalScale
    {
        #region declare
        /// <summary>
        /// read_standard, send_zero and send_tare are treated as successful only when they return
        /// 0xF0; the result of clear_tare is only logged.
        /// </summary>
        [DllImport("C:\\WINDOWS\\digi\\pos_ad_dll.dll", EntryPoint = "read_standard", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
        public static extern int read_standard(byte[] str);

        [DllImport("C:\\WINDOWS\\digi\\pos_ad_dll.dll", EntryPoint = "send_zero", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
        public static extern int send_zero();

        [DllImport("C:\\WINDOWS\\digi\\pos_ad_dll.dll", EntryPoint = "send_tare", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
        public static extern int send_tare(System.Text.StringBuilder sb);

        [DllImport("C:\\WINDOWS\\digi\\pos_ad_dll.dll", EntryPoint = "clear_tare", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
        public static extern int clear_tare();

        private DigitalScaleData configData;
        private AutoResetEvent autoEvent = new AutoResetEvent(false);
        private System.Timers.Timer timer;
        private DigitalScaleDataChangeEventHandler dataChangeHandler;
        private static DIGIDigitalScale digitalScale;
        /// <summary>
        /// Serializes DLL calls made by Tare and by timer ticks, which run on worker threads and
        /// can overlap. It is created in Open, then closed and dropped in Close.
        /// </summary>
        private Mutex mut;
        private bool isOpen;
        private decimal netWeight = 0.000M;
        private DataSendMode sendMode;
        private object tag;
        /// <summary>
        /// Static net value from the previous poll, shared by all instances; a poll publishes only
        /// when its value matches this one.
        /// </summary>
        private static decimal lastNum = 0m;
        #endregion
        #region props
        public DigitalScaleData ConfigData
        {
            get
            {
                return configData;
            }
            set
            {
                configData = value;
            }
        }

        public event DigitalScaleDataChangeEventHandler DigitalScaleDataChangeEvent
        {
            add
            {
                lock (this)
                {
                    dataChangeHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    dataChangeHandler -= value;
                }
            }
        }
        #endregion
        #region private method
        protected DIGIDigitalScale() { }

        /// <summary>
        /// Creates the shared instance on the first call, loading settings from DigitalScaleConfig;
        /// later calls return it.
        /// </summary>
        public static DIGIDigitalScale DigitalScale()
        {
            if (digitalScale == null)
            {
                digitalScale = new DIGIDigitalScale();
                digitalScale.InitDigitalScale();
            }

            return digitalScale;
        }

        private void InitDigitalScale()
        {
            DigitalScaleConfig config = new DigitalScaleConfig();
            configData = config.DigitalScaleData;
        }

        public DIGIDigitalScale(DigitalScaleData data)
        {
            configData = data;
        }

        /// <summary>
        /// Starts polling only when the system parameter DigitalScaleEnabled is true. The timer and
        /// mutex are created once and reused, so calling Open again just resets the interval and
        /// restarts the timer. Returns true as soon as the timer starts, without checking that the
        /// scale answers.
        /// </summary>
        public bool Open()
        {
            try
            {
                if (Tools.GetBoolSysPara("DigitalScaleEnabled"))
                {
                    if (mut == null)
                    {
                        mut = new Mutex();
                    }
                    if (timer == null)
                    {
                        timer = new System.Timers.Timer();
                        timer.Elapsed += new ElapsedEventHandler(timer_Elapsed);
                    }
                    timer.Interval = 200;
                    timer.Start();
                    Trace.WriteLine("Start OK");
                    return isOpen = true;
                }
                Trace.WriteLine("Start Faile");
                return isOpen = false;
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                return isOpen = false;
            }
        }
        /// <summary>
        /// Unhooks and stops the timer and closes the mutex, then drops both so the next Open
        /// recreates them; always returns true.
        /// </summary>
        public bool Close()
        {
            if (timer != null)
            {
                timer.Elapsed -= timer_Elapsed;
                timer.Stop();
                timer = null;
            }
            if (mut != null)
            {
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
        /// Asks the scale to zero and returns true only when the DLL returns 0xF0.
        /// </summary>
        public bool Zero()
        {
            int result = send_zero();
            if (result == 0xF0)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Clears the tare, then sets a new one, holding the mutex around each DLL call so neither
        /// interleaves with a timer read. Returns whatever sbTare holds after send_tare on 0xF0,
        /// otherwise "-1". mut is non-null only between Open and Close.
        /// </summary>
        public string Tare()
        {
            System.Text.StringBuilder sbTare = new System.Text.StringBuilder();
            mut.WaitOne();
            int li_ret = clear_tare();
            Trace.WriteLine("clear_tare_stdcall li_ret:" + li_ret);
            Trace.WriteLine("clear_tare_stdcall sbTare:" + sbTare);
            mut.ReleaseMutex();

            sbTare.Append("");
            mut.WaitOne();
            Trace.WriteLine("send_tare_stdcall sbTare:" + sbTare);
            li_ret = send_tare(sbTare);
            Trace.WriteLine("send_tare_stdcall li_ret:" + li_ret);
            Trace.WriteLine("send_tare_stdcall sbTare:" + sbTare);
            mut.ReleaseMutex();
            if (li_ret == 0xF0)
            {
                return sbTare.ToString();
            }
            return "-1";
        }
        public DataSendMode SendMode
        {
            get
            {
                return this.sendMode;
            }
            set
            {
                this.sendMode = value;
            }
        }

        public object Tag
        {
            get
            {
                return this.tag;
            }
            set
            {
                this.tag = value;
            }
        }

        public decimal NetWeight
        {
            // Waits 300 ms rather than 400 ms, unlike the serial scale; otherwise the rule is the
            // same: the last published weight if a reading arrived in time, or -0.001 on timeout.
            get
            {
                bool temp = true;
                while (temp)
                {
                    if (autoEvent.WaitOne(300, false))
                    {
                        temp = false;
                    }
                    else
                    {
                        this.netWeight = -0.001M;
                        temp = false;
                    }
                }
                return this.netWeight;
            }
            set
            {
                this.netWeight = value;
            }
        }
        /// <summary>
        /// Runs on a worker thread every 200 ms. Return values -1 and -2, and anything other than
        /// 0xF0, are ignored for this tick.
        /// </summary>
        private void timer_Elapsed(object sender, ElapsedEventArgs e)
        {
            int li_ret = 0;
            byte[] str = new byte[18];
            string s = string.Empty;
            try
            {
                mut.WaitOne();
                li_ret = read_standard(str);
                mut.ReleaseMutex();
                Trace.WriteLine("li_ret:" + li_ret);
                switch (li_ret)
                {
                    case -2:
                        break;
                    case -1:
                        break;
                    default:
                        if (li_ret == 0xF0)
                        {
                            byte status = str[0];
                            Trace.WriteLine("status:" + status);
                            // Handles the reading when status bit 1 is set and SendMode is the
                            // enum's zero value, or at any status in Continuous mode. This uses
                            // the object's own SendMode property, not configData.DataSendMode.
                            if ((((status & 1) == 1) && (SendMode == 0)) || (SendMode == DataSendMode.Continuous))
                            {
                                // Skips the status byte and decodes the remaining 17 bytes as
                                // ASCII, including any trailing zero bytes.
                                s = Encoding.ASCII.GetString(str, 1, str.Length - 1);
                                Trace.WriteLine("s:" + s);
                                if (!string.IsNullOrEmpty(s))
                                    FormatDataVaule(status, s);
                            }
                        }
                        break;
                }
            }
            catch (Exception exc)
            {
                Trace.WriteLine(exc.Message);
                Trace.WriteLine(exc.StackTrace);
            }
        }

        /// <summary>
        /// Expects net in characters 0-6 and tare in 8-14; shorter text throws and is only logged.
        /// A new value is just remembered and is published when the next poll returns the same
        /// value, then again on every further equal poll. E.g. polls of 1.250, 1.260, 1.260, 1.260
        /// publish at the third and fourth.
        /// </summary>
        private void FormatDataVaule(byte status, string s)
        {
            try
            {
                string netstr = s.Substring(0, 7);
                string tarestr = s.Substring(8, 7);
                Trace.WriteLine("strNet:" + netstr);
                Trace.WriteLine("strTare:" + tarestr);
                decimal currNum = Convert.ToDecimal(netstr);
                if (currNum != lastNum)
                {
                    lastNum = currNum;
                }
                else
                { 
                    decimal a = Convert.ToDecimal(netstr);
                    // Weights of 0.002 or less, negatives included, are reported as 0.
                    if (a <= 0.002M)
                    {
                        a = 0M;
                    }
                    netWeight = a;
                    autoEvent.Set();
                    if (dataChangeHandler != null)
                    {
                        DigitalScaleEventArgs e = new DigitalScaleEventArgs();

                        // Status bits 1, 2 and 4 map to IsStable, IsZero and IsTare.
                        if ((status & 1) == 1)
                        {
                            e.IsStable = true;
                        }
                        else
                        {
                            e.IsStable = false;
                        }
                        if ((status & 2) == 2)
                        {
                            e.IsZero = true;
                        }
                        else
                        {
                            e.IsZero = false;
                        }
                        if ((status & 4) == 4)
                        {
                            e.IsTare = true;
                        }
                        else
                        {
                            e.IsTare = false;
                        }
                        Trace.WriteLine("IsStable:" + e.IsStable);
                        Trace.WriteLine("IsZero:" + e.IsZero);
                        Trace.WriteLine("IsTare:" + e.IsTare);

                        e.Net = a.ToString();
                        // Tare is passed as the raw 7-character text, not parsed, while Net is the
                        // cleaned decimal; no ConvertToRate scaling is applied here.
                        e.Tare = tarestr;
                        dataChangeHandler(this, e);
                    }
                }
            }
            catch (Exception e)
            {
                Trace.WriteLine(e.ToString());
                Trace.WriteLine(e.Source);
                Trace.WriteLine(e.StackTrace);
            }
        }
        #endregion
    }
}
