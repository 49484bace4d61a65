/*
 * Holds two plain data carriers for promotion data. Detail_ZH describes one detail line with a
 * team number, item code and name, quantity, fixed price and proportion. ItemInfo_ZH carries an
 * item's code, ID, name and sixteen numbered custom definition values. Both types are property
 * bags with no logic: each public property reads and writes its own private field directly, and
 * nothing is validated, converted or computed. No property depends on another. Neither class
 * declares a constructor, so every field starts as null until a caller sets it.
 */
namespace UFIDA.U8.RM.Lib.Business.U8RM_PromtionNet
{
    //表体信息
    public class Detail_ZH
    {
        /// <summary>
        /// Detail_ZH keeps every value as a string, numeric ones included, so a caller that needs
        /// arithmetic must parse the text itself and handle null or malformed input.
        /// </summary>
        private string fintTeamNum;
        public string FintTeamNum
        {
            get { return fintTeamNum; }
            set { fintTeamNum = value; }
        }

        private string fchrItemCode;
        public string FchrItemCode
        {
            get { return fchrItemCode; }
            set { fchrItemCode = value; }
        }

        private string fchrItemName;
        public string FchrItemName
        {
            get { return fchrItemName; }
            set { fchrItemName = value; }
        }

        /// <summary>
        /// Quantity is held as text: a value such as "3" is stored and returned unchanged, with no
        /// check that it is a whole number or positive.
        /// </summary>
        private string fintQuantity;
        public string FintQuantity
        {
            get { return fintQuantity; }
            set { fintQuantity = value; }
        }

        /// <summary>
        /// The fixed price and the proportion below it are likewise returned exactly as set, so
        /// "12.50" and "12.5" stay distinct rather than being normalised.
        /// </summary>
        private string flotFixPrice;
        public string FlotFixPrice
        {
            get { return flotFixPrice; }
            set { flotFixPrice = value; }
        }

        private string flotProportion;
        public string FlotProportion
        {
            get { return flotProportion; }
            set { flotProportion = value; }
        }
    }
    /// <summary>
    /// ItemInfo传入传出的实体类
    /// </summary>
    public class ItemInfo_ZH
    {
        /// <summary>
        /// The item code and the item ID are separate strings, and the class enforces no link
        /// between them.
        /// </summary>
        private string fchrItemCode;
        private string fchrItemID;
        private string fchrItemName;
        /// <summary>
        /// The sixteen CDef slots are independent string fields numbered 1 to 16. Each property
        /// maps to the field with the same number, so adding a slot needs both a new field and a
        /// matching property.
        /// </summary>
        private string fchrItemCDef1;
        private string fchrItemCDef2;
        private string fchrItemCDef3;
        private string fchrItemCDef4;
        private string fchrItemCDef5;
        private string fchrItemCDef6;
        private string fchrItemCDef7;
        private string fchrItemCDef8;
        private string fchrItemCDef9;
        private string fchrItemCDef10;
        private string fchrItemCDef11;
        private string fchrItemCDef12;
        private string fchrItemCDef13;
        private string fchrItemCDef14;
        private string fchrItemCDef15;
        private string fchrItemCDef16;
        public string FchrItemCode
        {
            get { return fchrItemCode; }
            set { fchrItemCode = value; }
        }
        public string FchrItemID
        {
            get { return fchrItemID; }
            set { fchrItemID = value; }
        }
        public string FchrItemName
        {
            get { return fchrItemName; }
            set { fchrItemName = value; }
        }
        public string FchrItemCDef1
        {
            get { return fchrItemCDef1; }
            set { fchrItemCDef1 = value; }
        }
        public string FchrItemCDef2
        {
            get { return fchrItemCDef2; }
            set { fchrItemCDef2 = value; }
        }
        public string FchrItemCDef3
        {
            get { return fchrItemCDef3; }
            set { fchrItemCDef3 = value; }
        }
        public string FchrItemCDef4
        {
            get { return fchrItemCDef4; }
            set { fchrItemCDef4 = value; }
        }
        public string FchrItemCDef5
        {
            get { return fchrItemCDef5; }
            set { fchrItemCDef5 = value; }
        }
        public string FchrItemCDef6
        {
            get { return fchrItemCDef6; }
            set { fchrItemCDef6 = value; }
        }
        public string FchrItemCDef7
        {
            get { return fchrItemCDef7; }
            set { fchrItemCDef7 = value; }
        }
        public string FchrItemCDef8
        {
            get { return fchrItemCDef8; }
            set { fchrItemCDef8 = value; }
        }
        public string FchrItemCDef9
        {
            get { return fchrItemCDef9; }
            set { fchrItemCDef9 = value; }
        }
        public string FchrItemCDef10
        {
            get { return fchrItemCDef10; }
            set { fchrItemCDef10 = value; }
        }
        public string FchrItemCDef11
        {
            get { return fchrItemCDef11; }
            set { fchrItemCDef11 = value; }
        }
        public string FchrItemCDef12
        {
            get { return fchrItemCDef12; }
            set { fchrItemCDef12 = value; }
        }
        public string FchrItemCDef13
        {
            get { return fchrItemCDef13; }
            set { fchrItemCDef13 = value; }
        }
        public string FchrItemCDef14
        {
            get { return fchrItemCDef14; }
            set { fchrItemCDef14 = value; }
        }
        public string FchrItemCDef15
        {
            get { return fchrItemCDef15; }
            set { fchrItemCDef15 = value; }
        }
        public string FchrItemCDef16
        {
            get { return fchrItemCDef16; }
            set { fchrItemCDef16 = value; }
        }
    }
}
