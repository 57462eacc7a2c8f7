/*
 * Builds the outgoing message that answers the terminal, with optional table and check data.
 * GetRawTerminalMessage writes the header tags first, then the table count and the TINFO payload,
 * then the response and transaction tags. TINFO comes from nested DataString calls that go from
 * IngenicoTables through each IngenicoTable to each IngenicoCheck. GetEncodedTerminalMessageBytes
 * encodes the result and puts a four-digit byte count in front.
 */
using PayLTool;
using System;
using System.Collections.Generic;
using System.Text;

namespace ca.renvolia.paymentprocessors.Ingenico
{
    /// <summary>
    /// Defaults give an answer with response "000" and text "OK" unless a caller changes them.
    /// </summary>
    public class IngenicoProcessorResponse : IngenicoProcessorMessageBase
    {
        private string _mtype = "TAG";
        private string _src = "TGI";
        private string _dest = "TERMINAL";
        private string _act = "NO";
        private string _ttype = "61";
        private string _clerk = string.Empty;
        private string _tsn = string.Empty;
        private string _seq = string.Empty;
        /// <summary>
        /// TCNT is stored but not used when serializing; the table count comes from Tables.Count.
        /// </summary>
        private string _tcnt = "1";
        private string _resp = "000";
        private string _rtext = "OK";
        private IngenicoTables _tables = new IngenicoTables();

        public string MTYPE { get { return _mtype; } set { _mtype = value; } }
        public string SRC { get { return _src; } set { _src = value; } }
        public string DEST { get { return _dest; } set { _dest = value; } }
        public string ACT { get { return _act; } set { _act = value; } }
        public string TCNT { get { return _tcnt; } set { _tcnt = value; } }
        public string RESP { get { return _resp; } set { _resp = value; } }
        public string RTEXT { get { return _rtext; } set { _rtext = value; } }
        public string TTYPE { get { return _ttype; } set { _ttype = value; } }
        public string CLERK { get { return _clerk; } set { _clerk = value; } }
        public string TSN { get { return _tsn; } set { _tsn = value; } }
        public string SEQ { get { return _seq; } set { _seq = value; } }
        public IngenicoTables Tables { get { return _tables; } set { _tables = value; } }

        public class IngenicoTables : List<IngenicoTable>
        {
            /// <summary>
            /// Concatenates each table's data in list order; an empty list gives an empty string.
            /// </summary>
            public string DataString()
            {
                string Data = string.Empty;

                foreach (var table in this)
                {
                    Data += table.DataString();
                }

                return Data;
            }
        }

        public class IngenicoTable : List<IngenicoCheck>
        {
            public int TableNumber;
            public string TableName = string.Empty;

            /// <summary>
            /// Writes number, name and check count, each followed by character 28, then each check:
            /// table 12 named "A" with one check gives "12␜A␜1␜" plus that check's data.
            /// </summary>
            public string DataString()
            {
                string Data =
                    TableNumber.ToString() + (char)28 +
                    TableName + (char)28 +
                    this.Count.ToString() + (char)28;

                foreach (var check in this)
                {
                    Data += check.DataString();
                }

                return Data;
            }
        }

        public class IngenicoCheck
        {
            public int Amount;
            public int CheckNumber;
            public int TaxAmount;

            public string DataString()
            {
                // Amount is padded to at least two digits, so 5 becomes "05" and 150 stays "150";
                // check number and tax are written unpadded.
                string Data =
                    CheckNumber.ToString() + (char)28 +
                    Amount.ToString().PadLeft(2, '0') + (char)28 +
                    TaxAmount.ToString() + (char)28;

                return Data;
            }
        }

        public IngenicoProcessorResponse()
        {

        }

        /// <summary>
        /// Uses the same framing as the request: the encoded byte count as four ASCII digits, then
        /// the encoded bytes.
        /// </summary>
        public override byte[] GetEncodedTerminalMessageBytes()
        {
            byte[] tmpBytes = MessageTools.Encode(GetRawTerminalMessage());
            byte[] retBytes = new byte[tmpBytes.Length + 4];

            Encoding.ASCII.GetBytes(tmpBytes.Length.ToString().PadLeft(4, '0')).CopyTo(retBytes, 0);
            tmpBytes.CopyTo(retBytes, 4);

            return retBytes;
        }

        public override string GetRawTerminalMessage()
        {
            // create header
            string header = "<MTYPE>" + this.MTYPE +
                    "<SRC>" + this.SRC +
                    "<DEST>" + this.DEST +
                    "<ACT>" + this.ACT;

            // TCNT appears only when there is at least one table, but TINFO is written even when
            // empty. Unlike the request header, this one has no VER tag.
            string tmp = header.Length.ToString().PadLeft(4, '0') + header +
                (this.Tables.Count > 0 ? "<TCNT>" + this.Tables.Count : string.Empty) + 
                "<TINFO>" + this.Tables.DataString() +
                "<RESP>" + this.RESP +
                "<RTEXT>" + this.RTEXT +
                "<TTYPE>" + this.TTYPE +
                "<CLERK>" + this.CLERK +
                "<TSN>" + this.TSN +
                "<SEQ>" + this.SEQ;

            // The outer prefix counts the header-length prefix, header and body, matching the
            // request framing.
            return tmp.Length.ToString().PadLeft(4, '0') + tmp;   
        }
    }
}
