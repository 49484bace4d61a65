/*
 * Defines what a scale driver offers. Open and Close start and stop it, and Zero and Tare act on
 * the device. Readings arrive through DigitalScaleDataChangeEvent and the NetWeight property,
 * while ConfigData holds the driver's settings.
 */
namespace UFIDA.Retail.NPos.DigitalScale
{
    /// <summary>
    /// 电子秤接口
    /// </summary>
    public interface IDigitalScale {
        event DigitalScaleDataChangeEventHandler DigitalScaleDataChangeEvent;
        /// <summary>
        /// 开启磅
        /// </summary>
        bool Open();
        /// <summary>
        /// 停止电磅
        /// </summary>
        bool Close();
        /// <summary>
        /// 置零
        /// </summary>
        bool Zero();
        /// <summary>
        /// 获取皮重
        /// </summary>
        string Tare();
        object Tag {
            get;
            set;
        }
        DataSendMode SendMode {
            get;
            set;
        }

        DigitalScaleData ConfigData {
            get;
            set;
        }

        decimal NetWeight {
            get;
            set;
        }

        bool IsOpen {
            get;
        }
    }
}
