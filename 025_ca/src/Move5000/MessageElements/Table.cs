/*
 * Describes a table with its totals, its list of checks and a master check. SplitMethod stores a
 * Move5000.SplitMethod value as an int and defaults to SPLIT_BY_AMOUNT.
 */
using System.Collections.Generic;

namespace Move5000.MessageElements
{
    public class Table
    {
        public int                              TableRemainingAmount;
        public int                              TableTotalAmount;

        public List<Check>                      Checks          = new List<Check>();
        public Check                            MasterCheck     = new Check();
        public int                              SplitMethod     = (int) Move5000.SplitMethod.SPLIT_BY_AMOUNT;
        public string                           TableId         = string.Empty;
        public string                           TableName       = string.Empty;
    }
}
