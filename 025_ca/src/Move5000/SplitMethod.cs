namespace Move5000
{
    /// <summary>
    /// How a table's bill is split on the terminal; sent as the table's "splitMethod" number.
    /// </summary>
    public enum SplitMethod
    {
        SPLIT_BY_AMOUNT = 1
    }
}
