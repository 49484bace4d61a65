/*
 * Holds the inputs for one card save or query call: operation type, card code, amount, operator,
 * customer name and phone, a date range, a password, two SCID strings and a ToUEL flag. The
 * constructor sets every field at once, and each property reads or writes its field directly with
 * no checks. Null, empty or negative values are kept exactly as given, and any field can be
 * changed after the object is built.
 */
namespace UFIDA.Retail.GatheringReceipt.business
{
    public class SaveAndQueryArgu
    {
        private OperateType opetype;
        private string cardcode;
        /// <summary>
        /// A plain double with no rounding or range check, so any amount the caller passes,
        /// including zero or a negative value, is stored unchanged.
        /// </summary>
        private double flotAmount;
        private string fchrOperator;
        private string fchrCustomerName;
        private string fchrCustomerPhone;
        /// <summary>
        /// Dates are kept as raw strings and never parsed here, so their format is whatever the
        /// caller supplies.
        /// </summary>
        private string fdtmBeginDate;
        private string fdtmEndDate;
        private string password;
        private string scid;
        private string fchrCheckScid;
        private bool boolToUEL;

        /// <summary>
        /// All arguments are positional, and several neighbouring ones are strings. Swapping two of
        /// them, such as the begin and end dates, still compiles but stores each value in the wrong
        /// field.
        /// </summary>
        public SaveAndQueryArgu(OperateType opetype,
            string cardcode,
            double flotAmount,
            string fchrOperator,
            string fchrCustomerName,
            string fchrCustomerPhone,
            string fdtmBeginDate,
            string fdtmEndDate,
            string password,
            string SCID,
            string fchrCheckScid,
            bool ToUEL)
        {
            this.opetype = opetype;
            this.cardcode = cardcode;
            this.flotAmount = flotAmount;
            this.fchrOperator = fchrOperator;
            this.fchrCustomerName = fchrCustomerName;
            this.fchrCustomerPhone = fchrCustomerPhone;
            this.fdtmBeginDate = fdtmBeginDate;
            this.fdtmEndDate = fdtmEndDate;
            this.password = password;
            // Inside the constructor, SCID names the parameter rather than the property of the
            // same name, so this line stores the caller's argument.
            this.scid = SCID;
            this.fchrCheckScid = fchrCheckScid;
            // As with SCID, ToUEL here is the bool parameter, not the property, so the flag comes
            // straight from the last argument.
            this.boolToUEL = ToUEL;
        }
        #region 公共属性
        /// <summary>
        /// 存取业务类型
        /// </summary>
        public OperateType OpType
        {
            get
            {
                return this.opetype;
            }
            set
            {
                // OpType can change after construction, so code holding this object should read
                // the value at the moment it is used.
                this.opetype = value;
            }
        }
        /// <summary>
        /// 存取卡号
        /// </summary>
        public string CardCode
        {
            get
            {
                return cardcode;
            }
            set
            {
                cardcode = value;
            }
        }
        /// <summary>
        /// 存取预存金额
        /// </summary>
        public double Amount
        {
            get
            {
                return flotAmount;
            }
            set
            {
                flotAmount = value;
            }
        }
        /// <summary>
        /// 存取操作员
        /// </summary>
        public string Operater
        {
            get
            {
                return fchrOperator;
            }
            set
            {
                fchrOperator = value;
            }
        }
        /// <summary>
        /// 存取客户姓名
        /// </summary>
        public string CustomerName
        {
            get
            {
                return fchrCustomerName;
            }
            set
            {
                fchrCustomerName = value;
            }
        }
        /// <summary>
        /// 存取客户手机
        /// </summary>
        public string CustomerPhone
        {
            get
            {
                return fchrCustomerPhone;
            }
            set
            {
                fchrCustomerPhone = value;
            }
        }
        /// <summary>
        /// 存取查询开始日期
        /// </summary>
        public string BeginDate
        {
            get
            {
                return fdtmBeginDate;
            }
            set
            {
                fdtmBeginDate = value;
            }
        }
        /// <summary>
        /// 存取查询结束日期
        /// </summary>
        public string EndDate
        {
            get
            {
                return fdtmEndDate;
            }
            set
            {
                fdtmEndDate = value;
            }
        }
        /// <summary>
        /// 存取查询密码 
        /// </summary>
        public string Passord
        {
            get
            {
                // Returns the value passed as the constructor's password argument, or whatever a
                // later set stored.
                return password;
            }
            set
            {
                password = value;
            }
        }
        /// <summary>
        /// 存取SCID
        /// </summary>
        public string SCID
        {
            get
            {
                return scid;
            }
            set
            {
                scid = value;
            }
        }
        /// <summary>
        /// 存取CheckIdSCID
        /// </summary>
        public string CheckScid
        {
            // CheckScid has its own field, separate from SCID, so setting one never changes the
            // other.
            get
            {
                return fchrCheckScid;
            }
            set
            {
                fchrCheckScid = value;
            }
        }
        /// <summary>
        /// Exposes the bool given as the constructor's last argument.
        /// </summary>
        public bool ToUEL
        {
            get
            {
                return boolToUEL;
            }
            set
            {
                boolToUEL = value;
            }
        }
        #endregion
    }
}
