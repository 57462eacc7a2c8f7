// Typed data set dtsPAYLinqSettings: the tables and queries that the service reads and writes (hand-written in the form the
// designer gives, because the designer files are not in the repository).
using System;
using System.Data;
using System.Data.SqlClient;

namespace BeldeTra
{
    public partial class dtsPAYLinqSettings : DataSet
    {
        public dtsPAYLinqSettings()
        {
            DataSetName = "dtsPAYLinqSettings";
            Tables.Add(new tblTerminalDataTable());
            Tables.Add(new tblRegisterDataTable());
        }

        public tblTerminalDataTable tblTerminal { get { return (tblTerminalDataTable)Tables["tblTerminal"]; } }

        public partial class tblTerminalDataTable : TypedTableBase<tblTerminalRow>
        {
            public tblTerminalDataTable()
            {
                TableName = "tblTerminal";
                Columns.Add("terminal_id", typeof(string));
                Columns.Add("locationId", typeof(string));
                Columns.Add("ethernet_ip", typeof(string));
                Columns.Add("port_number", typeof(int));
                Columns.Add("comm_type", typeof(string));
                Columns.Add("term_status", typeof(string));
                Columns.Add("pathway_id", typeof(string));
                Columns.Add("serialNumber", typeof(string));
                Columns.Add("merchantTerminalId", typeof(string));
                Columns.Add("protocolType", typeof(string));
                Columns.Add("UUIDTerminal", typeof(string));
                Columns.Add("isDeleted", typeof(bool));
                Columns.Add("createdOn", typeof(global::System.DateTime));
                Columns.Add("lastUsedDate", typeof(global::System.DateTime));
                Columns.Add("usageType", typeof(string));
                Columns.Add("deliveryEnabled", typeof(bool));
                Columns.Add("taxiPayActivationCode", typeof(string));
                Columns.Add("TerminalPairingCode", typeof(string));
                Columns.Add("parentId", typeof(string));
                Columns.Add("trans_counter", typeof(int));
                Columns.Add("key_1", typeof(string));
                Columns.Add("key_2", typeof(string));
                Columns.Add("AuthKey", typeof(string));
            }
            public int Count { get { return Rows.Count; } }
            public tblTerminalRow this[int index] { get { return (tblTerminalRow)Rows[index]; } }
            public DataColumn terminal_idColumn { get { return Columns["terminal_id"]; } }
            public DataColumn locationIdColumn { get { return Columns["locationId"]; } }
            public DataColumn ethernet_ipColumn { get { return Columns["ethernet_ip"]; } }
            public DataColumn port_numberColumn { get { return Columns["port_number"]; } }
            public DataColumn comm_typeColumn { get { return Columns["comm_type"]; } }
            public DataColumn term_statusColumn { get { return Columns["term_status"]; } }
            public DataColumn pathway_idColumn { get { return Columns["pathway_id"]; } }
            public DataColumn serialNumberColumn { get { return Columns["serialNumber"]; } }
            public DataColumn merchantTerminalIdColumn { get { return Columns["merchantTerminalId"]; } }
            public DataColumn protocolTypeColumn { get { return Columns["protocolType"]; } }
            public DataColumn UUIDTerminalColumn { get { return Columns["UUIDTerminal"]; } }
            public DataColumn isDeletedColumn { get { return Columns["isDeleted"]; } }
            public DataColumn createdOnColumn { get { return Columns["createdOn"]; } }
            public DataColumn lastUsedDateColumn { get { return Columns["lastUsedDate"]; } }
            public DataColumn usageTypeColumn { get { return Columns["usageType"]; } }
            public DataColumn deliveryEnabledColumn { get { return Columns["deliveryEnabled"]; } }
            public DataColumn taxiPayActivationCodeColumn { get { return Columns["taxiPayActivationCode"]; } }
            public DataColumn TerminalPairingCodeColumn { get { return Columns["TerminalPairingCode"]; } }
            public DataColumn parentIdColumn { get { return Columns["parentId"]; } }
            public DataColumn trans_counterColumn { get { return Columns["trans_counter"]; } }
            public DataColumn key_1Column { get { return Columns["key_1"]; } }
            public DataColumn key_2Column { get { return Columns["key_2"]; } }
            public DataColumn AuthKeyColumn { get { return Columns["AuthKey"]; } }
            public tblTerminalRow NewtblTerminalRow() { return (tblTerminalRow)NewRow(); }
            public void AddtblTerminalRow(tblTerminalRow row) { Rows.Add(row); }
            protected override DataTable CreateInstance() { return new tblTerminalDataTable(); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new tblTerminalRow(builder); }
            protected override Type GetRowType() { return typeof(tblTerminalRow); }
        }

        public partial class tblTerminalRow : DataRow
        {
            internal tblTerminalRow(DataRowBuilder builder) : base(builder) { }
            public string terminal_id { get { return Get<string>("terminal_id"); } set { this["terminal_id"] = value; } }
            public bool Isterminal_idNull() { return IsNull("terminal_id"); } public void Setterminal_idNull() { this["terminal_id"] = Convert.DBNull; }
            public string locationId { get { return Get<string>("locationId"); } set { this["locationId"] = value; } }
            public bool IslocationIdNull() { return IsNull("locationId"); } public void SetlocationIdNull() { this["locationId"] = Convert.DBNull; }
            public string ethernet_ip { get { return Get<string>("ethernet_ip"); } set { this["ethernet_ip"] = value; } }
            public bool Isethernet_ipNull() { return IsNull("ethernet_ip"); } public void Setethernet_ipNull() { this["ethernet_ip"] = Convert.DBNull; }
            public int port_number { get { return Get<int>("port_number"); } set { this["port_number"] = value; } }
            public bool Isport_numberNull() { return IsNull("port_number"); } public void Setport_numberNull() { this["port_number"] = Convert.DBNull; }
            public string comm_type { get { return Get<string>("comm_type"); } set { this["comm_type"] = value; } }
            public bool Iscomm_typeNull() { return IsNull("comm_type"); } public void Setcomm_typeNull() { this["comm_type"] = Convert.DBNull; }
            public string term_status { get { return Get<string>("term_status"); } set { this["term_status"] = value; } }
            public bool Isterm_statusNull() { return IsNull("term_status"); } public void Setterm_statusNull() { this["term_status"] = Convert.DBNull; }
            public string pathway_id { get { return Get<string>("pathway_id"); } set { this["pathway_id"] = value; } }
            public bool Ispathway_idNull() { return IsNull("pathway_id"); } public void Setpathway_idNull() { this["pathway_id"] = Convert.DBNull; }
            public string serialNumber { get { return Get<string>("serialNumber"); } set { this["serialNumber"] = value; } }
            public bool IsserialNumberNull() { return IsNull("serialNumber"); } public void SetserialNumberNull() { this["serialNumber"] = Convert.DBNull; }
            public string merchantTerminalId { get { return Get<string>("merchantTerminalId"); } set { this["merchantTerminalId"] = value; } }
            public bool IsmerchantTerminalIdNull() { return IsNull("merchantTerminalId"); } public void SetmerchantTerminalIdNull() { this["merchantTerminalId"] = Convert.DBNull; }
            public string protocolType { get { return Get<string>("protocolType"); } set { this["protocolType"] = value; } }
            public bool IsprotocolTypeNull() { return IsNull("protocolType"); } public void SetprotocolTypeNull() { this["protocolType"] = Convert.DBNull; }
            public string UUIDTerminal { get { return Get<string>("UUIDTerminal"); } set { this["UUIDTerminal"] = value; } }
            public bool IsUUIDTerminalNull() { return IsNull("UUIDTerminal"); } public void SetUUIDTerminalNull() { this["UUIDTerminal"] = Convert.DBNull; }
            public bool isDeleted { get { return Get<bool>("isDeleted"); } set { this["isDeleted"] = value; } }
            public bool IsisDeletedNull() { return IsNull("isDeleted"); } public void SetisDeletedNull() { this["isDeleted"] = Convert.DBNull; }
            public global::System.DateTime createdOn { get { return Get<global::System.DateTime>("createdOn"); } set { this["createdOn"] = value; } }
            public bool IscreatedOnNull() { return IsNull("createdOn"); } public void SetcreatedOnNull() { this["createdOn"] = Convert.DBNull; }
            public global::System.DateTime lastUsedDate { get { return Get<global::System.DateTime>("lastUsedDate"); } set { this["lastUsedDate"] = value; } }
            public bool IslastUsedDateNull() { return IsNull("lastUsedDate"); } public void SetlastUsedDateNull() { this["lastUsedDate"] = Convert.DBNull; }
            public string usageType { get { return Get<string>("usageType"); } set { this["usageType"] = value; } }
            public bool IsusageTypeNull() { return IsNull("usageType"); } public void SetusageTypeNull() { this["usageType"] = Convert.DBNull; }
            public bool deliveryEnabled { get { return Get<bool>("deliveryEnabled"); } set { this["deliveryEnabled"] = value; } }
            public bool IsdeliveryEnabledNull() { return IsNull("deliveryEnabled"); } public void SetdeliveryEnabledNull() { this["deliveryEnabled"] = Convert.DBNull; }
            public string taxiPayActivationCode { get { return Get<string>("taxiPayActivationCode"); } set { this["taxiPayActivationCode"] = value; } }
            public bool IstaxiPayActivationCodeNull() { return IsNull("taxiPayActivationCode"); } public void SettaxiPayActivationCodeNull() { this["taxiPayActivationCode"] = Convert.DBNull; }
            public string TerminalPairingCode { get { return Get<string>("TerminalPairingCode"); } set { this["TerminalPairingCode"] = value; } }
            public bool IsTerminalPairingCodeNull() { return IsNull("TerminalPairingCode"); } public void SetTerminalPairingCodeNull() { this["TerminalPairingCode"] = Convert.DBNull; }
            public string parentId { get { return Get<string>("parentId"); } set { this["parentId"] = value; } }
            public bool IsparentIdNull() { return IsNull("parentId"); } public void SetparentIdNull() { this["parentId"] = Convert.DBNull; }
            public int trans_counter { get { return Get<int>("trans_counter"); } set { this["trans_counter"] = value; } }
            public bool Istrans_counterNull() { return IsNull("trans_counter"); } public void Settrans_counterNull() { this["trans_counter"] = Convert.DBNull; }
            public string key_1 { get { return Get<string>("key_1"); } set { this["key_1"] = value; } }
            public bool Iskey_1Null() { return IsNull("key_1"); } public void Setkey_1Null() { this["key_1"] = Convert.DBNull; }
            public string key_2 { get { return Get<string>("key_2"); } set { this["key_2"] = value; } }
            public bool Iskey_2Null() { return IsNull("key_2"); } public void Setkey_2Null() { this["key_2"] = Convert.DBNull; }
            public string AuthKey { get { return Get<string>("AuthKey"); } set { this["AuthKey"] = value; } }
            public bool IsAuthKeyNull() { return IsNull("AuthKey"); } public void SetAuthKeyNull() { this["AuthKey"] = Convert.DBNull; }
            private T Get<T>(string column)
            {
                object value = this[column];
                if (value is DBNull && typeof(T) == typeof(string)) return default(T);
                if (value is DBNull) throw new StrongTypingException("The value for column '" + column + "' in table 'tblTerminal' is DBNull.");
                return (T)value;
            }
        }

        public tblRegisterDataTable tblRegister { get { return (tblRegisterDataTable)Tables["tblRegister"]; } }

        public partial class tblRegisterDataTable : TypedTableBase<tblRegisterRow>
        {
            public tblRegisterDataTable()
            {
                TableName = "tblRegister";
                Columns.Add("reg_code", typeof(string));
                Columns.Add("loc_id", typeof(string));
                Columns.Add("reg_desc", typeof(string));
                Columns.Add("ext_TaxiPay", typeof(string));
            }
            public int Count { get { return Rows.Count; } }
            public tblRegisterRow this[int index] { get { return (tblRegisterRow)Rows[index]; } }
            public DataColumn reg_codeColumn { get { return Columns["reg_code"]; } }
            public DataColumn loc_idColumn { get { return Columns["loc_id"]; } }
            public DataColumn reg_descColumn { get { return Columns["reg_desc"]; } }
            public DataColumn ext_TaxiPayColumn { get { return Columns["ext_TaxiPay"]; } }
            public tblRegisterRow NewtblRegisterRow() { return (tblRegisterRow)NewRow(); }
            public void AddtblRegisterRow(tblRegisterRow row) { Rows.Add(row); }
            protected override DataTable CreateInstance() { return new tblRegisterDataTable(); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new tblRegisterRow(builder); }
            protected override Type GetRowType() { return typeof(tblRegisterRow); }
        }

        public partial class tblRegisterRow : DataRow
        {
            internal tblRegisterRow(DataRowBuilder builder) : base(builder) { }
            public string reg_code { get { return Get<string>("reg_code"); } set { this["reg_code"] = value; } }
            public bool Isreg_codeNull() { return IsNull("reg_code"); } public void Setreg_codeNull() { this["reg_code"] = Convert.DBNull; }
            public string loc_id { get { return Get<string>("loc_id"); } set { this["loc_id"] = value; } }
            public bool Isloc_idNull() { return IsNull("loc_id"); } public void Setloc_idNull() { this["loc_id"] = Convert.DBNull; }
            public string reg_desc { get { return Get<string>("reg_desc"); } set { this["reg_desc"] = value; } }
            public bool Isreg_descNull() { return IsNull("reg_desc"); } public void Setreg_descNull() { this["reg_desc"] = Convert.DBNull; }
            public string ext_TaxiPay { get { return Get<string>("ext_TaxiPay"); } set { this["ext_TaxiPay"] = value; } }
            public bool Isext_TaxiPayNull() { return IsNull("ext_TaxiPay"); } public void Setext_TaxiPayNull() { this["ext_TaxiPay"] = Convert.DBNull; }
            private T Get<T>(string column)
            {
                object value = this[column];
                if (value is DBNull && typeof(T) == typeof(string)) return default(T);
                if (value is DBNull) throw new StrongTypingException("The value for column '" + column + "' in table 'tblRegister' is DBNull.");
                return (T)value;
            }
        }
    }
}

namespace BeldeTra.dtsPAYLinqSettingsTableAdapters
{
    public partial class tblTerminalTableAdapter : TypedTableAdapter
    {
        public tblTerminalTableAdapter() : base("tblTerminal", "SELECT t.terminal_id, t.locationId, t.ethernet_ip, t.port_number, t.comm_type, t.term_status, t.pathway_id, t.serialNumber, t.merchantTerminalId, t.protocolType, t.UUIDTerminal, t.isDeleted, t.createdOn, t.lastUsedDate, t.usageType, t.deliveryEnabled, t.taxiPayActivationCode, t.TerminalPairingCode, t.parentId, k.trans_counter, k.key_1, k.key_2, k.AuthKey FROM tblTerminal t LEFT JOIN tblTerminalKey k ON t.terminal_id = k.terminal_id", new System.Collections.Generic.Dictionary<string, SqlDbType> { {"terminal_id", SqlDbType.NVarChar}, {"locationId", SqlDbType.NVarChar}, {"ethernet_ip", SqlDbType.NVarChar}, {"port_number", SqlDbType.Int}, {"comm_type", SqlDbType.NVarChar}, {"term_status", SqlDbType.NVarChar}, {"pathway_id", SqlDbType.NVarChar}, {"serialNumber", SqlDbType.NVarChar}, {"merchantTerminalId", SqlDbType.NVarChar}, {"protocolType", SqlDbType.NVarChar}, {"UUIDTerminal", SqlDbType.NVarChar}, {"isDeleted", SqlDbType.Bit}, {"createdOn", SqlDbType.DateTime}, {"lastUsedDate", SqlDbType.DateTime}, {"usageType", SqlDbType.NVarChar}, {"deliveryEnabled", SqlDbType.Bit}, {"taxiPayActivationCode", SqlDbType.NVarChar}, {"TerminalPairingCode", SqlDbType.NVarChar}, {"parentId", SqlDbType.NVarChar} }, new[] { "terminal_id" }, "") { }
        public virtual int Fill(dtsPAYLinqSettings.tblTerminalDataTable dataTable) { return FillBy(dataTable, SelectSql); }
        public virtual dtsPAYLinqSettings.tblTerminalDataTable GetData() { dtsPAYLinqSettings.tblTerminalDataTable dataTable = new dtsPAYLinqSettings.tblTerminalDataTable(); FillBy(dataTable, SelectSql); return dataTable; }
        public virtual int FillByLocationRegister(dtsPAYLinqSettings.tblTerminalDataTable dataTable, string loc_id, string reg_code) { return FillBy(dataTable, "SELECT t.terminal_id, t.locationId, t.ethernet_ip, t.port_number, t.comm_type, t.term_status, t.pathway_id, t.serialNumber, t.merchantTerminalId, t.protocolType, t.UUIDTerminal, t.isDeleted, t.createdOn, t.lastUsedDate, t.usageType, t.deliveryEnabled, t.taxiPayActivationCode, t.TerminalPairingCode, t.parentId, k.trans_counter, k.key_1, k.key_2, k.AuthKey FROM tblTerminal t LEFT JOIN tblTerminalKey k ON t.terminal_id = k.terminal_id JOIN tblRegisterTerminal rt ON t.terminal_id = rt.terminal_id WHERE rt.loc_id = @loc_id AND rt.reg_code = @reg_code AND rt.inactive = 0", "@loc_id", loc_id, "@reg_code", reg_code); }
        public virtual int FillByTerminal(dtsPAYLinqSettings.tblTerminalDataTable dataTable, string terminal_id) { return FillBy(dataTable, "SELECT t.terminal_id, t.locationId, t.ethernet_ip, t.port_number, t.comm_type, t.term_status, t.pathway_id, t.serialNumber, t.merchantTerminalId, t.protocolType, t.UUIDTerminal, t.isDeleted, t.createdOn, t.lastUsedDate, t.usageType, t.deliveryEnabled, t.taxiPayActivationCode, t.TerminalPairingCode, t.parentId, k.trans_counter, k.key_1, k.key_2, k.AuthKey FROM tblTerminal t LEFT JOIN tblTerminalKey k ON t.terminal_id = k.terminal_id WHERE t.terminal_id = @terminal_id", "@terminal_id", terminal_id); }
        public virtual int FillByRegisterCode(dtsPAYLinqSettings.tblTerminalDataTable dataTable, string reg_code) { return FillBy(dataTable, "SELECT t.terminal_id, t.locationId, t.ethernet_ip, t.port_number, t.comm_type, t.term_status, t.pathway_id, t.serialNumber, t.merchantTerminalId, t.protocolType, t.UUIDTerminal, t.isDeleted, t.createdOn, t.lastUsedDate, t.usageType, t.deliveryEnabled, t.taxiPayActivationCode, t.TerminalPairingCode, t.parentId, k.trans_counter, k.key_1, k.key_2, k.AuthKey FROM tblTerminal t LEFT JOIN tblTerminalKey k ON t.terminal_id = k.terminal_id JOIN tblRegisterTerminal rt ON t.terminal_id = rt.terminal_id WHERE rt.reg_code = @reg_code AND rt.inactive = 0", "@reg_code", reg_code); }
        public virtual object LookUpIDFromIP(string ethernet_ip) { return (object)Scalar("SELECT TOP 1 terminal_id FROM tblTerminal WHERE ethernet_ip = @ethernet_ip AND isDeleted = 0", "@ethernet_ip", ethernet_ip); }
        public virtual object LookUpIDFromGPRSID(string pathway_id) { return (object)Scalar("SELECT TOP 1 terminal_id FROM tblTerminal WHERE pathway_id = @pathway_id AND isDeleted = 0", "@pathway_id", pathway_id); }
        public virtual object LookUpLocationIDFromIP(string ethernet_ip) { return (object)Scalar("SELECT TOP 1 rt.loc_id FROM tblTerminal t JOIN tblRegisterTerminal rt ON t.terminal_id = rt.terminal_id WHERE t.ethernet_ip = @ethernet_ip", "@ethernet_ip", ethernet_ip); }
    }
    public partial class tblRegisterTableAdapter : TypedTableAdapter
    {
        public tblRegisterTableAdapter() : base("tblRegister", "SELECT [reg_code], [loc_id], [reg_desc], [ext_TaxiPay] FROM [tblRegister]", new System.Collections.Generic.Dictionary<string, SqlDbType> { {"reg_code", SqlDbType.NVarChar}, {"loc_id", SqlDbType.NVarChar}, {"reg_desc", SqlDbType.NVarChar}, {"ext_TaxiPay", SqlDbType.NVarChar} }, new[] { "reg_code" }, "") { }
        public virtual int Fill(dtsPAYLinqSettings.tblRegisterDataTable dataTable) { return FillBy(dataTable, SelectSql); }
        public virtual dtsPAYLinqSettings.tblRegisterDataTable GetData() { dtsPAYLinqSettings.tblRegisterDataTable dataTable = new dtsPAYLinqSettings.tblRegisterDataTable(); FillBy(dataTable, SelectSql); return dataTable; }
        public virtual int GetLocRegByIP(dtsPAYLinqSettings.tblRegisterDataTable dataTable, string ethernet_ip) { return FillBy(dataTable, "SELECT r.reg_code, r.loc_id, r.reg_desc, r.ext_TaxiPay FROM tblRegister r JOIN tblRegisterTerminal rt ON r.reg_code = rt.reg_code JOIN tblTerminal t ON rt.terminal_id = t.terminal_id WHERE t.ethernet_ip = @ethernet_ip", "@ethernet_ip", ethernet_ip); }
    }
}
