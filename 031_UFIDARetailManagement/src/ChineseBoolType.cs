/*
 * Declares a two-member enum whose members are the identifiers 是 and 否.
 */
namespace UFIDA.Retail.Management
{
    public enum ChineseBoolType
    {
        /// <summary>
        /// Default numbering makes 是 equal 0, so default(ChineseBoolType) is 是.
        /// </summary>
        是, 否
    }
}
