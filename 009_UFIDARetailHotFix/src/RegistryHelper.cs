/*
 * Detects installed products by probing HKEY_LOCAL_MACHINE\SOFTWARE for registration keys; each
 * check tries a path built from HotFix constants and then a fixed fallback path, and a key found
 * at either one counts as installed.
 */
using System;
using Microsoft.Win32;

namespace UFIDA.Retail.HotFix
{
    public class RegistryHelper
    {
        //
        //检查本机是否安装了Retail_GLD与Retail_DRP
        //
        public static bool BothDrpAndGLD()
        {
            bool result = false;

            try
            {
                // && skips the DRP probe when GLD is missing; any exception from either probe,
                // such as a denied registry read, leaves the result false.
                result = GLDInstalled() && DRPInstalled();
            }
            catch (Exception)
            { }

            return result;
        }

        public static bool GLDInstalled()
        {
            bool result = false;
            RegistryKey rKey = Registry.LocalMachine.OpenSubKey(string.Format("SOFTWARE\\{0}\\{1}", HotFix.RES_STR_REG_Corp, HotFix.RES_STR_REG_MANAGE));
            if (rKey != null)
            {
                result = true;
            }
            else
            {
                // Fallback path, tried only when the first key is absent.
                rKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\北京用友软件股份有限公司\\用友连锁零售管理系统-零售管理端\\");
                if (rKey != null)
                {
                    result = true;
                }
            }

            return result;
        }


        public static bool DRPInstalled()
        {

            bool result = false;
            RegistryKey rKey = Registry.LocalMachine.OpenSubKey(string.Format("SOFTWARE\\{0}\\{1}", HotFix.RES_STR_REG_Corp, HotFix.RES_STR_REG_DRP));
            if (rKey != null)
            {
                result = true;
            }
            else
            {
                rKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\北京用友软件股份有限公司\\用友网络分销管理系统\\");
                if (rKey != null)
                {
                    result = true;
                }
            }

            return result;
        }
    }
}
