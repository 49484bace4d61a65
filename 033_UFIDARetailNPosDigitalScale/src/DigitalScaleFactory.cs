/*
 * Picks the IDigitalScale implementation from the scale type: "ismart" and "rm-5800", matched
 * after ToLower, select the iSmart and DIGI classes, and any other value falls back to
 * COMDigitalScale. The parameterless overload reads the type from a fresh DigitalScaleConfig and
 * calls each class's static DigitalScale method, while the other overload constructs a new
 * instance around the given data.
 */
using System;

namespace UFIDA.Retail.NPos.DigitalScale
{
    public class DigitalScaleFactory
    {
        /// <summary>
        /// 根据电子秤类型生成一个实例（电子秤配置文件中指定的）
        /// </summary>
        /// <returns></returns>
        public static IDigitalScale GetInstanceByType()
        {
            IDigitalScale digitalScale = null;
            DigitalScaleConfig config = new DigitalScaleConfig();
            // A null Type throws NullReferenceException here; an empty or unknown type yields the
            // COM implementation.
            switch (config.DigitalScaleData.Type.ToLower())
            {
                case "ismart":
                    digitalScale = iSmartDigitalScale.DigitalScale();
                    break;
                case "rm-5800":
                    digitalScale = DIGIDigitalScale.DigitalScale();
                    break;
                default:
                    digitalScale = COMDigitalScale.DigitalScale();
                    break;
            }
            return digitalScale;
        }

        /// <summary>
        /// 根据电子秤类型生成一个实例（指定DigitalScaleData）
        /// </summary>
        /// <returns></returns>
        public static IDigitalScale GetInstanceByType(DigitalScaleData data)
        {
            IDigitalScale digitalScale = null;
            // The same matching runs on the caller's data, so a null data object or a null Type
            // throws.
            switch (data.Type.ToLower())
            {
                case "ismart":
                    digitalScale = new iSmartDigitalScale(data);
                    break;
                case "rm-5800":
                    digitalScale = new DIGIDigitalScale(data);
                    break;
                default:
                    digitalScale = new COMDigitalScale(data);
                    break;
            }
            return digitalScale;
        }
    }
}
