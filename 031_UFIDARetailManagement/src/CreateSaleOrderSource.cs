/*
 * Holds one static dictionary from string keys to integers, shared by all code in the assembly.
 */
namespace UFIDA.Retail.Management
{
    internal class CreateSaleOrderSource
    {
        /// <summary>
        /// It has no initializer, so it is null until some code assigns it.
        /// </summary>
        internal static System.Collections.Generic.Dictionary<string, int> OriginalPartsOfCombination;
    }
}
