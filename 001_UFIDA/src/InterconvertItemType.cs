/// <summary>
/// The kinds of record whose codes and IDs InterconvertList maps (its fchrRecordName).
/// </summary>
public enum InterconvertItemType
{
    Inventory
}
