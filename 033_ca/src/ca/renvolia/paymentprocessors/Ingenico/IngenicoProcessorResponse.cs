/*
 * Builds a tagged text reply for a terminal, along with its encoded byte form. Properties hold the
 * header and result tag values with defaults, and the nested IngenicoTables, IngenicoTable and
 * IngenicoCheck lists render table and check data separated by FS. GetRawTerminalMessage assembles
 * everything with four-digit length prefixes. GetEncodedTerminalMessageBytes encodes that text and
 * adds a byte-count prefix, recomputing it on every call.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace ca.renvolia.paymentprocessors.Ingenico
{
    public class IngenicoProcessorResponse :IngenicoProcessorMessageBase
    {

        private string _mtype = "TAG";
        private string _src = "TGI";
        private string _dest = "TERMINAL"; 
        private string _act = "NO";
        private string _ttype = "61";
        private string _clerk = string.Empty;
        private string _tsn = string.Empty;
        private string _seq = string.Empty;
        // NOTE... COUNT OF TABLES, NOT OF INDIVIDUAL CHECKS
        private string _tcnt = "1";
        private string _resp = "000";
        private string _rtext = "OK";

        private IngenicoTables _tables = new IngenicoTables();
        public string MTYPE
        {
            get { return _mtype; }
            set { _mtype = value; }
        }
        public string SRC
        {
            get { return _src; }
            set { _src = value; }
        }
        public string DEST
        {
            get { return _dest; }
            set { _dest = value; }
        }
        public string ACT
        {
            get { return _act; }
            set { _act = value; }
        }
        public string TCNT
        {
            get { return _tcnt; }
            set { _tcnt = value; }
        }
        public string RESP
        {
            get { return _resp; }
            set { _resp = value; }
        }
        public string RTEXT
        {
            get { return _rtext; }
            set { _rtext = value; }
        }
        public string TTYPE
        {
            get { return _ttype; }
            set { _ttype = value; }
        }
        public string CLERK
        {
            get { return _clerk; }
            set { _clerk = value; }
        }
        public string TSN
        {
            get { return _tsn; }
            set { _tsn = value; }
        }
        public string SEQ
        {
            get { return _seq; }
            set { _seq = value; }
        }
        public IngenicoTables Tables
        {
            get { return _tables; }
            set { _tables = value; }
        }

        /// <summary>
        /// Wraps the raw message: encodes it with MessageTools.Encode, then puts the encoded byte
        /// count in front as four ASCII digits. Example: 120 encoded bytes give the header 0120 and
        /// a 124-byte buffer, with the data copied in from index 4.
        /// </summary>
        public override byte[] GetEncodedTerminalMessageBytes()
        {
            string MsgText = GetRawTerminalMessage();
            byte[] EBuf = MessageTools.Encode(MsgText);

            byte[] Buf = new byte[EBuf.Length + 4];
            Encoding.ASCII.GetBytes(EBuf.Length.ToString().PadLeft(4, '0')).CopyTo(Buf, 0);
            EBuf.CopyTo(Buf, 4);
            return Buf;
        }
        public override string GetRawTerminalMessage()
        {
            // With the defaults this is <MTYPE>TAG<SRC>TGI<DEST>TERMINAL<ACT>NO, 39 characters
            // long, so it gets the prefix 0039.
            string MessageBody = "<MTYPE>" + MTYPE + "<SRC>" + SRC + "<DEST>" + DEST + "<ACT>" + ACT;
         
            // The header's length prefix comes first, then the header itself. The TCNT tag is
            // written only when Tables holds at least one table, and its number comes from
            // Tables.Count. TINFO is always written, and it is empty when there are no tables.
            string TempString = MessageBody.Length.ToString().PadLeft(4, '0') + MessageBody +
                (Tables.Count > 0 ? "<TCNT>" + Tables.Count : string.Empty) +
                "<TINFO>" + Tables.DataString() +
                "<RESP>" + RESP + "<RTEXT>" + RTEXT + "<TTYPE>" + TTYPE + "<CLERK>" + CLERK +
                "<TSN>" + TSN + "<SEQ>" + SEQ;

            // The whole string gets its own four-digit length prefix as well; PadLeft never
            // truncates, so a length over 9999 gives a five-digit prefix.
            return TempString.Length.ToString().PadLeft(4, '0') + TempString;
        }
        public class IngenicoTables : List<IngenicoTable>
        {
            public IngenicoTables()
                : base()
            { }

            /// <summary>
            /// Joins each table's DataString in list order; an empty list gives an empty string.
            /// </summary>
            public string DataString()
            {
                string sReturn = string.Empty;
                foreach(IngenicoTable nextOne in this)
                {
                    sReturn += nextOne.DataString();
                }
                return sReturn;
            }

        }
        public class IngenicoTable : List<IngenicoCheck>
        {
            public int TableNumber = 0;
            public string TableName = string.Empty;
        
            public IngenicoTable()
                : base()
            { }
            public string DataString()
            {
                // Writes the table number, name and check count, each followed by FS, then every
                // check. Example: table 3 named T3 holding check 12 with amount 500 and tax 65
                // gives 3 FS T3 FS 1 FS 12 FS 500 FS 65 FS.
                string sReturn = TableNumber.ToString() + Constants.ASCIIText.FS + TableName + Constants.ASCIIText.FS + Count.ToString() + Constants.ASCIIText.FS;
                foreach (IngenicoCheck nextOne in this)
                {
                    sReturn += nextOne.DataString();
                }
                return sReturn;
            }
        }
        public class IngenicoCheck
        {
            public int Amount = 0;
            public int CheckNumber = 0;
            public int TaxAmount = 0;

            public IngenicoCheck()
                :base()
            {

            }

            public string DataString()
            {
                // Amount is padded to at least two digits, so 5 becomes 05 while 500 stays 500;
                // the check number and tax are written unpadded.
                return CheckNumber.ToString() + Constants.ASCIIText.FS + Amount.ToString().PadLeft(2, '0') + Constants.ASCIIText.FS + TaxAmount.ToString() + Constants.ASCIIText.FS;
            }
        }

    }
}
