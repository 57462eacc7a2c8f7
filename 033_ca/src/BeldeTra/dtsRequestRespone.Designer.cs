// Typed data set dtsRequestRespone: the tables and queries that the service reads and writes (hand-written in the form the
// designer gives, because the designer files are not in the repository).
using System;
using System.Data;
using System.Data.SqlClient;

namespace BeldeTra
{
    public partial class dtsRequestRespone : DataSet
    {
        public dtsRequestRespone()
        {
            DataSetName = "dtsRequestRespone";
            Tables.Add(new tblRequestDataTable());
            Tables.Add(new tblResponseDataTable());
            Tables.Add(new tblResponseFailDataTable());
            Tables.Add(new tblReceiptDataTable());
        }

        public tblRequestDataTable tblRequest { get { return (tblRequestDataTable)Tables["tblRequest"]; } }

        public partial class tblRequestDataTable : TypedTableBase<tblRequestRow>
        {
            public tblRequestDataTable()
            {
                TableName = "tblRequest";
                Columns.Add("payl_trans_id", typeof(string));
                Columns.Add("location", typeof(string));
                Columns.Add("register", typeof(string));
                Columns.Add("trans_no", typeof(int));
                Columns.Add("request_type", typeof(string));
                Columns.Add("action_type", typeof(string));
                Columns.Add("req_trans_id", typeof(string));
                Columns.Add("amount", typeof(int));
                Columns.Add("card_no", typeof(string));
                Columns.Add("orig_card_code", typeof(string));
                Columns.Add("invoice_no", typeof(string));
                Columns.Add("cvm_resp", typeof(string));
                Columns.Add("ref_no", typeof(string));
                Columns.Add("cashier", typeof(string));
                Columns.Add("terminal_no", typeof(string));
                Columns.Add("Orig_Auth_Code", typeof(string));
                Columns.Add("ip_address", typeof(string));
                Columns.Add("table_no", typeof(string));
                Columns.Add("Ext", typeof(string));
                Columns.Add("trans_date", typeof(string));
                Columns.Add("trans_time", typeof(string));
                Columns.Add("provider", typeof(string));
                Columns.Add("terminal_id", typeof(string));
                Columns.Add("track2", typeof(string));
                Columns.Add("additional_input", typeof(string));
                Columns.Add("recpt_customer", typeof(string));
                Columns.Add("ack", typeof(string));
                Columns.Add("tablePayTransactionToken", typeof(global::System.Guid));
                Columns.Add("customer", typeof(string));
                Columns.Add("order", typeof(string));
                Columns.Add("isTablePayTransaction", typeof(bool));
                Columns.Add("isQueued", typeof(bool));
                Columns.Add("msg_src_type", typeof(string));
                Columns.Add("trans_id_to_void", typeof(string));
                Columns.Add("original_trans_id", typeof(string));
                Columns.Add("welberio_trans_id", typeof(string));
                Columns.Add("charge_type", typeof(string));
                Columns.Add("CardType", typeof(string));
                Columns.Add("exp_dt", typeof(string));
                Columns.Add("gprs_id", typeof(string));
                Columns.Add("TaxAmount", typeof(int));
                Columns.Add("tip_amt", typeof(string));
                Columns.Add("token", typeof(string));
                Columns.Add("batch_no", typeof(string));
                Columns.Add("IDB_KEY", typeof(string));
                Columns.Add("IDB_MID", typeof(string));
                Columns.Add("dataToParse", typeof(string));
                Columns.Add("preAuthReference", typeof(string));
                Columns.Add("receipt_no", typeof(string));
                Columns.Add("CheckLabel", typeof(string));
            }
            public int Count { get { return Rows.Count; } }
            public tblRequestRow this[int index] { get { return (tblRequestRow)Rows[index]; } }
            public DataColumn payl_trans_idColumn { get { return Columns["payl_trans_id"]; } }
            public DataColumn locationColumn { get { return Columns["location"]; } }
            public DataColumn registerColumn { get { return Columns["register"]; } }
            public DataColumn trans_noColumn { get { return Columns["trans_no"]; } }
            public DataColumn request_typeColumn { get { return Columns["request_type"]; } }
            public DataColumn action_typeColumn { get { return Columns["action_type"]; } }
            public DataColumn req_trans_idColumn { get { return Columns["req_trans_id"]; } }
            public DataColumn amountColumn { get { return Columns["amount"]; } }
            public DataColumn card_noColumn { get { return Columns["card_no"]; } }
            public DataColumn orig_card_codeColumn { get { return Columns["orig_card_code"]; } }
            public DataColumn invoice_noColumn { get { return Columns["invoice_no"]; } }
            public DataColumn cvm_respColumn { get { return Columns["cvm_resp"]; } }
            public DataColumn ref_noColumn { get { return Columns["ref_no"]; } }
            public DataColumn cashierColumn { get { return Columns["cashier"]; } }
            public DataColumn terminal_noColumn { get { return Columns["terminal_no"]; } }
            public DataColumn Orig_Auth_CodeColumn { get { return Columns["Orig_Auth_Code"]; } }
            public DataColumn ip_addressColumn { get { return Columns["ip_address"]; } }
            public DataColumn table_noColumn { get { return Columns["table_no"]; } }
            public DataColumn ExtColumn { get { return Columns["Ext"]; } }
            public DataColumn trans_dateColumn { get { return Columns["trans_date"]; } }
            public DataColumn trans_timeColumn { get { return Columns["trans_time"]; } }
            public DataColumn providerColumn { get { return Columns["provider"]; } }
            public DataColumn terminal_idColumn { get { return Columns["terminal_id"]; } }
            public DataColumn track2Column { get { return Columns["track2"]; } }
            public DataColumn additional_inputColumn { get { return Columns["additional_input"]; } }
            public DataColumn recpt_customerColumn { get { return Columns["recpt_customer"]; } }
            public DataColumn ackColumn { get { return Columns["ack"]; } }
            public DataColumn tablePayTransactionTokenColumn { get { return Columns["tablePayTransactionToken"]; } }
            public DataColumn customerColumn { get { return Columns["customer"]; } }
            public DataColumn orderColumn { get { return Columns["order"]; } }
            public DataColumn isTablePayTransactionColumn { get { return Columns["isTablePayTransaction"]; } }
            public DataColumn isQueuedColumn { get { return Columns["isQueued"]; } }
            public DataColumn msg_src_typeColumn { get { return Columns["msg_src_type"]; } }
            public DataColumn trans_id_to_voidColumn { get { return Columns["trans_id_to_void"]; } }
            public DataColumn original_trans_idColumn { get { return Columns["original_trans_id"]; } }
            public DataColumn welberio_trans_idColumn { get { return Columns["welberio_trans_id"]; } }
            public DataColumn charge_typeColumn { get { return Columns["charge_type"]; } }
            public DataColumn CardTypeColumn { get { return Columns["CardType"]; } }
            public DataColumn exp_dtColumn { get { return Columns["exp_dt"]; } }
            public DataColumn gprs_idColumn { get { return Columns["gprs_id"]; } }
            public DataColumn TaxAmountColumn { get { return Columns["TaxAmount"]; } }
            public DataColumn tip_amtColumn { get { return Columns["tip_amt"]; } }
            public DataColumn tokenColumn { get { return Columns["token"]; } }
            public DataColumn batch_noColumn { get { return Columns["batch_no"]; } }
            public DataColumn IDB_KEYColumn { get { return Columns["IDB_KEY"]; } }
            public DataColumn IDB_MIDColumn { get { return Columns["IDB_MID"]; } }
            public DataColumn dataToParseColumn { get { return Columns["dataToParse"]; } }
            public DataColumn preAuthReferenceColumn { get { return Columns["preAuthReference"]; } }
            public tblRequestRow NewtblRequestRow() { return (tblRequestRow)NewRow(); }
            public void AddtblRequestRow(tblRequestRow row) { Rows.Add(row); }
            public tblRequestRow AddtblRequestRow(string @payl_trans_id, string @location, string @register, int @trans_no, string @request_type, string @action_type, string @req_trans_id, int @amount, string @card_no, string @orig_card_code, string @invoice_no, string @cvm_resp, string @ref_no, string @cashier, string @terminal_no, string @Orig_Auth_Code, string @ip_address, string @table_no, string @Ext, string @trans_date, string @trans_time, string @provider, string @terminal_id, string @track2, string @additional_input, string @recpt_customer, string @ack, global::System.Guid @tablePayTransactionToken, string @customer, string @order, bool @isTablePayTransaction, bool @isQueued, string @msg_src_type, string @trans_id_to_void, string @original_trans_id, string @welberio_trans_id, string @charge_type, string @CardType, string @exp_dt, string @gprs_id, int @TaxAmount, string @tip_amt)
            {
                tblRequestRow row = (tblRequestRow)NewRow();
                object[] values = new object[Columns.Count];
                values[Columns.IndexOf("payl_trans_id")] = @payl_trans_id;
                values[Columns.IndexOf("location")] = @location;
                values[Columns.IndexOf("register")] = @register;
                values[Columns.IndexOf("trans_no")] = @trans_no;
                values[Columns.IndexOf("request_type")] = @request_type;
                values[Columns.IndexOf("action_type")] = @action_type;
                values[Columns.IndexOf("req_trans_id")] = @req_trans_id;
                values[Columns.IndexOf("amount")] = @amount;
                values[Columns.IndexOf("card_no")] = @card_no;
                values[Columns.IndexOf("orig_card_code")] = @orig_card_code;
                values[Columns.IndexOf("invoice_no")] = @invoice_no;
                values[Columns.IndexOf("cvm_resp")] = @cvm_resp;
                values[Columns.IndexOf("ref_no")] = @ref_no;
                values[Columns.IndexOf("cashier")] = @cashier;
                values[Columns.IndexOf("terminal_no")] = @terminal_no;
                values[Columns.IndexOf("Orig_Auth_Code")] = @Orig_Auth_Code;
                values[Columns.IndexOf("ip_address")] = @ip_address;
                values[Columns.IndexOf("table_no")] = @table_no;
                values[Columns.IndexOf("Ext")] = @Ext;
                values[Columns.IndexOf("trans_date")] = @trans_date;
                values[Columns.IndexOf("trans_time")] = @trans_time;
                values[Columns.IndexOf("provider")] = @provider;
                values[Columns.IndexOf("terminal_id")] = @terminal_id;
                values[Columns.IndexOf("track2")] = @track2;
                values[Columns.IndexOf("additional_input")] = @additional_input;
                values[Columns.IndexOf("recpt_customer")] = @recpt_customer;
                values[Columns.IndexOf("ack")] = @ack;
                values[Columns.IndexOf("tablePayTransactionToken")] = @tablePayTransactionToken;
                values[Columns.IndexOf("customer")] = @customer;
                values[Columns.IndexOf("order")] = @order;
                values[Columns.IndexOf("isTablePayTransaction")] = @isTablePayTransaction;
                values[Columns.IndexOf("isQueued")] = @isQueued;
                values[Columns.IndexOf("msg_src_type")] = @msg_src_type;
                values[Columns.IndexOf("trans_id_to_void")] = @trans_id_to_void;
                values[Columns.IndexOf("original_trans_id")] = @original_trans_id;
                values[Columns.IndexOf("welberio_trans_id")] = @welberio_trans_id;
                values[Columns.IndexOf("charge_type")] = @charge_type;
                values[Columns.IndexOf("CardType")] = @CardType;
                values[Columns.IndexOf("exp_dt")] = @exp_dt;
                values[Columns.IndexOf("gprs_id")] = @gprs_id;
                values[Columns.IndexOf("TaxAmount")] = @TaxAmount;
                values[Columns.IndexOf("tip_amt")] = @tip_amt;
                row.ItemArray = values;
                Rows.Add(row);
                return row;
            }
            protected override DataTable CreateInstance() { return new tblRequestDataTable(); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new tblRequestRow(builder); }
            protected override Type GetRowType() { return typeof(tblRequestRow); }
        }

        public partial class tblRequestRow : DataRow
        {
            internal tblRequestRow(DataRowBuilder builder) : base(builder) { }
            public string payl_trans_id { get { return Get<string>("payl_trans_id"); } set { this["payl_trans_id"] = value; } }
            public bool Ispayl_trans_idNull() { return IsNull("payl_trans_id"); } public void Setpayl_trans_idNull() { this["payl_trans_id"] = Convert.DBNull; }
            public string location { get { return Get<string>("location"); } set { this["location"] = value; } }
            public bool IslocationNull() { return IsNull("location"); } public void SetlocationNull() { this["location"] = Convert.DBNull; }
            public string register { get { return Get<string>("register"); } set { this["register"] = value; } }
            public bool IsregisterNull() { return IsNull("register"); } public void SetregisterNull() { this["register"] = Convert.DBNull; }
            public int trans_no { get { return Get<int>("trans_no"); } set { this["trans_no"] = value; } }
            public bool Istrans_noNull() { return IsNull("trans_no"); } public void Settrans_noNull() { this["trans_no"] = Convert.DBNull; }
            public string request_type { get { return Get<string>("request_type"); } set { this["request_type"] = value; } }
            public bool Isrequest_typeNull() { return IsNull("request_type"); } public void Setrequest_typeNull() { this["request_type"] = Convert.DBNull; }
            public string action_type { get { return Get<string>("action_type"); } set { this["action_type"] = value; } }
            public bool Isaction_typeNull() { return IsNull("action_type"); } public void Setaction_typeNull() { this["action_type"] = Convert.DBNull; }
            public string req_trans_id { get { return Get<string>("req_trans_id"); } set { this["req_trans_id"] = value; } }
            public bool Isreq_trans_idNull() { return IsNull("req_trans_id"); } public void Setreq_trans_idNull() { this["req_trans_id"] = Convert.DBNull; }
            public int amount { get { return Get<int>("amount"); } set { this["amount"] = value; } }
            public bool IsamountNull() { return IsNull("amount"); } public void SetamountNull() { this["amount"] = Convert.DBNull; }
            public string card_no { get { return Get<string>("card_no"); } set { this["card_no"] = value; } }
            public bool Iscard_noNull() { return IsNull("card_no"); } public void Setcard_noNull() { this["card_no"] = Convert.DBNull; }
            public string orig_card_code { get { return Get<string>("orig_card_code"); } set { this["orig_card_code"] = value; } }
            public bool Isorig_card_codeNull() { return IsNull("orig_card_code"); } public void Setorig_card_codeNull() { this["orig_card_code"] = Convert.DBNull; }
            public string invoice_no { get { return Get<string>("invoice_no"); } set { this["invoice_no"] = value; } }
            public bool Isinvoice_noNull() { return IsNull("invoice_no"); } public void Setinvoice_noNull() { this["invoice_no"] = Convert.DBNull; }
            public string cvm_resp { get { return Get<string>("cvm_resp"); } set { this["cvm_resp"] = value; } }
            public bool Iscvm_respNull() { return IsNull("cvm_resp"); } public void Setcvm_respNull() { this["cvm_resp"] = Convert.DBNull; }
            public string ref_no { get { return Get<string>("ref_no"); } set { this["ref_no"] = value; } }
            public bool Isref_noNull() { return IsNull("ref_no"); } public void Setref_noNull() { this["ref_no"] = Convert.DBNull; }
            public string cashier { get { return Get<string>("cashier"); } set { this["cashier"] = value; } }
            public bool IscashierNull() { return IsNull("cashier"); } public void SetcashierNull() { this["cashier"] = Convert.DBNull; }
            public string terminal_no { get { return Get<string>("terminal_no"); } set { this["terminal_no"] = value; } }
            public bool Isterminal_noNull() { return IsNull("terminal_no"); } public void Setterminal_noNull() { this["terminal_no"] = Convert.DBNull; }
            public string Orig_Auth_Code { get { return Get<string>("Orig_Auth_Code"); } set { this["Orig_Auth_Code"] = value; } }
            public bool IsOrig_Auth_CodeNull() { return IsNull("Orig_Auth_Code"); } public void SetOrig_Auth_CodeNull() { this["Orig_Auth_Code"] = Convert.DBNull; }
            public string ip_address { get { return Get<string>("ip_address"); } set { this["ip_address"] = value; } }
            public bool Isip_addressNull() { return IsNull("ip_address"); } public void Setip_addressNull() { this["ip_address"] = Convert.DBNull; }
            public string table_no { get { return Get<string>("table_no"); } set { this["table_no"] = value; } }
            public bool Istable_noNull() { return IsNull("table_no"); } public void Settable_noNull() { this["table_no"] = Convert.DBNull; }
            public string Ext { get { return Get<string>("Ext"); } set { this["Ext"] = value; } }
            public bool IsExtNull() { return IsNull("Ext"); } public void SetExtNull() { this["Ext"] = Convert.DBNull; }
            public string trans_date { get { return Get<string>("trans_date"); } set { this["trans_date"] = value; } }
            public bool Istrans_dateNull() { return IsNull("trans_date"); } public void Settrans_dateNull() { this["trans_date"] = Convert.DBNull; }
            public string trans_time { get { return Get<string>("trans_time"); } set { this["trans_time"] = value; } }
            public bool Istrans_timeNull() { return IsNull("trans_time"); } public void Settrans_timeNull() { this["trans_time"] = Convert.DBNull; }
            public string provider { get { return Get<string>("provider"); } set { this["provider"] = value; } }
            public bool IsproviderNull() { return IsNull("provider"); } public void SetproviderNull() { this["provider"] = Convert.DBNull; }
            public string terminal_id { get { return Get<string>("terminal_id"); } set { this["terminal_id"] = value; } }
            public bool Isterminal_idNull() { return IsNull("terminal_id"); } public void Setterminal_idNull() { this["terminal_id"] = Convert.DBNull; }
            public string track2 { get { return Get<string>("track2"); } set { this["track2"] = value; } }
            public bool Istrack2Null() { return IsNull("track2"); } public void Settrack2Null() { this["track2"] = Convert.DBNull; }
            public string additional_input { get { return Get<string>("additional_input"); } set { this["additional_input"] = value; } }
            public bool Isadditional_inputNull() { return IsNull("additional_input"); } public void Setadditional_inputNull() { this["additional_input"] = Convert.DBNull; }
            public string recpt_customer { get { return Get<string>("recpt_customer"); } set { this["recpt_customer"] = value; } }
            public bool Isrecpt_customerNull() { return IsNull("recpt_customer"); } public void Setrecpt_customerNull() { this["recpt_customer"] = Convert.DBNull; }
            public string ack { get { return Get<string>("ack"); } set { this["ack"] = value; } }
            public bool IsackNull() { return IsNull("ack"); } public void SetackNull() { this["ack"] = Convert.DBNull; }
            public global::System.Guid tablePayTransactionToken { get { return Get<global::System.Guid>("tablePayTransactionToken"); } set { this["tablePayTransactionToken"] = value; } }
            public bool IstablePayTransactionTokenNull() { return IsNull("tablePayTransactionToken"); } public void SettablePayTransactionTokenNull() { this["tablePayTransactionToken"] = Convert.DBNull; }
            public string customer { get { return Get<string>("customer"); } set { this["customer"] = value; } }
            public bool IscustomerNull() { return IsNull("customer"); } public void SetcustomerNull() { this["customer"] = Convert.DBNull; }
            public string order { get { return Get<string>("order"); } set { this["order"] = value; } }
            public bool IsorderNull() { return IsNull("order"); } public void SetorderNull() { this["order"] = Convert.DBNull; }
            public bool isTablePayTransaction { get { return Get<bool>("isTablePayTransaction"); } set { this["isTablePayTransaction"] = value; } }
            public bool IsisTablePayTransactionNull() { return IsNull("isTablePayTransaction"); } public void SetisTablePayTransactionNull() { this["isTablePayTransaction"] = Convert.DBNull; }
            public bool isQueued { get { return Get<bool>("isQueued"); } set { this["isQueued"] = value; } }
            public bool IsisQueuedNull() { return IsNull("isQueued"); } public void SetisQueuedNull() { this["isQueued"] = Convert.DBNull; }
            public string msg_src_type { get { return Get<string>("msg_src_type"); } set { this["msg_src_type"] = value; } }
            public bool Ismsg_src_typeNull() { return IsNull("msg_src_type"); } public void Setmsg_src_typeNull() { this["msg_src_type"] = Convert.DBNull; }
            public string trans_id_to_void { get { return Get<string>("trans_id_to_void"); } set { this["trans_id_to_void"] = value; } }
            public bool Istrans_id_to_voidNull() { return IsNull("trans_id_to_void"); } public void Settrans_id_to_voidNull() { this["trans_id_to_void"] = Convert.DBNull; }
            public string original_trans_id { get { return Get<string>("original_trans_id"); } set { this["original_trans_id"] = value; } }
            public bool Isoriginal_trans_idNull() { return IsNull("original_trans_id"); } public void Setoriginal_trans_idNull() { this["original_trans_id"] = Convert.DBNull; }
            public string welberio_trans_id { get { return Get<string>("welberio_trans_id"); } set { this["welberio_trans_id"] = value; } }
            public bool Iswelberio_trans_idNull() { return IsNull("welberio_trans_id"); } public void Setwelberio_trans_idNull() { this["welberio_trans_id"] = Convert.DBNull; }
            public string charge_type { get { return Get<string>("charge_type"); } set { this["charge_type"] = value; } }
            public bool Ischarge_typeNull() { return IsNull("charge_type"); } public void Setcharge_typeNull() { this["charge_type"] = Convert.DBNull; }
            public string CardType { get { return Get<string>("CardType"); } set { this["CardType"] = value; } }
            public bool IsCardTypeNull() { return IsNull("CardType"); } public void SetCardTypeNull() { this["CardType"] = Convert.DBNull; }
            public string exp_dt { get { return Get<string>("exp_dt"); } set { this["exp_dt"] = value; } }
            public bool Isexp_dtNull() { return IsNull("exp_dt"); } public void Setexp_dtNull() { this["exp_dt"] = Convert.DBNull; }
            public string gprs_id { get { return Get<string>("gprs_id"); } set { this["gprs_id"] = value; } }
            public bool Isgprs_idNull() { return IsNull("gprs_id"); } public void Setgprs_idNull() { this["gprs_id"] = Convert.DBNull; }
            public int TaxAmount { get { return Get<int>("TaxAmount"); } set { this["TaxAmount"] = value; } }
            public bool IsTaxAmountNull() { return IsNull("TaxAmount"); } public void SetTaxAmountNull() { this["TaxAmount"] = Convert.DBNull; }
            public string tip_amt { get { return Get<string>("tip_amt"); } set { this["tip_amt"] = value; } }
            public bool Istip_amtNull() { return IsNull("tip_amt"); } public void Settip_amtNull() { this["tip_amt"] = Convert.DBNull; }
            public string token { get { return Get<string>("token"); } set { this["token"] = value; } }
            public bool IstokenNull() { return IsNull("token"); } public void SettokenNull() { this["token"] = Convert.DBNull; }
            public string batch_no { get { return Get<string>("batch_no"); } set { this["batch_no"] = value; } }
            public bool Isbatch_noNull() { return IsNull("batch_no"); } public void Setbatch_noNull() { this["batch_no"] = Convert.DBNull; }
            public string IDB_KEY { get { return Get<string>("IDB_KEY"); } set { this["IDB_KEY"] = value; } }
            public bool IsIDB_KEYNull() { return IsNull("IDB_KEY"); } public void SetIDB_KEYNull() { this["IDB_KEY"] = Convert.DBNull; }
            public string IDB_MID { get { return Get<string>("IDB_MID"); } set { this["IDB_MID"] = value; } }
            public bool IsIDB_MIDNull() { return IsNull("IDB_MID"); } public void SetIDB_MIDNull() { this["IDB_MID"] = Convert.DBNull; }
            public string dataToParse { get { return Get<string>("dataToParse"); } set { this["dataToParse"] = value; } }
            public bool IsdataToParseNull() { return IsNull("dataToParse"); } public void SetdataToParseNull() { this["dataToParse"] = Convert.DBNull; }
            public string preAuthReference { get { return Get<string>("preAuthReference"); } set { this["preAuthReference"] = value; } }
            public bool IspreAuthReferenceNull() { return IsNull("preAuthReference"); } public void SetpreAuthReferenceNull() { this["preAuthReference"] = Convert.DBNull; }
            private T Get<T>(string column)
            {
                object value = this[column];
                if (value is DBNull && typeof(T) == typeof(string)) return default(T);
                if (value is DBNull) throw new StrongTypingException("The value for column '" + column + "' in table 'tblRequest' is DBNull.");
                return (T)value;
            }
        }

        public tblResponseDataTable tblResponse { get { return (tblResponseDataTable)Tables["tblResponse"]; } }

        public partial class tblResponseDataTable : TypedTableBase<tblResponseRow>
        {
            public tblResponseDataTable()
            {
                TableName = "tblResponse";
                AddColumns(this);
            }
            /// <summary>The columns of tblResponse; tblResponseFail has the same ones.</summary>
            internal static void AddColumns(DataTable table)
            {
                table.Columns.Add("payl_trans_id", typeof(string));
                table.Columns.Add("location", typeof(string));
                table.Columns.Add("register", typeof(string));
                table.Columns.Add("trans_no", typeof(int));
                table.Columns.Add("request_type", typeof(string));
                table.Columns.Add("action_type", typeof(string));
                table.Columns.Add("req_trans_id", typeof(string));
                table.Columns.Add("resp_code", typeof(string));
                table.Columns.Add("resp_msg", typeof(string));
                table.Columns.Add("payl_trn_time", typeof(global::System.DateTime));
                table.Columns.Add("welberio_trans_id", typeof(string));
                table.Columns.Add("welberio_trn_time", typeof(global::System.DateTime));
                table.Columns.Add("provider", typeof(string));
                table.Columns.Add("provider_trans_id", typeof(string));
                table.Columns.Add("processed_amt", typeof(string));
                table.Columns.Add("tip_amt", typeof(string));
                table.Columns.Add("cashBack", typeof(string));
                table.Columns.Add("surcharge", typeof(string));
                table.Columns.Add("donation", typeof(string));
                table.Columns.Add("g_card_balance", typeof(string));
                table.Columns.Add("card_no", typeof(string));
                table.Columns.Add("card_type", typeof(string));
                table.Columns.Add("card_code", typeof(string));
                table.Columns.Add("card_exp_dt", typeof(string));
                table.Columns.Add("card_entry_mode", typeof(string));
                table.Columns.Add("cust_card_desc", typeof(string));
                table.Columns.Add("cust_name", typeof(string));
                table.Columns.Add("cust_lang", typeof(string));
                table.Columns.Add("cust_ref", typeof(string));
                table.Columns.Add("cust_endorse", typeof(string));
                table.Columns.Add("merch_endorse", typeof(string));
                table.Columns.Add("account", typeof(string));
                table.Columns.Add("acked", typeof(int));
                table.Columns.Add("isPartialApproval", typeof(bool));
                table.Columns.Add("Demo", typeof(bool));
                table.Columns.Add("postedToPos", typeof(bool));
                table.Columns.Add("status_dt", typeof(global::System.DateTime));
                table.Columns.Add("setForReturn", typeof(bool));
                table.Columns.Add("trans_date", typeof(string));
                table.Columns.Add("trans_time", typeof(string));
                table.Columns.Add("trans_code", typeof(string));
                table.Columns.Add("trans_status", typeof(string));
                table.Columns.Add("batch_no", typeof(string));
                table.Columns.Add("invoice_no", typeof(string));
                table.Columns.Add("sequenceNumber", typeof(string));
                table.Columns.Add("trace", typeof(string));
                table.Columns.Add("terminal_no", typeof(string));
                table.Columns.Add("terminal_id", typeof(string));
                table.Columns.Add("terminal_ref_no", typeof(string));
                table.Columns.Add("tid", typeof(string));
                table.Columns.Add("device_id", typeof(string));
                table.Columns.Add("table_no", typeof(string));
                table.Columns.Add("cashier", typeof(string));
                table.Columns.Add("host_response_code", typeof(string));
                table.Columns.Add("host_response_text", typeof(string));
                table.Columns.Add("bankResponseCode", typeof(string));
                table.Columns.Add("HostCardType", typeof(string));
                table.Columns.Add("HostCardEntryCode", typeof(string));
                table.Columns.Add("HostISOCode", typeof(string));
                table.Columns.Add("HostStatusCust", typeof(string));
                table.Columns.Add("HostStatusMerch", typeof(string));
                table.Columns.Add("Currencycode", typeof(string));
                table.Columns.Add("amt_currency_code", typeof(string));
                table.Columns.Add("cvd_response", typeof(string));
                table.Columns.Add("cvm_result", typeof(string));
                table.Columns.Add("debit_rrn", typeof(string));
                table.Columns.Add("merchantId", typeof(string));
                table.Columns.Add("merchantName", typeof(string));
                table.Columns.Add("transactionReferenceNumber", typeof(string));
                table.Columns.Add("sig_req", typeof(string));
                table.Columns.Add("signature_capture", typeof(string));
                table.Columns.Add("mime_type", typeof(string));
                table.Columns.Add("token", typeof(string));
                table.Columns.Add("tokenexp", typeof(string));
                table.Columns.Add("emv_ac", typeof(string));
                table.Columns.Add("emv_ac_type", typeof(string));
                table.Columns.Add("emv_aid", typeof(string));
                table.Columns.Add("emv_aip", typeof(string));
                table.Columns.Add("emv_app_label", typeof(string));
                table.Columns.Add("emv_atc", typeof(string));
                table.Columns.Add("emv_cmvr", typeof(string));
                table.Columns.Add("emv_iacdf", typeof(string));
                table.Columns.Add("emv_iacdn", typeof(string));
                table.Columns.Add("emv_iacol", typeof(string));
                table.Columns.Add("emv_iad", typeof(string));
                table.Columns.Add("emv_name", typeof(string));
                table.Columns.Add("emv_ps", typeof(string));
                table.Columns.Add("emv_rfidctq", typeof(string));
                table.Columns.Add("emv_rfidttq", typeof(string));
                table.Columns.Add("emv_tc", typeof(string));
                table.Columns.Add("emv_tcd", typeof(string));
                table.Columns.Add("emv_tsi", typeof(string));
                table.Columns.Add("emv_tvr", typeof(string));
                table.Columns.Add("emv_upd", typeof(string));
                table.Columns.Add("header", typeof(string));
                table.Columns.Add("footer", typeof(string));
                table.Columns.Add("recpt_customer", typeof(string));
                table.Columns.Add("recpt_merchant", typeof(string));
                table.Columns.Add("recpt_giftcard", typeof(string));
            }
            public int Count { get { return Rows.Count; } }
            public tblResponseRow this[int index] { get { return (tblResponseRow)Rows[index]; } }
            public DataColumn payl_trans_idColumn { get { return Columns["payl_trans_id"]; } }
            public DataColumn locationColumn { get { return Columns["location"]; } }
            public DataColumn registerColumn { get { return Columns["register"]; } }
            public DataColumn trans_noColumn { get { return Columns["trans_no"]; } }
            public DataColumn request_typeColumn { get { return Columns["request_type"]; } }
            public DataColumn action_typeColumn { get { return Columns["action_type"]; } }
            public DataColumn req_trans_idColumn { get { return Columns["req_trans_id"]; } }
            public DataColumn resp_codeColumn { get { return Columns["resp_code"]; } }
            public DataColumn resp_msgColumn { get { return Columns["resp_msg"]; } }
            public DataColumn payl_trn_timeColumn { get { return Columns["payl_trn_time"]; } }
            public DataColumn welberio_trans_idColumn { get { return Columns["welberio_trans_id"]; } }
            public DataColumn welberio_trn_timeColumn { get { return Columns["welberio_trn_time"]; } }
            public DataColumn providerColumn { get { return Columns["provider"]; } }
            public DataColumn provider_trans_idColumn { get { return Columns["provider_trans_id"]; } }
            public DataColumn processed_amtColumn { get { return Columns["processed_amt"]; } }
            public DataColumn tip_amtColumn { get { return Columns["tip_amt"]; } }
            public DataColumn cashBackColumn { get { return Columns["cashBack"]; } }
            public DataColumn surchargeColumn { get { return Columns["surcharge"]; } }
            public DataColumn donationColumn { get { return Columns["donation"]; } }
            public DataColumn g_card_balanceColumn { get { return Columns["g_card_balance"]; } }
            public DataColumn card_noColumn { get { return Columns["card_no"]; } }
            public DataColumn card_typeColumn { get { return Columns["card_type"]; } }
            public DataColumn card_codeColumn { get { return Columns["card_code"]; } }
            public DataColumn card_exp_dtColumn { get { return Columns["card_exp_dt"]; } }
            public DataColumn card_entry_modeColumn { get { return Columns["card_entry_mode"]; } }
            public DataColumn cust_card_descColumn { get { return Columns["cust_card_desc"]; } }
            public DataColumn cust_nameColumn { get { return Columns["cust_name"]; } }
            public DataColumn cust_langColumn { get { return Columns["cust_lang"]; } }
            public DataColumn cust_refColumn { get { return Columns["cust_ref"]; } }
            public DataColumn cust_endorseColumn { get { return Columns["cust_endorse"]; } }
            public DataColumn merch_endorseColumn { get { return Columns["merch_endorse"]; } }
            public DataColumn accountColumn { get { return Columns["account"]; } }
            public DataColumn ackedColumn { get { return Columns["acked"]; } }
            public DataColumn isPartialApprovalColumn { get { return Columns["isPartialApproval"]; } }
            public DataColumn DemoColumn { get { return Columns["Demo"]; } }
            public DataColumn postedToPosColumn { get { return Columns["postedToPos"]; } }
            public DataColumn status_dtColumn { get { return Columns["status_dt"]; } }
            public DataColumn setForReturnColumn { get { return Columns["setForReturn"]; } }
            public DataColumn trans_dateColumn { get { return Columns["trans_date"]; } }
            public DataColumn trans_timeColumn { get { return Columns["trans_time"]; } }
            public DataColumn trans_codeColumn { get { return Columns["trans_code"]; } }
            public DataColumn trans_statusColumn { get { return Columns["trans_status"]; } }
            public DataColumn batch_noColumn { get { return Columns["batch_no"]; } }
            public DataColumn invoice_noColumn { get { return Columns["invoice_no"]; } }
            public DataColumn sequenceNumberColumn { get { return Columns["sequenceNumber"]; } }
            public DataColumn traceColumn { get { return Columns["trace"]; } }
            public DataColumn terminal_noColumn { get { return Columns["terminal_no"]; } }
            public DataColumn terminal_idColumn { get { return Columns["terminal_id"]; } }
            public DataColumn terminal_ref_noColumn { get { return Columns["terminal_ref_no"]; } }
            public DataColumn tidColumn { get { return Columns["tid"]; } }
            public DataColumn device_idColumn { get { return Columns["device_id"]; } }
            public DataColumn table_noColumn { get { return Columns["table_no"]; } }
            public DataColumn cashierColumn { get { return Columns["cashier"]; } }
            public DataColumn host_response_codeColumn { get { return Columns["host_response_code"]; } }
            public DataColumn host_response_textColumn { get { return Columns["host_response_text"]; } }
            public DataColumn bankResponseCodeColumn { get { return Columns["bankResponseCode"]; } }
            public DataColumn HostCardTypeColumn { get { return Columns["HostCardType"]; } }
            public DataColumn HostCardEntryCodeColumn { get { return Columns["HostCardEntryCode"]; } }
            public DataColumn HostISOCodeColumn { get { return Columns["HostISOCode"]; } }
            public DataColumn HostStatusCustColumn { get { return Columns["HostStatusCust"]; } }
            public DataColumn HostStatusMerchColumn { get { return Columns["HostStatusMerch"]; } }
            public DataColumn CurrencycodeColumn { get { return Columns["Currencycode"]; } }
            public DataColumn amt_currency_codeColumn { get { return Columns["amt_currency_code"]; } }
            public DataColumn cvd_responseColumn { get { return Columns["cvd_response"]; } }
            public DataColumn cvm_resultColumn { get { return Columns["cvm_result"]; } }
            public DataColumn debit_rrnColumn { get { return Columns["debit_rrn"]; } }
            public DataColumn merchantIdColumn { get { return Columns["merchantId"]; } }
            public DataColumn merchantNameColumn { get { return Columns["merchantName"]; } }
            public DataColumn transactionReferenceNumberColumn { get { return Columns["transactionReferenceNumber"]; } }
            public DataColumn sig_reqColumn { get { return Columns["sig_req"]; } }
            public DataColumn signature_captureColumn { get { return Columns["signature_capture"]; } }
            public DataColumn mime_typeColumn { get { return Columns["mime_type"]; } }
            public DataColumn tokenColumn { get { return Columns["token"]; } }
            public DataColumn tokenexpColumn { get { return Columns["tokenexp"]; } }
            public DataColumn emv_acColumn { get { return Columns["emv_ac"]; } }
            public DataColumn emv_ac_typeColumn { get { return Columns["emv_ac_type"]; } }
            public DataColumn emv_aidColumn { get { return Columns["emv_aid"]; } }
            public DataColumn emv_aipColumn { get { return Columns["emv_aip"]; } }
            public DataColumn emv_app_labelColumn { get { return Columns["emv_app_label"]; } }
            public DataColumn emv_atcColumn { get { return Columns["emv_atc"]; } }
            public DataColumn emv_cmvrColumn { get { return Columns["emv_cmvr"]; } }
            public DataColumn emv_iacdfColumn { get { return Columns["emv_iacdf"]; } }
            public DataColumn emv_iacdnColumn { get { return Columns["emv_iacdn"]; } }
            public DataColumn emv_iacolColumn { get { return Columns["emv_iacol"]; } }
            public DataColumn emv_iadColumn { get { return Columns["emv_iad"]; } }
            public DataColumn emv_nameColumn { get { return Columns["emv_name"]; } }
            public DataColumn emv_psColumn { get { return Columns["emv_ps"]; } }
            public DataColumn emv_rfidctqColumn { get { return Columns["emv_rfidctq"]; } }
            public DataColumn emv_rfidttqColumn { get { return Columns["emv_rfidttq"]; } }
            public DataColumn emv_tcColumn { get { return Columns["emv_tc"]; } }
            public DataColumn emv_tcdColumn { get { return Columns["emv_tcd"]; } }
            public DataColumn emv_tsiColumn { get { return Columns["emv_tsi"]; } }
            public DataColumn emv_tvrColumn { get { return Columns["emv_tvr"]; } }
            public DataColumn emv_updColumn { get { return Columns["emv_upd"]; } }
            public DataColumn headerColumn { get { return Columns["header"]; } }
            public DataColumn footerColumn { get { return Columns["footer"]; } }
            public DataColumn recpt_customerColumn { get { return Columns["recpt_customer"]; } }
            public DataColumn recpt_merchantColumn { get { return Columns["recpt_merchant"]; } }
            public DataColumn recpt_giftcardColumn { get { return Columns["recpt_giftcard"]; } }
            public tblResponseRow NewtblResponseRow() { return (tblResponseRow)NewRow(); }
            public void AddtblResponseRow(tblResponseRow row) { Rows.Add(row); }
            protected override DataTable CreateInstance() { return new tblResponseDataTable(); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new tblResponseRow(builder); }
            protected override Type GetRowType() { return typeof(tblResponseRow); }
        }

        public partial class tblResponseRow : DataRow
        {
            internal tblResponseRow(DataRowBuilder builder) : base(builder) { }
            public string payl_trans_id { get { return Get<string>("payl_trans_id"); } set { this["payl_trans_id"] = value; } }
            public bool Ispayl_trans_idNull() { return IsNull("payl_trans_id"); } public void Setpayl_trans_idNull() { this["payl_trans_id"] = Convert.DBNull; }
            public string location { get { return Get<string>("location"); } set { this["location"] = value; } }
            public bool IslocationNull() { return IsNull("location"); } public void SetlocationNull() { this["location"] = Convert.DBNull; }
            public string register { get { return Get<string>("register"); } set { this["register"] = value; } }
            public bool IsregisterNull() { return IsNull("register"); } public void SetregisterNull() { this["register"] = Convert.DBNull; }
            public int trans_no { get { return Get<int>("trans_no"); } set { this["trans_no"] = value; } }
            public bool Istrans_noNull() { return IsNull("trans_no"); } public void Settrans_noNull() { this["trans_no"] = Convert.DBNull; }
            public string request_type { get { return Get<string>("request_type"); } set { this["request_type"] = value; } }
            public bool Isrequest_typeNull() { return IsNull("request_type"); } public void Setrequest_typeNull() { this["request_type"] = Convert.DBNull; }
            public string action_type { get { return Get<string>("action_type"); } set { this["action_type"] = value; } }
            public bool Isaction_typeNull() { return IsNull("action_type"); } public void Setaction_typeNull() { this["action_type"] = Convert.DBNull; }
            public string req_trans_id { get { return Get<string>("req_trans_id"); } set { this["req_trans_id"] = value; } }
            public bool Isreq_trans_idNull() { return IsNull("req_trans_id"); } public void Setreq_trans_idNull() { this["req_trans_id"] = Convert.DBNull; }
            public string resp_code { get { return Get<string>("resp_code"); } set { this["resp_code"] = value; } }
            public bool Isresp_codeNull() { return IsNull("resp_code"); } public void Setresp_codeNull() { this["resp_code"] = Convert.DBNull; }
            public string resp_msg { get { return Get<string>("resp_msg"); } set { this["resp_msg"] = value; } }
            public bool Isresp_msgNull() { return IsNull("resp_msg"); } public void Setresp_msgNull() { this["resp_msg"] = Convert.DBNull; }
            public global::System.DateTime payl_trn_time { get { return Get<global::System.DateTime>("payl_trn_time"); } set { this["payl_trn_time"] = value; } }
            public bool Ispayl_trn_timeNull() { return IsNull("payl_trn_time"); } public void Setpayl_trn_timeNull() { this["payl_trn_time"] = Convert.DBNull; }
            public string welberio_trans_id { get { return Get<string>("welberio_trans_id"); } set { this["welberio_trans_id"] = value; } }
            public bool Iswelberio_trans_idNull() { return IsNull("welberio_trans_id"); } public void Setwelberio_trans_idNull() { this["welberio_trans_id"] = Convert.DBNull; }
            public global::System.DateTime welberio_trn_time { get { return Get<global::System.DateTime>("welberio_trn_time"); } set { this["welberio_trn_time"] = value; } }
            public bool Iswelberio_trn_timeNull() { return IsNull("welberio_trn_time"); } public void Setwelberio_trn_timeNull() { this["welberio_trn_time"] = Convert.DBNull; }
            public string provider { get { return Get<string>("provider"); } set { this["provider"] = value; } }
            public bool IsproviderNull() { return IsNull("provider"); } public void SetproviderNull() { this["provider"] = Convert.DBNull; }
            public string provider_trans_id { get { return Get<string>("provider_trans_id"); } set { this["provider_trans_id"] = value; } }
            public bool Isprovider_trans_idNull() { return IsNull("provider_trans_id"); } public void Setprovider_trans_idNull() { this["provider_trans_id"] = Convert.DBNull; }
            public string processed_amt { get { return Get<string>("processed_amt"); } set { this["processed_amt"] = value; } }
            public bool Isprocessed_amtNull() { return IsNull("processed_amt"); } public void Setprocessed_amtNull() { this["processed_amt"] = Convert.DBNull; }
            public string tip_amt { get { return Get<string>("tip_amt"); } set { this["tip_amt"] = value; } }
            public bool Istip_amtNull() { return IsNull("tip_amt"); } public void Settip_amtNull() { this["tip_amt"] = Convert.DBNull; }
            public string cashBack { get { return Get<string>("cashBack"); } set { this["cashBack"] = value; } }
            public bool IscashBackNull() { return IsNull("cashBack"); } public void SetcashBackNull() { this["cashBack"] = Convert.DBNull; }
            public string surcharge { get { return Get<string>("surcharge"); } set { this["surcharge"] = value; } }
            public bool IssurchargeNull() { return IsNull("surcharge"); } public void SetsurchargeNull() { this["surcharge"] = Convert.DBNull; }
            public string donation { get { return Get<string>("donation"); } set { this["donation"] = value; } }
            public bool IsdonationNull() { return IsNull("donation"); } public void SetdonationNull() { this["donation"] = Convert.DBNull; }
            public string g_card_balance { get { return Get<string>("g_card_balance"); } set { this["g_card_balance"] = value; } }
            public bool Isg_card_balanceNull() { return IsNull("g_card_balance"); } public void Setg_card_balanceNull() { this["g_card_balance"] = Convert.DBNull; }
            public string card_no { get { return Get<string>("card_no"); } set { this["card_no"] = value; } }
            public bool Iscard_noNull() { return IsNull("card_no"); } public void Setcard_noNull() { this["card_no"] = Convert.DBNull; }
            public string card_type { get { return Get<string>("card_type"); } set { this["card_type"] = value; } }
            public bool Iscard_typeNull() { return IsNull("card_type"); } public void Setcard_typeNull() { this["card_type"] = Convert.DBNull; }
            public string card_code { get { return Get<string>("card_code"); } set { this["card_code"] = value; } }
            public bool Iscard_codeNull() { return IsNull("card_code"); } public void Setcard_codeNull() { this["card_code"] = Convert.DBNull; }
            public string card_exp_dt { get { return Get<string>("card_exp_dt"); } set { this["card_exp_dt"] = value; } }
            public bool Iscard_exp_dtNull() { return IsNull("card_exp_dt"); } public void Setcard_exp_dtNull() { this["card_exp_dt"] = Convert.DBNull; }
            public string card_entry_mode { get { return Get<string>("card_entry_mode"); } set { this["card_entry_mode"] = value; } }
            public bool Iscard_entry_modeNull() { return IsNull("card_entry_mode"); } public void Setcard_entry_modeNull() { this["card_entry_mode"] = Convert.DBNull; }
            public string cust_card_desc { get { return Get<string>("cust_card_desc"); } set { this["cust_card_desc"] = value; } }
            public bool Iscust_card_descNull() { return IsNull("cust_card_desc"); } public void Setcust_card_descNull() { this["cust_card_desc"] = Convert.DBNull; }
            public string cust_name { get { return Get<string>("cust_name"); } set { this["cust_name"] = value; } }
            public bool Iscust_nameNull() { return IsNull("cust_name"); } public void Setcust_nameNull() { this["cust_name"] = Convert.DBNull; }
            public string cust_lang { get { return Get<string>("cust_lang"); } set { this["cust_lang"] = value; } }
            public bool Iscust_langNull() { return IsNull("cust_lang"); } public void Setcust_langNull() { this["cust_lang"] = Convert.DBNull; }
            public string cust_ref { get { return Get<string>("cust_ref"); } set { this["cust_ref"] = value; } }
            public bool Iscust_refNull() { return IsNull("cust_ref"); } public void Setcust_refNull() { this["cust_ref"] = Convert.DBNull; }
            public string cust_endorse { get { return Get<string>("cust_endorse"); } set { this["cust_endorse"] = value; } }
            public bool Iscust_endorseNull() { return IsNull("cust_endorse"); } public void Setcust_endorseNull() { this["cust_endorse"] = Convert.DBNull; }
            public string merch_endorse { get { return Get<string>("merch_endorse"); } set { this["merch_endorse"] = value; } }
            public bool Ismerch_endorseNull() { return IsNull("merch_endorse"); } public void Setmerch_endorseNull() { this["merch_endorse"] = Convert.DBNull; }
            public string account { get { return Get<string>("account"); } set { this["account"] = value; } }
            public bool IsaccountNull() { return IsNull("account"); } public void SetaccountNull() { this["account"] = Convert.DBNull; }
            public int acked { get { return Get<int>("acked"); } set { this["acked"] = value; } }
            public bool IsackedNull() { return IsNull("acked"); } public void SetackedNull() { this["acked"] = Convert.DBNull; }
            public bool isPartialApproval { get { return Get<bool>("isPartialApproval"); } set { this["isPartialApproval"] = value; } }
            public bool IsisPartialApprovalNull() { return IsNull("isPartialApproval"); } public void SetisPartialApprovalNull() { this["isPartialApproval"] = Convert.DBNull; }
            public bool Demo { get { return Get<bool>("Demo"); } set { this["Demo"] = value; } }
            public bool IsDemoNull() { return IsNull("Demo"); } public void SetDemoNull() { this["Demo"] = Convert.DBNull; }
            public bool postedToPos { get { return Get<bool>("postedToPos"); } set { this["postedToPos"] = value; } }
            public bool IspostedToPosNull() { return IsNull("postedToPos"); } public void SetpostedToPosNull() { this["postedToPos"] = Convert.DBNull; }
            public global::System.DateTime status_dt { get { return Get<global::System.DateTime>("status_dt"); } set { this["status_dt"] = value; } }
            public bool Isstatus_dtNull() { return IsNull("status_dt"); } public void Setstatus_dtNull() { this["status_dt"] = Convert.DBNull; }
            public bool setForReturn { get { return Get<bool>("setForReturn"); } set { this["setForReturn"] = value; } }
            public bool IssetForReturnNull() { return IsNull("setForReturn"); } public void SetsetForReturnNull() { this["setForReturn"] = Convert.DBNull; }
            public string trans_date { get { return Get<string>("trans_date"); } set { this["trans_date"] = value; } }
            public bool Istrans_dateNull() { return IsNull("trans_date"); } public void Settrans_dateNull() { this["trans_date"] = Convert.DBNull; }
            public string trans_time { get { return Get<string>("trans_time"); } set { this["trans_time"] = value; } }
            public bool Istrans_timeNull() { return IsNull("trans_time"); } public void Settrans_timeNull() { this["trans_time"] = Convert.DBNull; }
            public string trans_code { get { return Get<string>("trans_code"); } set { this["trans_code"] = value; } }
            public bool Istrans_codeNull() { return IsNull("trans_code"); } public void Settrans_codeNull() { this["trans_code"] = Convert.DBNull; }
            public string trans_status { get { return Get<string>("trans_status"); } set { this["trans_status"] = value; } }
            public bool Istrans_statusNull() { return IsNull("trans_status"); } public void Settrans_statusNull() { this["trans_status"] = Convert.DBNull; }
            public string batch_no { get { return Get<string>("batch_no"); } set { this["batch_no"] = value; } }
            public bool Isbatch_noNull() { return IsNull("batch_no"); } public void Setbatch_noNull() { this["batch_no"] = Convert.DBNull; }
            public string invoice_no { get { return Get<string>("invoice_no"); } set { this["invoice_no"] = value; } }
            public bool Isinvoice_noNull() { return IsNull("invoice_no"); } public void Setinvoice_noNull() { this["invoice_no"] = Convert.DBNull; }
            public string sequenceNumber { get { return Get<string>("sequenceNumber"); } set { this["sequenceNumber"] = value; } }
            public bool IssequenceNumberNull() { return IsNull("sequenceNumber"); } public void SetsequenceNumberNull() { this["sequenceNumber"] = Convert.DBNull; }
            public string trace { get { return Get<string>("trace"); } set { this["trace"] = value; } }
            public bool IstraceNull() { return IsNull("trace"); } public void SettraceNull() { this["trace"] = Convert.DBNull; }
            public string terminal_no { get { return Get<string>("terminal_no"); } set { this["terminal_no"] = value; } }
            public bool Isterminal_noNull() { return IsNull("terminal_no"); } public void Setterminal_noNull() { this["terminal_no"] = Convert.DBNull; }
            public string terminal_id { get { return Get<string>("terminal_id"); } set { this["terminal_id"] = value; } }
            public bool Isterminal_idNull() { return IsNull("terminal_id"); } public void Setterminal_idNull() { this["terminal_id"] = Convert.DBNull; }
            public string terminal_ref_no { get { return Get<string>("terminal_ref_no"); } set { this["terminal_ref_no"] = value; } }
            public bool Isterminal_ref_noNull() { return IsNull("terminal_ref_no"); } public void Setterminal_ref_noNull() { this["terminal_ref_no"] = Convert.DBNull; }
            public string tid { get { return Get<string>("tid"); } set { this["tid"] = value; } }
            public bool IstidNull() { return IsNull("tid"); } public void SettidNull() { this["tid"] = Convert.DBNull; }
            public string device_id { get { return Get<string>("device_id"); } set { this["device_id"] = value; } }
            public bool Isdevice_idNull() { return IsNull("device_id"); } public void Setdevice_idNull() { this["device_id"] = Convert.DBNull; }
            public string table_no { get { return Get<string>("table_no"); } set { this["table_no"] = value; } }
            public bool Istable_noNull() { return IsNull("table_no"); } public void Settable_noNull() { this["table_no"] = Convert.DBNull; }
            public string cashier { get { return Get<string>("cashier"); } set { this["cashier"] = value; } }
            public bool IscashierNull() { return IsNull("cashier"); } public void SetcashierNull() { this["cashier"] = Convert.DBNull; }
            public string host_response_code { get { return Get<string>("host_response_code"); } set { this["host_response_code"] = value; } }
            public bool Ishost_response_codeNull() { return IsNull("host_response_code"); } public void Sethost_response_codeNull() { this["host_response_code"] = Convert.DBNull; }
            public string host_response_text { get { return Get<string>("host_response_text"); } set { this["host_response_text"] = value; } }
            public bool Ishost_response_textNull() { return IsNull("host_response_text"); } public void Sethost_response_textNull() { this["host_response_text"] = Convert.DBNull; }
            public string bankResponseCode { get { return Get<string>("bankResponseCode"); } set { this["bankResponseCode"] = value; } }
            public bool IsbankResponseCodeNull() { return IsNull("bankResponseCode"); } public void SetbankResponseCodeNull() { this["bankResponseCode"] = Convert.DBNull; }
            public string HostCardType { get { return Get<string>("HostCardType"); } set { this["HostCardType"] = value; } }
            public bool IsHostCardTypeNull() { return IsNull("HostCardType"); } public void SetHostCardTypeNull() { this["HostCardType"] = Convert.DBNull; }
            public string HostCardEntryCode { get { return Get<string>("HostCardEntryCode"); } set { this["HostCardEntryCode"] = value; } }
            public bool IsHostCardEntryCodeNull() { return IsNull("HostCardEntryCode"); } public void SetHostCardEntryCodeNull() { this["HostCardEntryCode"] = Convert.DBNull; }
            public string HostISOCode { get { return Get<string>("HostISOCode"); } set { this["HostISOCode"] = value; } }
            public bool IsHostISOCodeNull() { return IsNull("HostISOCode"); } public void SetHostISOCodeNull() { this["HostISOCode"] = Convert.DBNull; }
            public string HostStatusCust { get { return Get<string>("HostStatusCust"); } set { this["HostStatusCust"] = value; } }
            public bool IsHostStatusCustNull() { return IsNull("HostStatusCust"); } public void SetHostStatusCustNull() { this["HostStatusCust"] = Convert.DBNull; }
            public string HostStatusMerch { get { return Get<string>("HostStatusMerch"); } set { this["HostStatusMerch"] = value; } }
            public bool IsHostStatusMerchNull() { return IsNull("HostStatusMerch"); } public void SetHostStatusMerchNull() { this["HostStatusMerch"] = Convert.DBNull; }
            public string Currencycode { get { return Get<string>("Currencycode"); } set { this["Currencycode"] = value; } }
            public bool IsCurrencycodeNull() { return IsNull("Currencycode"); } public void SetCurrencycodeNull() { this["Currencycode"] = Convert.DBNull; }
            public string amt_currency_code { get { return Get<string>("amt_currency_code"); } set { this["amt_currency_code"] = value; } }
            public bool Isamt_currency_codeNull() { return IsNull("amt_currency_code"); } public void Setamt_currency_codeNull() { this["amt_currency_code"] = Convert.DBNull; }
            public string cvd_response { get { return Get<string>("cvd_response"); } set { this["cvd_response"] = value; } }
            public bool Iscvd_responseNull() { return IsNull("cvd_response"); } public void Setcvd_responseNull() { this["cvd_response"] = Convert.DBNull; }
            public string cvm_result { get { return Get<string>("cvm_result"); } set { this["cvm_result"] = value; } }
            public bool Iscvm_resultNull() { return IsNull("cvm_result"); } public void Setcvm_resultNull() { this["cvm_result"] = Convert.DBNull; }
            public string debit_rrn { get { return Get<string>("debit_rrn"); } set { this["debit_rrn"] = value; } }
            public bool Isdebit_rrnNull() { return IsNull("debit_rrn"); } public void Setdebit_rrnNull() { this["debit_rrn"] = Convert.DBNull; }
            public string merchantId { get { return Get<string>("merchantId"); } set { this["merchantId"] = value; } }
            public bool IsmerchantIdNull() { return IsNull("merchantId"); } public void SetmerchantIdNull() { this["merchantId"] = Convert.DBNull; }
            public string merchantName { get { return Get<string>("merchantName"); } set { this["merchantName"] = value; } }
            public bool IsmerchantNameNull() { return IsNull("merchantName"); } public void SetmerchantNameNull() { this["merchantName"] = Convert.DBNull; }
            public string transactionReferenceNumber { get { return Get<string>("transactionReferenceNumber"); } set { this["transactionReferenceNumber"] = value; } }
            public bool IstransactionReferenceNumberNull() { return IsNull("transactionReferenceNumber"); } public void SettransactionReferenceNumberNull() { this["transactionReferenceNumber"] = Convert.DBNull; }
            public string sig_req { get { return Get<string>("sig_req"); } set { this["sig_req"] = value; } }
            public bool Issig_reqNull() { return IsNull("sig_req"); } public void Setsig_reqNull() { this["sig_req"] = Convert.DBNull; }
            public string signature_capture { get { return Get<string>("signature_capture"); } set { this["signature_capture"] = value; } }
            public bool Issignature_captureNull() { return IsNull("signature_capture"); } public void Setsignature_captureNull() { this["signature_capture"] = Convert.DBNull; }
            public string mime_type { get { return Get<string>("mime_type"); } set { this["mime_type"] = value; } }
            public bool Ismime_typeNull() { return IsNull("mime_type"); } public void Setmime_typeNull() { this["mime_type"] = Convert.DBNull; }
            public string token { get { return Get<string>("token"); } set { this["token"] = value; } }
            public bool IstokenNull() { return IsNull("token"); } public void SettokenNull() { this["token"] = Convert.DBNull; }
            public string tokenexp { get { return Get<string>("tokenexp"); } set { this["tokenexp"] = value; } }
            public bool IstokenexpNull() { return IsNull("tokenexp"); } public void SettokenexpNull() { this["tokenexp"] = Convert.DBNull; }
            public string emv_ac { get { return Get<string>("emv_ac"); } set { this["emv_ac"] = value; } }
            public bool Isemv_acNull() { return IsNull("emv_ac"); } public void Setemv_acNull() { this["emv_ac"] = Convert.DBNull; }
            public string emv_ac_type { get { return Get<string>("emv_ac_type"); } set { this["emv_ac_type"] = value; } }
            public bool Isemv_ac_typeNull() { return IsNull("emv_ac_type"); } public void Setemv_ac_typeNull() { this["emv_ac_type"] = Convert.DBNull; }
            public string emv_aid { get { return Get<string>("emv_aid"); } set { this["emv_aid"] = value; } }
            public bool Isemv_aidNull() { return IsNull("emv_aid"); } public void Setemv_aidNull() { this["emv_aid"] = Convert.DBNull; }
            public string emv_aip { get { return Get<string>("emv_aip"); } set { this["emv_aip"] = value; } }
            public bool Isemv_aipNull() { return IsNull("emv_aip"); } public void Setemv_aipNull() { this["emv_aip"] = Convert.DBNull; }
            public string emv_app_label { get { return Get<string>("emv_app_label"); } set { this["emv_app_label"] = value; } }
            public bool Isemv_app_labelNull() { return IsNull("emv_app_label"); } public void Setemv_app_labelNull() { this["emv_app_label"] = Convert.DBNull; }
            public string emv_atc { get { return Get<string>("emv_atc"); } set { this["emv_atc"] = value; } }
            public bool Isemv_atcNull() { return IsNull("emv_atc"); } public void Setemv_atcNull() { this["emv_atc"] = Convert.DBNull; }
            public string emv_cmvr { get { return Get<string>("emv_cmvr"); } set { this["emv_cmvr"] = value; } }
            public bool Isemv_cmvrNull() { return IsNull("emv_cmvr"); } public void Setemv_cmvrNull() { this["emv_cmvr"] = Convert.DBNull; }
            public string emv_iacdf { get { return Get<string>("emv_iacdf"); } set { this["emv_iacdf"] = value; } }
            public bool Isemv_iacdfNull() { return IsNull("emv_iacdf"); } public void Setemv_iacdfNull() { this["emv_iacdf"] = Convert.DBNull; }
            public string emv_iacdn { get { return Get<string>("emv_iacdn"); } set { this["emv_iacdn"] = value; } }
            public bool Isemv_iacdnNull() { return IsNull("emv_iacdn"); } public void Setemv_iacdnNull() { this["emv_iacdn"] = Convert.DBNull; }
            public string emv_iacol { get { return Get<string>("emv_iacol"); } set { this["emv_iacol"] = value; } }
            public bool Isemv_iacolNull() { return IsNull("emv_iacol"); } public void Setemv_iacolNull() { this["emv_iacol"] = Convert.DBNull; }
            public string emv_iad { get { return Get<string>("emv_iad"); } set { this["emv_iad"] = value; } }
            public bool Isemv_iadNull() { return IsNull("emv_iad"); } public void Setemv_iadNull() { this["emv_iad"] = Convert.DBNull; }
            public string emv_name { get { return Get<string>("emv_name"); } set { this["emv_name"] = value; } }
            public bool Isemv_nameNull() { return IsNull("emv_name"); } public void Setemv_nameNull() { this["emv_name"] = Convert.DBNull; }
            public string emv_ps { get { return Get<string>("emv_ps"); } set { this["emv_ps"] = value; } }
            public bool Isemv_psNull() { return IsNull("emv_ps"); } public void Setemv_psNull() { this["emv_ps"] = Convert.DBNull; }
            public string emv_rfidctq { get { return Get<string>("emv_rfidctq"); } set { this["emv_rfidctq"] = value; } }
            public bool Isemv_rfidctqNull() { return IsNull("emv_rfidctq"); } public void Setemv_rfidctqNull() { this["emv_rfidctq"] = Convert.DBNull; }
            public string emv_rfidttq { get { return Get<string>("emv_rfidttq"); } set { this["emv_rfidttq"] = value; } }
            public bool Isemv_rfidttqNull() { return IsNull("emv_rfidttq"); } public void Setemv_rfidttqNull() { this["emv_rfidttq"] = Convert.DBNull; }
            public string emv_tc { get { return Get<string>("emv_tc"); } set { this["emv_tc"] = value; } }
            public bool Isemv_tcNull() { return IsNull("emv_tc"); } public void Setemv_tcNull() { this["emv_tc"] = Convert.DBNull; }
            public string emv_tcd { get { return Get<string>("emv_tcd"); } set { this["emv_tcd"] = value; } }
            public bool Isemv_tcdNull() { return IsNull("emv_tcd"); } public void Setemv_tcdNull() { this["emv_tcd"] = Convert.DBNull; }
            public string emv_tsi { get { return Get<string>("emv_tsi"); } set { this["emv_tsi"] = value; } }
            public bool Isemv_tsiNull() { return IsNull("emv_tsi"); } public void Setemv_tsiNull() { this["emv_tsi"] = Convert.DBNull; }
            public string emv_tvr { get { return Get<string>("emv_tvr"); } set { this["emv_tvr"] = value; } }
            public bool Isemv_tvrNull() { return IsNull("emv_tvr"); } public void Setemv_tvrNull() { this["emv_tvr"] = Convert.DBNull; }
            public string emv_upd { get { return Get<string>("emv_upd"); } set { this["emv_upd"] = value; } }
            public bool Isemv_updNull() { return IsNull("emv_upd"); } public void Setemv_updNull() { this["emv_upd"] = Convert.DBNull; }
            public string header { get { return Get<string>("header"); } set { this["header"] = value; } }
            public bool IsheaderNull() { return IsNull("header"); } public void SetheaderNull() { this["header"] = Convert.DBNull; }
            public string footer { get { return Get<string>("footer"); } set { this["footer"] = value; } }
            public bool IsfooterNull() { return IsNull("footer"); } public void SetfooterNull() { this["footer"] = Convert.DBNull; }
            public string recpt_customer { get { return Get<string>("recpt_customer"); } set { this["recpt_customer"] = value; } }
            public bool Isrecpt_customerNull() { return IsNull("recpt_customer"); } public void Setrecpt_customerNull() { this["recpt_customer"] = Convert.DBNull; }
            public string recpt_merchant { get { return Get<string>("recpt_merchant"); } set { this["recpt_merchant"] = value; } }
            public bool Isrecpt_merchantNull() { return IsNull("recpt_merchant"); } public void Setrecpt_merchantNull() { this["recpt_merchant"] = Convert.DBNull; }
            public string recpt_giftcard { get { return Get<string>("recpt_giftcard"); } set { this["recpt_giftcard"] = value; } }
            public bool Isrecpt_giftcardNull() { return IsNull("recpt_giftcard"); } public void Setrecpt_giftcardNull() { this["recpt_giftcard"] = Convert.DBNull; }
            private T Get<T>(string column)
            {
                object value = this[column];
                if (value is DBNull && typeof(T) == typeof(string)) return default(T);
                if (value is DBNull) throw new StrongTypingException("The value for column '" + column + "' in table '" + Table.TableName + "' is DBNull.");
                return (T)value;
            }
        }

        public tblResponseFailDataTable tblResponseFail { get { return (tblResponseFailDataTable)Tables["tblResponseFail"]; } }

        public partial class tblResponseFailDataTable : TypedTableBase<tblResponseFailRow>
        {
            public tblResponseFailDataTable()
            {
                TableName = "tblResponseFail";
                tblResponseDataTable.AddColumns(this);
            }
            public int Count { get { return Rows.Count; } }
            public tblResponseFailRow this[int index] { get { return (tblResponseFailRow)Rows[index]; } }
            public tblResponseFailRow NewtblResponseFailRow() { return (tblResponseFailRow)NewRow(); }
            public void AddtblResponseFailRow(tblResponseFailRow row) { Rows.Add(row); }
            protected override DataTable CreateInstance() { return new tblResponseFailDataTable(); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new tblResponseFailRow(builder); }
            protected override Type GetRowType() { return typeof(tblResponseFailRow); }
        }

        /// <summary>A row of tblResponseFail: the columns and accessors of tblResponse.</summary>
        public partial class tblResponseFailRow : tblResponseRow
        {
            internal tblResponseFailRow(DataRowBuilder builder) : base(builder) { }
        }

        public tblReceiptDataTable tblReceipt { get { return (tblReceiptDataTable)Tables["tblReceipt"]; } }

        public partial class tblReceiptDataTable : TypedTableBase<tblReceiptRow>
        {
            public tblReceiptDataTable()
            {
                TableName = "tblReceipt";
                Columns.Add("payl_trans_id", typeof(string));
                Columns.Add("type", typeof(string));
                Columns.Add("receipt_data", typeof(string));
            }
            public int Count { get { return Rows.Count; } }
            public tblReceiptRow this[int index] { get { return (tblReceiptRow)Rows[index]; } }
            public DataColumn payl_trans_idColumn { get { return Columns["payl_trans_id"]; } }
            public DataColumn typeColumn { get { return Columns["type"]; } }
            public DataColumn receipt_dataColumn { get { return Columns["receipt_data"]; } }
            public tblReceiptRow NewtblReceiptRow() { return (tblReceiptRow)NewRow(); }
            public void AddtblReceiptRow(tblReceiptRow row) { Rows.Add(row); }
            public tblReceiptRow AddtblReceiptRow(string @payl_trans_id, string @type, string @receipt_data)
            {
                tblReceiptRow row = (tblReceiptRow)NewRow();
                object[] values = new object[Columns.Count];
                values[Columns.IndexOf("payl_trans_id")] = @payl_trans_id;
                values[Columns.IndexOf("type")] = @type;
                values[Columns.IndexOf("receipt_data")] = @receipt_data;
                row.ItemArray = values;
                Rows.Add(row);
                return row;
            }
            protected override DataTable CreateInstance() { return new tblReceiptDataTable(); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new tblReceiptRow(builder); }
            protected override Type GetRowType() { return typeof(tblReceiptRow); }
        }

        public partial class tblReceiptRow : DataRow
        {
            internal tblReceiptRow(DataRowBuilder builder) : base(builder) { }
            public string payl_trans_id { get { return Get<string>("payl_trans_id"); } set { this["payl_trans_id"] = value; } }
            public bool Ispayl_trans_idNull() { return IsNull("payl_trans_id"); } public void Setpayl_trans_idNull() { this["payl_trans_id"] = Convert.DBNull; }
            public string type { get { return Get<string>("type"); } set { this["type"] = value; } }
            public bool IstypeNull() { return IsNull("type"); } public void SettypeNull() { this["type"] = Convert.DBNull; }
            public string receipt_data { get { return Get<string>("receipt_data"); } set { this["receipt_data"] = value; } }
            public bool Isreceipt_dataNull() { return IsNull("receipt_data"); } public void Setreceipt_dataNull() { this["receipt_data"] = Convert.DBNull; }
            private T Get<T>(string column)
            {
                object value = this[column];
                if (value is DBNull && typeof(T) == typeof(string)) return default(T);
                if (value is DBNull) throw new StrongTypingException("The value for column '" + column + "' in table 'tblReceipt' is DBNull.");
                return (T)value;
            }
        }
    }
}

namespace BeldeTra.dtsRequestResponeTableAdapters
{
    public partial class tblRequestTableAdapter : TypedTableAdapter
    {
        public tblRequestTableAdapter() : base("tblRequest", "SELECT [payl_trans_id], [location], [register], [trans_no], [request_type], [action_type], [req_trans_id], [amount], [card_no], [orig_card_code], [invoice_no], [cvm_resp], [ref_no], [cashier], [terminal_no], [Orig_Auth_Code], [ip_address], [table_no], [Ext], [trans_date], [trans_time], [provider], [terminal_id], [track2], [additional_input], [recpt_customer], [ack], [tablePayTransactionToken], [customer], [order], [isTablePayTransaction], [isQueued], [msg_src_type], [trans_id_to_void], [original_trans_id], [welberio_trans_id], [charge_type], [CardType], [exp_dt], [gprs_id], [TaxAmount], [tip_amt], [token], [batch_no], [IDB_KEY], [IDB_MID], [dataToParse], [preAuthReference] FROM [tblRequest]", new System.Collections.Generic.Dictionary<string, SqlDbType> { {"payl_trans_id", SqlDbType.NVarChar}, {"location", SqlDbType.NVarChar}, {"register", SqlDbType.NVarChar}, {"trans_no", SqlDbType.Int}, {"request_type", SqlDbType.NVarChar}, {"action_type", SqlDbType.NVarChar}, {"req_trans_id", SqlDbType.NVarChar}, {"amount", SqlDbType.Int}, {"card_no", SqlDbType.NVarChar}, {"orig_card_code", SqlDbType.NVarChar}, {"invoice_no", SqlDbType.NVarChar}, {"cvm_resp", SqlDbType.NVarChar}, {"ref_no", SqlDbType.NVarChar}, {"cashier", SqlDbType.NVarChar}, {"terminal_no", SqlDbType.NVarChar}, {"Orig_Auth_Code", SqlDbType.NVarChar}, {"ip_address", SqlDbType.NVarChar}, {"table_no", SqlDbType.NVarChar}, {"Ext", SqlDbType.NVarChar}, {"trans_date", SqlDbType.NVarChar}, {"trans_time", SqlDbType.NVarChar}, {"provider", SqlDbType.NVarChar}, {"terminal_id", SqlDbType.NVarChar}, {"track2", SqlDbType.NVarChar}, {"additional_input", SqlDbType.NVarChar}, {"recpt_customer", SqlDbType.NVarChar}, {"ack", SqlDbType.NVarChar}, {"tablePayTransactionToken", SqlDbType.UniqueIdentifier}, {"customer", SqlDbType.NVarChar}, {"order", SqlDbType.NVarChar}, {"isTablePayTransaction", SqlDbType.Bit}, {"isQueued", SqlDbType.Bit}, {"msg_src_type", SqlDbType.NVarChar}, {"trans_id_to_void", SqlDbType.NVarChar}, {"original_trans_id", SqlDbType.NVarChar}, {"welberio_trans_id", SqlDbType.NVarChar}, {"charge_type", SqlDbType.NVarChar}, {"CardType", SqlDbType.NVarChar}, {"exp_dt", SqlDbType.NVarChar}, {"gprs_id", SqlDbType.NVarChar}, {"TaxAmount", SqlDbType.Int}, {"tip_amt", SqlDbType.NVarChar}, {"token", SqlDbType.NVarChar}, {"batch_no", SqlDbType.NVarChar}, {"IDB_KEY", SqlDbType.NVarChar}, {"IDB_MID", SqlDbType.NVarChar}, {"dataToParse", SqlDbType.NVarChar}, {"preAuthReference", SqlDbType.NVarChar} }, new[] { "payl_trans_id" }, "") { }
        public virtual int Fill(dtsRequestRespone.tblRequestDataTable dataTable) { return FillBy(dataTable, SelectSql); }
        public virtual dtsRequestRespone.tblRequestDataTable GetData() { dtsRequestRespone.tblRequestDataTable dataTable = new dtsRequestRespone.tblRequestDataTable(); FillBy(dataTable, SelectSql); return dataTable; }
        public virtual dtsRequestRespone.tblRequestDataTable GetDataByTransID(string payl_trans_id) { dtsRequestRespone.tblRequestDataTable dataTable = new dtsRequestRespone.tblRequestDataTable(); FillBy(dataTable, "SELECT * FROM tblRequest WHERE payl_trans_id = @payl_trans_id", "@payl_trans_id", payl_trans_id); return dataTable; }
        public virtual int GetDuplicateRequests(dtsRequestRespone.tblRequestDataTable dataTable, string location, string register, int req_trans_id, int amount, string action_type, string request_type) { return FillBy(dataTable, "SELECT * FROM tblRequest WHERE location = @location AND register = @register AND req_trans_id = @req_trans_id AND amount = @amount AND action_type = @action_type AND request_type = @request_type AND trans_date = CONVERT(VARCHAR(10), GETDATE(), 103) ORDER BY payl_trans_id DESC", "@location", location, "@register", register, "@req_trans_id", req_trans_id, "@amount", amount, "@action_type", action_type, "@request_type", request_type); }
    }
    public partial class tblResponseTableAdapter : TypedTableAdapter
    {
        public tblResponseTableAdapter() : base("tblResponse", "SELECT [payl_trans_id], [location], [register], [trans_no], [request_type], [action_type], [req_trans_id], [resp_code], [resp_msg], [payl_trn_time], [welberio_trans_id], [welberio_trn_time], [provider], [provider_trans_id], [processed_amt], [tip_amt], [cashBack], [surcharge], [donation], [g_card_balance], [card_no], [card_type], [card_code], [card_exp_dt], [card_entry_mode], [cust_card_desc], [cust_name], [cust_lang], [cust_ref], [cust_endorse], [merch_endorse], [account], [acked], [isPartialApproval], [Demo], [postedToPos], [status_dt], [setForReturn], [trans_date], [trans_time], [trans_code], [trans_status], [batch_no], [invoice_no], [sequenceNumber], [trace], [terminal_no], [terminal_id], [terminal_ref_no], [tid], [device_id], [table_no], [cashier], [host_response_code], [host_response_text], [bankResponseCode], [HostCardType], [HostCardEntryCode], [HostISOCode], [HostStatusCust], [HostStatusMerch], [Currencycode], [amt_currency_code], [cvd_response], [cvm_result], [debit_rrn], [merchantId], [merchantName], [transactionReferenceNumber], [sig_req], [signature_capture], [mime_type], [token], [tokenexp], [emv_ac], [emv_ac_type], [emv_aid], [emv_aip], [emv_app_label], [emv_atc], [emv_cmvr], [emv_iacdf], [emv_iacdn], [emv_iacol], [emv_iad], [emv_name], [emv_ps], [emv_rfidctq], [emv_rfidttq], [emv_tc], [emv_tcd], [emv_tsi], [emv_tvr], [emv_upd], [header], [footer], [recpt_customer], [recpt_merchant], [recpt_giftcard] FROM [tblResponse]", new System.Collections.Generic.Dictionary<string, SqlDbType> { {"payl_trans_id", SqlDbType.NVarChar}, {"location", SqlDbType.NVarChar}, {"register", SqlDbType.NVarChar}, {"trans_no", SqlDbType.Int}, {"request_type", SqlDbType.NVarChar}, {"action_type", SqlDbType.NVarChar}, {"req_trans_id", SqlDbType.NVarChar}, {"resp_code", SqlDbType.NVarChar}, {"resp_msg", SqlDbType.NVarChar}, {"payl_trn_time", SqlDbType.DateTime}, {"welberio_trans_id", SqlDbType.NVarChar}, {"welberio_trn_time", SqlDbType.DateTime}, {"provider", SqlDbType.NVarChar}, {"provider_trans_id", SqlDbType.NVarChar}, {"processed_amt", SqlDbType.NVarChar}, {"tip_amt", SqlDbType.NVarChar}, {"cashBack", SqlDbType.NVarChar}, {"surcharge", SqlDbType.NVarChar}, {"donation", SqlDbType.NVarChar}, {"g_card_balance", SqlDbType.NVarChar}, {"card_no", SqlDbType.NVarChar}, {"card_type", SqlDbType.NVarChar}, {"card_code", SqlDbType.NVarChar}, {"card_exp_dt", SqlDbType.NVarChar}, {"card_entry_mode", SqlDbType.NVarChar}, {"cust_card_desc", SqlDbType.NVarChar}, {"cust_name", SqlDbType.NVarChar}, {"cust_lang", SqlDbType.NVarChar}, {"cust_ref", SqlDbType.NVarChar}, {"cust_endorse", SqlDbType.NVarChar}, {"merch_endorse", SqlDbType.NVarChar}, {"account", SqlDbType.NVarChar}, {"acked", SqlDbType.Int}, {"isPartialApproval", SqlDbType.Bit}, {"Demo", SqlDbType.Bit}, {"postedToPos", SqlDbType.Bit}, {"status_dt", SqlDbType.DateTime}, {"setForReturn", SqlDbType.Bit}, {"trans_date", SqlDbType.NVarChar}, {"trans_time", SqlDbType.NVarChar}, {"trans_code", SqlDbType.NVarChar}, {"trans_status", SqlDbType.NVarChar}, {"batch_no", SqlDbType.NVarChar}, {"invoice_no", SqlDbType.NVarChar}, {"sequenceNumber", SqlDbType.NVarChar}, {"trace", SqlDbType.NVarChar}, {"terminal_no", SqlDbType.NVarChar}, {"terminal_id", SqlDbType.NVarChar}, {"terminal_ref_no", SqlDbType.NVarChar}, {"tid", SqlDbType.NVarChar}, {"device_id", SqlDbType.NVarChar}, {"table_no", SqlDbType.NVarChar}, {"cashier", SqlDbType.NVarChar}, {"host_response_code", SqlDbType.NVarChar}, {"host_response_text", SqlDbType.NVarChar}, {"bankResponseCode", SqlDbType.NVarChar}, {"HostCardType", SqlDbType.NVarChar}, {"HostCardEntryCode", SqlDbType.NVarChar}, {"HostISOCode", SqlDbType.NVarChar}, {"HostStatusCust", SqlDbType.NVarChar}, {"HostStatusMerch", SqlDbType.NVarChar}, {"Currencycode", SqlDbType.NVarChar}, {"amt_currency_code", SqlDbType.NVarChar}, {"cvd_response", SqlDbType.NVarChar}, {"cvm_result", SqlDbType.NVarChar}, {"debit_rrn", SqlDbType.NVarChar}, {"merchantId", SqlDbType.NVarChar}, {"merchantName", SqlDbType.NVarChar}, {"transactionReferenceNumber", SqlDbType.NVarChar}, {"sig_req", SqlDbType.NVarChar}, {"signature_capture", SqlDbType.NVarChar}, {"mime_type", SqlDbType.NVarChar}, {"token", SqlDbType.NVarChar}, {"tokenexp", SqlDbType.NVarChar}, {"emv_ac", SqlDbType.NVarChar}, {"emv_ac_type", SqlDbType.NVarChar}, {"emv_aid", SqlDbType.NVarChar}, {"emv_aip", SqlDbType.NVarChar}, {"emv_app_label", SqlDbType.NVarChar}, {"emv_atc", SqlDbType.NVarChar}, {"emv_cmvr", SqlDbType.NVarChar}, {"emv_iacdf", SqlDbType.NVarChar}, {"emv_iacdn", SqlDbType.NVarChar}, {"emv_iacol", SqlDbType.NVarChar}, {"emv_iad", SqlDbType.NVarChar}, {"emv_name", SqlDbType.NVarChar}, {"emv_ps", SqlDbType.NVarChar}, {"emv_rfidctq", SqlDbType.NVarChar}, {"emv_rfidttq", SqlDbType.NVarChar}, {"emv_tc", SqlDbType.NVarChar}, {"emv_tcd", SqlDbType.NVarChar}, {"emv_tsi", SqlDbType.NVarChar}, {"emv_tvr", SqlDbType.NVarChar}, {"emv_upd", SqlDbType.NVarChar}, {"header", SqlDbType.NVarChar}, {"footer", SqlDbType.NVarChar}, {"recpt_customer", SqlDbType.NVarChar}, {"recpt_merchant", SqlDbType.NVarChar}, {"recpt_giftcard", SqlDbType.NVarChar} }, new[] { "payl_trans_id" }, "") { }
        public virtual int Fill(dtsRequestRespone.tblResponseDataTable dataTable) { return FillBy(dataTable, SelectSql); }
        public virtual dtsRequestRespone.tblResponseDataTable GetData() { dtsRequestRespone.tblResponseDataTable dataTable = new dtsRequestRespone.tblResponseDataTable(); FillBy(dataTable, SelectSql); return dataTable; }
        public virtual dtsRequestRespone.tblResponseDataTable GetTransByPayLID(string payl_trans_id) { dtsRequestRespone.tblResponseDataTable dataTable = new dtsRequestRespone.tblResponseDataTable(); FillBy(dataTable, "SELECT * FROM tblResponse WHERE payl_trans_id = @payl_trans_id", "@payl_trans_id", payl_trans_id); return dataTable; }
        public virtual dtsRequestRespone.tblResponseDataTable GetTransByAuthCode(string provider_trans_id) { dtsRequestRespone.tblResponseDataTable dataTable = new dtsRequestRespone.tblResponseDataTable(); FillBy(dataTable, "SELECT * FROM tblResponse WHERE provider_trans_id = @provider_trans_id ORDER BY payl_trn_time DESC", "@provider_trans_id", provider_trans_id); return dataTable; }
        public virtual dtsRequestRespone.tblResponseDataTable GetLastTransactionByLocationRegister(string location, string register) { dtsRequestRespone.tblResponseDataTable dataTable = new dtsRequestRespone.tblResponseDataTable(); FillBy(dataTable, "SELECT TOP 1 * FROM tblResponse WHERE location = @location AND register = @register ORDER BY payl_trn_time DESC", "@location", location, "@register", register); return dataTable; }
        public virtual dtsRequestRespone.tblResponseDataTable GetUnAckRespByLocRegTrans(string location, string register, string req_trans_id, int minutes) { dtsRequestRespone.tblResponseDataTable dataTable = new dtsRequestRespone.tblResponseDataTable(); FillBy(dataTable, "SELECT * FROM tblResponse WHERE location = @location AND register = @register AND req_trans_id = @req_trans_id AND acked = 0 AND (@minutes = 0 OR payl_trn_time >= DATEADD(minute, -@minutes, GETDATE())) ORDER BY payl_trn_time DESC", "@location", location, "@register", register, "@req_trans_id", req_trans_id, "@minutes", minutes); return dataTable; }
        public virtual dtsRequestRespone.tblResponseDataTable GetPostingTrans(string location, string register, string request_type, string action_type, int trans_no) { dtsRequestRespone.tblResponseDataTable dataTable = new dtsRequestRespone.tblResponseDataTable(); FillBy(dataTable, "SELECT * FROM tblResponse WHERE location = @location AND register = @register AND request_type = @request_type AND action_type = @action_type AND trans_no = @trans_no AND acked = 0 ORDER BY payl_trn_time DESC", "@location", location, "@register", register, "@request_type", request_type, "@action_type", action_type, "@trans_no", trans_no); return dataTable; }
        public virtual dtsRequestRespone.tblResponseDataTable GetPreviousUnAckTrans(string location, string register, int trans_no) { dtsRequestRespone.tblResponseDataTable dataTable = new dtsRequestRespone.tblResponseDataTable(); FillBy(dataTable, "SELECT * FROM tblResponse WHERE location = @location AND register = @register AND trans_no <> @trans_no AND acked = 0 AND resp_code = '0'", "@location", location, "@register", register, "@trans_no", trans_no); return dataTable; }
        public virtual object GetDuplicateResponse(string payl_trans_id) { return (object)Scalar("SELECT resp_code FROM tblResponse WHERE payl_trans_id = @payl_trans_id", "@payl_trans_id", payl_trans_id); }
        public virtual object GetDuplicateTime(string payl_trans_id) { return (object)Scalar("SELECT status_dt FROM tblResponse WHERE payl_trans_id = @payl_trans_id", "@payl_trans_id", payl_trans_id); }
        public virtual object GetUnackedTransCount() { return (object)Scalar("SELECT COUNT(*) FROM tblResponse WHERE acked = 0 AND resp_code = '0'"); }
        public virtual object CardHaveUnCommitTrans(string location, string register, int trans_no, string provider, string card_no) { return (object)Scalar("SELECT COUNT(*) FROM tblResponse WHERE location = @location AND register = @register AND trans_no = @trans_no AND provider = @provider AND card_no = @card_no AND acked = 0", "@location", location, "@register", register, "@trans_no", trans_no, "@provider", provider, "@card_no", card_no); }
    }
    public partial class tblResponseFailTableAdapter : TypedTableAdapter
    {
        public tblResponseFailTableAdapter() : base("tblResponseFail", "SELECT [payl_trans_id], [location], [register], [trans_no], [request_type], [action_type], [req_trans_id], [resp_code], [resp_msg], [payl_trn_time], [welberio_trans_id], [welberio_trn_time], [provider], [provider_trans_id], [processed_amt], [tip_amt], [cashBack], [surcharge], [donation], [g_card_balance], [card_no], [card_type], [card_code], [card_exp_dt], [card_entry_mode], [cust_card_desc], [cust_name], [cust_lang], [cust_ref], [cust_endorse], [merch_endorse], [account], [acked], [isPartialApproval], [Demo], [postedToPos], [status_dt], [setForReturn], [trans_date], [trans_time], [trans_code], [trans_status], [batch_no], [invoice_no], [sequenceNumber], [trace], [terminal_no], [terminal_id], [terminal_ref_no], [tid], [device_id], [table_no], [cashier], [host_response_code], [host_response_text], [bankResponseCode], [HostCardType], [HostCardEntryCode], [HostISOCode], [HostStatusCust], [HostStatusMerch], [Currencycode], [amt_currency_code], [cvd_response], [cvm_result], [debit_rrn], [merchantId], [merchantName], [transactionReferenceNumber], [sig_req], [signature_capture], [mime_type], [token], [tokenexp], [emv_ac], [emv_ac_type], [emv_aid], [emv_aip], [emv_app_label], [emv_atc], [emv_cmvr], [emv_iacdf], [emv_iacdn], [emv_iacol], [emv_iad], [emv_name], [emv_ps], [emv_rfidctq], [emv_rfidttq], [emv_tc], [emv_tcd], [emv_tsi], [emv_tvr], [emv_upd], [header], [footer], [recpt_customer], [recpt_merchant], [recpt_giftcard] FROM [tblResponseFail]", new System.Collections.Generic.Dictionary<string, SqlDbType> { {"payl_trans_id", SqlDbType.NVarChar}, {"location", SqlDbType.NVarChar}, {"register", SqlDbType.NVarChar}, {"trans_no", SqlDbType.Int}, {"request_type", SqlDbType.NVarChar}, {"action_type", SqlDbType.NVarChar}, {"req_trans_id", SqlDbType.NVarChar}, {"resp_code", SqlDbType.NVarChar}, {"resp_msg", SqlDbType.NVarChar}, {"payl_trn_time", SqlDbType.DateTime}, {"welberio_trans_id", SqlDbType.NVarChar}, {"welberio_trn_time", SqlDbType.DateTime}, {"provider", SqlDbType.NVarChar}, {"provider_trans_id", SqlDbType.NVarChar}, {"processed_amt", SqlDbType.NVarChar}, {"tip_amt", SqlDbType.NVarChar}, {"cashBack", SqlDbType.NVarChar}, {"surcharge", SqlDbType.NVarChar}, {"donation", SqlDbType.NVarChar}, {"g_card_balance", SqlDbType.NVarChar}, {"card_no", SqlDbType.NVarChar}, {"card_type", SqlDbType.NVarChar}, {"card_code", SqlDbType.NVarChar}, {"card_exp_dt", SqlDbType.NVarChar}, {"card_entry_mode", SqlDbType.NVarChar}, {"cust_card_desc", SqlDbType.NVarChar}, {"cust_name", SqlDbType.NVarChar}, {"cust_lang", SqlDbType.NVarChar}, {"cust_ref", SqlDbType.NVarChar}, {"cust_endorse", SqlDbType.NVarChar}, {"merch_endorse", SqlDbType.NVarChar}, {"account", SqlDbType.NVarChar}, {"acked", SqlDbType.Int}, {"isPartialApproval", SqlDbType.Bit}, {"Demo", SqlDbType.Bit}, {"postedToPos", SqlDbType.Bit}, {"status_dt", SqlDbType.DateTime}, {"setForReturn", SqlDbType.Bit}, {"trans_date", SqlDbType.NVarChar}, {"trans_time", SqlDbType.NVarChar}, {"trans_code", SqlDbType.NVarChar}, {"trans_status", SqlDbType.NVarChar}, {"batch_no", SqlDbType.NVarChar}, {"invoice_no", SqlDbType.NVarChar}, {"sequenceNumber", SqlDbType.NVarChar}, {"trace", SqlDbType.NVarChar}, {"terminal_no", SqlDbType.NVarChar}, {"terminal_id", SqlDbType.NVarChar}, {"terminal_ref_no", SqlDbType.NVarChar}, {"tid", SqlDbType.NVarChar}, {"device_id", SqlDbType.NVarChar}, {"table_no", SqlDbType.NVarChar}, {"cashier", SqlDbType.NVarChar}, {"host_response_code", SqlDbType.NVarChar}, {"host_response_text", SqlDbType.NVarChar}, {"bankResponseCode", SqlDbType.NVarChar}, {"HostCardType", SqlDbType.NVarChar}, {"HostCardEntryCode", SqlDbType.NVarChar}, {"HostISOCode", SqlDbType.NVarChar}, {"HostStatusCust", SqlDbType.NVarChar}, {"HostStatusMerch", SqlDbType.NVarChar}, {"Currencycode", SqlDbType.NVarChar}, {"amt_currency_code", SqlDbType.NVarChar}, {"cvd_response", SqlDbType.NVarChar}, {"cvm_result", SqlDbType.NVarChar}, {"debit_rrn", SqlDbType.NVarChar}, {"merchantId", SqlDbType.NVarChar}, {"merchantName", SqlDbType.NVarChar}, {"transactionReferenceNumber", SqlDbType.NVarChar}, {"sig_req", SqlDbType.NVarChar}, {"signature_capture", SqlDbType.NVarChar}, {"mime_type", SqlDbType.NVarChar}, {"token", SqlDbType.NVarChar}, {"tokenexp", SqlDbType.NVarChar}, {"emv_ac", SqlDbType.NVarChar}, {"emv_ac_type", SqlDbType.NVarChar}, {"emv_aid", SqlDbType.NVarChar}, {"emv_aip", SqlDbType.NVarChar}, {"emv_app_label", SqlDbType.NVarChar}, {"emv_atc", SqlDbType.NVarChar}, {"emv_cmvr", SqlDbType.NVarChar}, {"emv_iacdf", SqlDbType.NVarChar}, {"emv_iacdn", SqlDbType.NVarChar}, {"emv_iacol", SqlDbType.NVarChar}, {"emv_iad", SqlDbType.NVarChar}, {"emv_name", SqlDbType.NVarChar}, {"emv_ps", SqlDbType.NVarChar}, {"emv_rfidctq", SqlDbType.NVarChar}, {"emv_rfidttq", SqlDbType.NVarChar}, {"emv_tc", SqlDbType.NVarChar}, {"emv_tcd", SqlDbType.NVarChar}, {"emv_tsi", SqlDbType.NVarChar}, {"emv_tvr", SqlDbType.NVarChar}, {"emv_upd", SqlDbType.NVarChar}, {"header", SqlDbType.NVarChar}, {"footer", SqlDbType.NVarChar}, {"recpt_customer", SqlDbType.NVarChar}, {"recpt_merchant", SqlDbType.NVarChar}, {"recpt_giftcard", SqlDbType.NVarChar} }, new[] { "payl_trans_id" }, "") { }
        public virtual int Fill(dtsRequestRespone.tblResponseFailDataTable dataTable) { return FillBy(dataTable, SelectSql); }
        public virtual dtsRequestRespone.tblResponseFailDataTable GetData() { dtsRequestRespone.tblResponseFailDataTable dataTable = new dtsRequestRespone.tblResponseFailDataTable(); FillBy(dataTable, SelectSql); return dataTable; }
        public virtual object GetDuplicateResponseFail(string payl_trans_id) { return (object)Scalar("SELECT resp_code + '|' + resp_msg FROM tblResponseFail WHERE payl_trans_id = @payl_trans_id", "@payl_trans_id", payl_trans_id); }
        public virtual int DeleteFailPlaceholder(string payl_trans_id) { return NonQuery("DELETE FROM tblResponseFail WHERE payl_trans_id = @payl_trans_id", "@payl_trans_id", payl_trans_id); }
    }
    public partial class tblReceiptTableAdapter : TypedTableAdapter
    {
        public tblReceiptTableAdapter() : base("tblReceipt", "SELECT [payl_trans_id], [type], [receipt_data] FROM [tblReceipt]", new System.Collections.Generic.Dictionary<string, SqlDbType> { {"payl_trans_id", SqlDbType.NVarChar}, {"type", SqlDbType.NVarChar}, {"receipt_data", SqlDbType.NVarChar} }, new[] { "payl_trans_id", "type" }, "") { }
        public virtual int Fill(dtsRequestRespone.tblReceiptDataTable dataTable) { return FillBy(dataTable, SelectSql); }
        public virtual dtsRequestRespone.tblReceiptDataTable GetData() { dtsRequestRespone.tblReceiptDataTable dataTable = new dtsRequestRespone.tblReceiptDataTable(); FillBy(dataTable, SelectSql); return dataTable; }
    }
}
