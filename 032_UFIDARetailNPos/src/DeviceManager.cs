/*
 * Lazily creates and caches the cash drawer and line display drivers named in the device
 * configuration. getCashDrawer and getLineDisplay read the configuration through getConfig. They
 * take the first enabled entry whose assembly and type can be instantiated by reflection and keep
 * it in a static field until the matching Reset method clears it. getLineDisplayExt only casts the
 * cached line display.
 */
using System;
using System.Reflection;
using System.Globalization;

using UFIDA.Retail.NPos;
using UFIDA.Retail.Npos.StandardCashDrawer;
using UFIDA.Retail.Utility;
using UFIDA.Retail.NPos.Devices.Hardware;


namespace UFIDA.Retail.NPos
{
    public class DeviceManager
    {
        private static ICashDrawerControl _icashdrawer;

        private static DeviceConfig _config;

        /// <summary>
        /// 获取配置文件
        /// </summary>
        public static DeviceConfig getConfig(bool bReload)
        {
            try
            {
                // Passing true re-reads DeviceConfig.Instance; otherwise the first successfully
                // loaded configuration is reused.
                if (bReload || _config==null)
                {
                    _config = DeviceConfig.Instance;
                }
            }
            catch
            {
                // Any exception leaves the configuration null, which the device getters treat as
                // "no devices configured".
                _config = null;
            }
            return _config;
        }

        public static ICashDrawerControl getCashDrawer()
        {
            // A cached driver is returned as is, so configuration changes only apply after
            // ResetCashDrawerConfig.
            if (_icashdrawer != null)
            {
                return _icashdrawer;
            }
            DeviceConfig hconfig = DeviceManager.getConfig(false);
            if (hconfig == null || hconfig.CashDrawers == null)
            {
                // Returns null here, since the cache was empty.
                return _icashdrawer;
            }
            foreach (CashDrawerConfig cdwrs in hconfig.CashDrawers)
            {
                if (cdwrs.Enabled == true)
                {
                    try
                    {
                        // If creation succeeds but the type does not implement the interface, "as"
                        // gives null and the loop still stops at this entry.
                        _icashdrawer = Activator.CreateInstance(
                            cdwrs.Assembly, cdwrs.Type,
                            true, BindingFlags.Default, null, null,
                            CultureInfo.CurrentCulture, null, null).Unwrap() as ICashDrawerControl;
                    }
                    catch (Exception ex)
                    {
                        // A failed creation is logged and the next enabled entry is tried.
                        _icashdrawer = null;
                        Logger.WriteLine(ex.Message);
                        continue; ;
                    }
                    break;
                }
            }

            return _icashdrawer; ;
        }
        public static void ResetCashDrawerConfig()
        {
            // Clears only the driver cache; the configuration itself is reloaded only through
            // getConfig(true).
            _icashdrawer = null;
        }

        private static ILineDisplayControl _ilinedisplay;

        public static ILineDisplayControl getLineDisplay()
        {
            if (_ilinedisplay != null)
            {
                return _ilinedisplay;
            }
            DeviceConfig hconfig = DeviceManager.getConfig(false);
            if (hconfig == null || hconfig.lineDisplay == null)
            {
                return _ilinedisplay;
            }
            // Same first-enabled, first-creatable selection as for cash drawers.
            foreach (LineDisplayConfig ldp in hconfig.lineDisplay)
            {
                if (ldp.Enabled == true)
                {
                    try
                    {
                        _ilinedisplay = Activator.CreateInstance(
                            ldp.Assembly, ldp.Type,
                            true, BindingFlags.Default, null, null,
                            CultureInfo.CurrentCulture, null, null).Unwrap() as ILineDisplayControl;
                    }
                    catch (Exception ex)
                    {
                        _ilinedisplay = null;
                        Logger.WriteLine(ex.Message);
                        continue; ;
                    }
                    break;
                }
            }
            return _ilinedisplay; ;
        }

        public static ILineDisplayControlExt getLineDisplayExt()
        {
            ILineDisplayControl lineDisplayControl = getLineDisplay();
            if (lineDisplayControl != null)
            {
                // Null when the display does not implement the extended interface.
                return lineDisplayControl as ILineDisplayControlExt;
            }

            return null;
        }
        public static void ResetLineDisplayConfig()
        {
            _ilinedisplay = null;

        }  
    }
}
