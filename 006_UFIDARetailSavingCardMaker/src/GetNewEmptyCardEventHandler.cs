/*
 * Declares a handler type receiving a card's cardId and cardCode strings.
 */
namespace UFIDA.Retail.SavingCardMaker
{
    public delegate void GetNewEmptyCardEventHandler(string cardId, string cardCode);
}
