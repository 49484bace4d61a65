namespace UFIDA.Retail.TouchKeys
{
     /// <summary>
     /// Selects which key layout the touch keyboard offers: English letters, Chinese input or
     /// digits.
     /// </summary>
     public enum InputMode
    {
        English,
        Chinese,
        Numeric,
        // Modes of another version's keyboard that some screens still pass (the sale screen's free
        // items); this keyboard shows its letters for them, as for English.
        General,
        Full
    }
}
