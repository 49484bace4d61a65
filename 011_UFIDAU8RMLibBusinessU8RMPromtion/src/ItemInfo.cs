namespace UFIDA.U8.RM.Lib.Business.U8RM_PromtionNet
{
    /// <summary>A promotion row of the sheet for one item code: its name, free attributes, special flag and price.</summary>
    public class ItemInfo
    {
        public string FchrItemName { get; set; }
        public string Fchrfree1 { get; set; }
        public string Fchrfree2 { get; set; }
        public string Fchrfree3 { get; set; }
        public string Fchrfree4 { get; set; }
        public string Fchrfree5 { get; set; }
        public string Fchrfree6 { get; set; }
        public string Fchrfree7 { get; set; }
        public string Fchrfree8 { get; set; }
        public string Fchrfree9 { get; set; }
        public string Fchrfree10 { get; set; }
        public string FtinSpecial { get; set; }
        public string FlotPromotionPrice { get; set; }
    }
}
