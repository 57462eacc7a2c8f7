/*
 * Describes one check at a table: integer amounts, identifiers and names, and a Receipt. The
 * table-pay request parser sets only CheckId and TableId on it.
 */
namespace Move5000.MessageElements
{
    public class Check
    {
        public int                  Gratuity;
        public int                  PreTaxAmount;
        public int                  RemainingAmount;
        public int                  TotalAmount;

        public string               CheckId         = string.Empty;
        public string               CheckName       = string.Empty;

        public Receipt              Receipt         = new Receipt();

        public string               TableId         = string.Empty;
        public string               TableName       = string.Empty;
    }
}
