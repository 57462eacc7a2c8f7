// Typed data set dtsTablePay: the tables and queries that the service reads and writes (hand-written in the form the
// designer gives, because the designer files are not in the repository).
using System;
using System.Data;
using System.Data.SqlClient;

namespace BeldeTra
{
    public partial class dtsTablePay : DataSet
    {
        public dtsTablePay()
        {
            DataSetName = "dtsTablePay";
            Tables.Add(new tblTablePurchaseDataTable());
            Tables.Add(new tblPaymentTypeDataTable());
        }

        public tblTablePurchaseDataTable tblTablePurchase { get { return (tblTablePurchaseDataTable)Tables["tblTablePurchase"]; } }

        public partial class tblTablePurchaseDataTable : TypedTableBase<tblTablePurchaseRow>
        {
            public tblTablePurchaseDataTable()
            {
                TableName = "tblTablePurchase";
                // The charge reads a row by position too: [1] table, [2] check number, [3] balance.
                Columns.Add("cashier_no", typeof(string));
                Columns.Add("table_no", typeof(string));
                Columns.Add("receipt_no", typeof(string));
                Columns.Add("balance", typeof(decimal));
                Columns.Add("proc_sequence", typeof(int));
                Columns.Add("terminal_no", typeof(string));
                Columns.Add("gprs_id", typeof(string));
                Columns.Add("reg_code", typeof(string));
                Columns.Add("CheckLabel", typeof(string));
                Columns["proc_sequence"].AutoIncrement = true; Columns["proc_sequence"].AutoIncrementSeed = -1; Columns["proc_sequence"].AutoIncrementStep = -1;
            }
            public int Count { get { return Rows.Count; } }
            public tblTablePurchaseRow this[int index] { get { return (tblTablePurchaseRow)Rows[index]; } }
            public DataColumn proc_sequenceColumn { get { return Columns["proc_sequence"]; } }
            public DataColumn terminal_noColumn { get { return Columns["terminal_no"]; } }
            public DataColumn gprs_idColumn { get { return Columns["gprs_id"]; } }
            public DataColumn reg_codeColumn { get { return Columns["reg_code"]; } }
            public DataColumn cashier_noColumn { get { return Columns["cashier_no"]; } }
            public DataColumn table_noColumn { get { return Columns["table_no"]; } }
            public DataColumn receipt_noColumn { get { return Columns["receipt_no"]; } }
            public DataColumn CheckLabelColumn { get { return Columns["CheckLabel"]; } }
            public DataColumn balanceColumn { get { return Columns["balance"]; } }
            public tblTablePurchaseRow NewtblTablePurchaseRow() { return (tblTablePurchaseRow)NewRow(); }
            public void AddtblTablePurchaseRow(tblTablePurchaseRow row) { Rows.Add(row); }
            protected override DataTable CreateInstance() { return new tblTablePurchaseDataTable(); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new tblTablePurchaseRow(builder); }
            protected override Type GetRowType() { return typeof(tblTablePurchaseRow); }
        }

        public partial class tblTablePurchaseRow : DataRow
        {
            internal tblTablePurchaseRow(DataRowBuilder builder) : base(builder) { }
            public int proc_sequence { get { return Get<int>("proc_sequence"); } set { this["proc_sequence"] = value; } }
            public bool Isproc_sequenceNull() { return IsNull("proc_sequence"); } public void Setproc_sequenceNull() { this["proc_sequence"] = Convert.DBNull; }
            public string terminal_no { get { return Get<string>("terminal_no"); } set { this["terminal_no"] = value; } }
            public bool Isterminal_noNull() { return IsNull("terminal_no"); } public void Setterminal_noNull() { this["terminal_no"] = Convert.DBNull; }
            public string gprs_id { get { return Get<string>("gprs_id"); } set { this["gprs_id"] = value; } }
            public bool Isgprs_idNull() { return IsNull("gprs_id"); } public void Setgprs_idNull() { this["gprs_id"] = Convert.DBNull; }
            public string reg_code { get { return Get<string>("reg_code"); } set { this["reg_code"] = value; } }
            public bool Isreg_codeNull() { return IsNull("reg_code"); } public void Setreg_codeNull() { this["reg_code"] = Convert.DBNull; }
            public string cashier_no { get { return Get<string>("cashier_no"); } set { this["cashier_no"] = value; } }
            public bool Iscashier_noNull() { return IsNull("cashier_no"); } public void Setcashier_noNull() { this["cashier_no"] = Convert.DBNull; }
            public string table_no { get { return Get<string>("table_no"); } set { this["table_no"] = value; } }
            public bool Istable_noNull() { return IsNull("table_no"); } public void Settable_noNull() { this["table_no"] = Convert.DBNull; }
            public string receipt_no { get { return Get<string>("receipt_no"); } set { this["receipt_no"] = value; } }
            public bool Isreceipt_noNull() { return IsNull("receipt_no"); } public void Setreceipt_noNull() { this["receipt_no"] = Convert.DBNull; }
            public string CheckLabel { get { return Get<string>("CheckLabel"); } set { this["CheckLabel"] = value; } }
            public bool IsCheckLabelNull() { return IsNull("CheckLabel"); } public void SetCheckLabelNull() { this["CheckLabel"] = Convert.DBNull; }
            public decimal balance { get { return Get<decimal>("balance"); } set { this["balance"] = value; } }
            public bool IsbalanceNull() { return IsNull("balance"); } public void SetbalanceNull() { this["balance"] = Convert.DBNull; }
            private T Get<T>(string column)
            {
                object value = this[column];
                if (value is DBNull && typeof(T) == typeof(string)) return default(T);
                if (value is DBNull) throw new StrongTypingException("The value for column '" + column + "' in table 'tblTablePurchase' is DBNull.");
                return (T)value;
            }
        }

        public tblPaymentTypeDataTable tblPaymentType { get { return (tblPaymentTypeDataTable)Tables["tblPaymentType"]; } }

        public partial class tblPaymentTypeDataTable : TypedTableBase<tblPaymentTypeRow>
        {
            public tblPaymentTypeDataTable()
            {
                TableName = "tblPaymentType";
                Columns.Add("payment_code", typeof(string));
                Columns.Add("payment_desc", typeof(string));
                Columns.Add("CheckLabel", typeof(string));
                Columns.Add("balance", typeof(decimal));
            }
            public int Count { get { return Rows.Count; } }
            public tblPaymentTypeRow this[int index] { get { return (tblPaymentTypeRow)Rows[index]; } }
            public DataColumn payment_codeColumn { get { return Columns["payment_code"]; } }
            public DataColumn payment_descColumn { get { return Columns["payment_desc"]; } }
            public DataColumn CheckLabelColumn { get { return Columns["CheckLabel"]; } }
            public DataColumn balanceColumn { get { return Columns["balance"]; } }
            public tblPaymentTypeRow NewtblPaymentTypeRow() { return (tblPaymentTypeRow)NewRow(); }
            public void AddtblPaymentTypeRow(tblPaymentTypeRow row) { Rows.Add(row); }
            protected override DataTable CreateInstance() { return new tblPaymentTypeDataTable(); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new tblPaymentTypeRow(builder); }
            protected override Type GetRowType() { return typeof(tblPaymentTypeRow); }
        }

        public partial class tblPaymentTypeRow : DataRow
        {
            internal tblPaymentTypeRow(DataRowBuilder builder) : base(builder) { }
            public string payment_code { get { return Get<string>("payment_code"); } set { this["payment_code"] = value; } }
            public bool Ispayment_codeNull() { return IsNull("payment_code"); } public void Setpayment_codeNull() { this["payment_code"] = Convert.DBNull; }
            public string payment_desc { get { return Get<string>("payment_desc"); } set { this["payment_desc"] = value; } }
            public bool Ispayment_descNull() { return IsNull("payment_desc"); } public void Setpayment_descNull() { this["payment_desc"] = Convert.DBNull; }
            public string CheckLabel { get { return Get<string>("CheckLabel"); } set { this["CheckLabel"] = value; } }
            public bool IsCheckLabelNull() { return IsNull("CheckLabel"); } public void SetCheckLabelNull() { this["CheckLabel"] = Convert.DBNull; }
            public decimal balance { get { return Get<decimal>("balance"); } set { this["balance"] = value; } }
            public bool IsbalanceNull() { return IsNull("balance"); } public void SetbalanceNull() { this["balance"] = Convert.DBNull; }
            private T Get<T>(string column)
            {
                object value = this[column];
                if (value is DBNull && typeof(T) == typeof(string)) return default(T);
                if (value is DBNull) throw new StrongTypingException("The value for column '" + column + "' in table 'tblPaymentType' is DBNull.");
                return (T)value;
            }
        }
    }
}

namespace BeldeTra.dtsTablePayTableAdapters
{
    public partial class tblTablePurchaseTableAdapter : TypedTableAdapter
    {
        public tblTablePurchaseTableAdapter() : base("tblTablePurchase", "SELECT [proc_sequence], [terminal_no], [gprs_id], [reg_code], [cashier_no], [table_no], [receipt_no], [CheckLabel], [balance] FROM [tblTablePurchase]", new System.Collections.Generic.Dictionary<string, SqlDbType> { {"proc_sequence", SqlDbType.Int}, {"terminal_no", SqlDbType.NVarChar}, {"gprs_id", SqlDbType.NVarChar}, {"reg_code", SqlDbType.NVarChar}, {"cashier_no", SqlDbType.NVarChar}, {"table_no", SqlDbType.NVarChar}, {"receipt_no", SqlDbType.NVarChar}, {"CheckLabel", SqlDbType.NVarChar}, {"balance", SqlDbType.Decimal} }, new[] { "proc_sequence" }, "proc_sequence") { }
        public virtual int Fill(dtsTablePay.tblTablePurchaseDataTable dataTable) { return FillBy(dataTable, SelectSql); }
        public virtual dtsTablePay.tblTablePurchaseDataTable GetData() { dtsTablePay.tblTablePurchaseDataTable dataTable = new dtsTablePay.tblTablePurchaseDataTable(); FillBy(dataTable, SelectSql); return dataTable; }
        public virtual int FillByTerminalID4Check(dtsTablePay.tblTablePurchaseDataTable dataTable, string terminal_no) { return FillBy(dataTable, "SELECT * FROM tblTablePurchase WHERE terminal_no = @terminal_no AND balance > 0", "@terminal_no", terminal_no); }
        public virtual int ClearTerminalNoByID(string terminal_no) { return NonQuery("UPDATE tblTablePurchase SET terminal_no = NULL WHERE terminal_no = @terminal_no", "@terminal_no", terminal_no); }
        public virtual int RemoveZeroBalance() { return NonQuery("DELETE FROM tblTablePurchase WHERE balance <= 0"); }
        public virtual int Update_UpdateBalanceAfterProcess(decimal balance, string cashier_no, string table_no, string receipt_no) { return NonQuery("UPDATE tblTablePurchase SET balance = @balance WHERE cashier_no = @cashier_no AND table_no = @table_no AND receipt_no = @receipt_no", "@balance", balance, "@cashier_no", cashier_no, "@table_no", table_no, "@receipt_no", receipt_no); }
    }
    public partial class tblPaymentTypeTableAdapter : TypedTableAdapter
    {
        public tblPaymentTypeTableAdapter() : base("tblPaymentType", "SELECT [payment_code], [payment_desc], [CheckLabel], [balance] FROM [tblPaymentType]", new System.Collections.Generic.Dictionary<string, SqlDbType> { {"payment_code", SqlDbType.NVarChar}, {"payment_desc", SqlDbType.NVarChar}, {"CheckLabel", SqlDbType.NVarChar}, {"balance", SqlDbType.Decimal} }, new[] { "payment_code" }, "") { }
        public virtual int Fill(dtsTablePay.tblPaymentTypeDataTable dataTable) { return FillBy(dataTable, SelectSql); }
        public virtual dtsTablePay.tblPaymentTypeDataTable GetData() { dtsTablePay.tblPaymentTypeDataTable dataTable = new dtsTablePay.tblPaymentTypeDataTable(); FillBy(dataTable, SelectSql); return dataTable; }
        public virtual int AvailablePayments(dtsTablePay.tblPaymentTypeDataTable dataTable) { return FillBy(dataTable, "SELECT * FROM tblPaymentType"); }
    }
}
