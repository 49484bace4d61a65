// Stand-in for Infragistics (Infragistics.Win.UltraWinGrid): the grid's enumerations. Written
// for the program's callers; not the vendor's code.
namespace Infragistics.Win.UltraWinGrid
{
    /// <summary>How a column's cells take part in editing.</summary>
    public enum Activation
    {
        AllowEdit,
        ActivateOnly,
        NoEdit,
        Disabled
    }

    public enum VisibleRelation
    {
        First,
        Last,
        Next,
        Previous
    }

    public enum AllowRowSummaries
    {
        Default,
        False,
        True
    }

    /// <summary>The kind of editor a column's cells use.</summary>
    public enum ColumnStyle
    {
        Default,
        DropDown,
        DropDownList,
        TimeOnly,
        DateTime,
        CheckBox,
        Image
    }

    public enum SummaryType
    {
        Sum,
        Average,
        Minimum,
        Maximum,
        Count,
        Formula
    }
}
