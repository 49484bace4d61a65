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
        Numeric
    }
}
