// Typed data set dtsOtherSettings: the tables and queries that the service reads and writes (hand-written in the form the
// designer gives, because the designer files are not in the repository).
using System;
using System.Data;
using System.Data.SqlClient;

namespace BeldeTra
{
    public partial class dtsOtherSettings : DataSet
    {
        public dtsOtherSettings()
        {
            DataSetName = "dtsOtherSettings";
            Tables.Add(new tblReceiptTextDataTable());
            Tables.Add(new tblPayLToClientCardTypeDataTable());
            Tables.Add(new tblRetCodeDataTable());
            Tables.Add(new tblErrorLookupDataTable());
        }

        public tblReceiptTextDataTable tblReceiptText { get { return (tblReceiptTextDataTable)Tables["tblReceiptText"]; } }

        public partial class tblReceiptTextDataTable : TypedTableBase<tblReceiptTextRow>
        {
            public tblReceiptTextDataTable()
            {
                TableName = "tblReceiptText";
                Columns.Add("service_type", typeof(string));
                Columns.Add("lang", typeof(string));
                Columns.Add("merc", typeof(string));
                Columns.Add("loc", typeof(string));
                Columns.Add("reg", typeof(string));
                Columns.Add("term", typeof(string));
                Columns.Add("card_no", typeof(string));
                Columns.Add("auth", typeof(string));
                Columns.Add("total", typeof(string));
                Columns.Add("inv_no", typeof(string));
                Columns.Add("welberio_no", typeof(string));
                Columns.Add("cust_copy", typeof(string));
                Columns.Add("merch_copy", typeof(string));
                Columns.Add("sale", typeof(string));
                Columns.Add("refund", typeof(string));
                Columns.Add("void_text", typeof(string));
                Columns.Add("tip", typeof(string));
                Columns.Add("approved", typeof(string));
                Columns.Add("swipe_msg", typeof(string));
                Columns.Add("chip_msg", typeof(string));
                Columns.Add("retain", typeof(string));
                Columns.Add("preauth", typeof(string));
                Columns.Add("preauth_complete", typeof(string));
                Columns.Add("preauth_cancel", typeof(string));
                Columns.Add("future_1", typeof(string));
                Columns.Add("future_2", typeof(string));
                Columns.Add("future_3", typeof(string));
                Columns.Add("payl_no", typeof(string));
                Columns.Add("trace", typeof(string));
                Columns.Add("acct_sav", typeof(string));
                Columns.Add("acct_cheq", typeof(string));
                Columns.Add("acct_default", typeof(string));
                Columns.Add("entry_chip", typeof(string));
                Columns.Add("entry_swipe", typeof(string));
                Columns.Add("entry_tap", typeof(string));
                Columns.Add("entry_manual", typeof(string));
                Columns.Add("entry_not_present", typeof(string));
                Columns.Add("entry_other", typeof(string));
                Columns.Add("future_4", typeof(string));
                Columns.Add("EMV_aid", typeof(string));
                Columns.Add("EMV_tvr", typeof(string));
                Columns.Add("EMV_tsi", typeof(string));
                Columns.Add("duplicate", typeof(string));
                Columns.Add("exp_date", typeof(string));
                Columns.Add("card_type", typeof(string));
                Columns.Add("cust_name", typeof(string));
                Columns.Add("emv_aip", typeof(string));
                Columns.Add("emv_cmvr", typeof(string));
                Columns.Add("emv_atc", typeof(string));
                Columns.Add("emv_ps", typeof(string));
                Columns.Add("emv_upd", typeof(string));
                Columns.Add("emv_iad", typeof(string));
                Columns.Add("emv_iac", typeof(string));
                Columns.Add("emv_iacdn", typeof(string));
                Columns.Add("emv_iacdf", typeof(string));
                Columns.Add("emv_iacol", typeof(string));
                Columns.Add("signature", typeof(string));
                Columns.Add("future_5", typeof(string));
                Columns.Add("account", typeof(string));
                Columns.Add("trans_header", typeof(string));
                Columns.Add("emv_ttq", typeof(string));
                Columns.Add("emv_ctq", typeof(string));
                Columns.Add("void_purchase", typeof(string));
                Columns.Add("void_refund", typeof(string));
                Columns.Add("Demo", typeof(string));
                Columns.Add("sequence", typeof(string));
                Columns.Add("cashier", typeof(string));
                Columns.Add("future_6", typeof(string));
                Columns.Add("original_sale", typeof(string));
                Columns.Add("_ref", typeof(string));
                Columns.Add("tenderType_Credit", typeof(string));
                Columns.Add("tenderType_Debit", typeof(string));
                Columns.Add("future_7", typeof(string));
                Columns.Add("vipRedeemed", typeof(string));
                Columns.Add("vipBalance", typeof(string));
                Columns.Add("vipRewardEarned", typeof(string));
                Columns.Add("vipPretaxSale", typeof(string));
                Columns.Add("vipRewardsTitle", typeof(string));
                Columns.Add("tenderType_Cash", typeof(string));
                Columns.Add("batch", typeof(string));
                Columns.Add("declined", typeof(string));
                Columns.Add("cvd_response", typeof(string));
                Columns.Add("emv_tc", typeof(string));
                Columns.Add("emv_tcd", typeof(string));
                Columns.Add("future_8", typeof(string));
                Columns.Add("future_9", typeof(string));
                Columns.Add("future_10", typeof(string));
                Columns.Add("donation", typeof(string));
                Columns.Add("bankResponseCode", typeof(string));
            }
            public int Count { get { return Rows.Count; } }
            public tblReceiptTextRow this[int index] { get { return (tblReceiptTextRow)Rows[index]; } }
            public DataColumn service_typeColumn { get { return Columns["service_type"]; } }
            public DataColumn langColumn { get { return Columns["lang"]; } }
            public DataColumn mercColumn { get { return Columns["merc"]; } }
            public DataColumn locColumn { get { return Columns["loc"]; } }
            public DataColumn regColumn { get { return Columns["reg"]; } }
            public DataColumn termColumn { get { return Columns["term"]; } }
            public DataColumn card_noColumn { get { return Columns["card_no"]; } }
            public DataColumn authColumn { get { return Columns["auth"]; } }
            public DataColumn totalColumn { get { return Columns["total"]; } }
            public DataColumn inv_noColumn { get { return Columns["inv_no"]; } }
            public DataColumn welberio_noColumn { get { return Columns["welberio_no"]; } }
            public DataColumn cust_copyColumn { get { return Columns["cust_copy"]; } }
            public DataColumn merch_copyColumn { get { return Columns["merch_copy"]; } }
            public DataColumn saleColumn { get { return Columns["sale"]; } }
            public DataColumn refundColumn { get { return Columns["refund"]; } }
            public DataColumn void_textColumn { get { return Columns["void_text"]; } }
            public DataColumn tipColumn { get { return Columns["tip"]; } }
            public DataColumn approvedColumn { get { return Columns["approved"]; } }
            public DataColumn swipe_msgColumn { get { return Columns["swipe_msg"]; } }
            public DataColumn chip_msgColumn { get { return Columns["chip_msg"]; } }
            public DataColumn retainColumn { get { return Columns["retain"]; } }
            public DataColumn preauthColumn { get { return Columns["preauth"]; } }
            public DataColumn preauth_completeColumn { get { return Columns["preauth_complete"]; } }
            public DataColumn preauth_cancelColumn { get { return Columns["preauth_cancel"]; } }
            public DataColumn future_1Column { get { return Columns["future_1"]; } }
            public DataColumn future_2Column { get { return Columns["future_2"]; } }
            public DataColumn future_3Column { get { return Columns["future_3"]; } }
            public DataColumn payl_noColumn { get { return Columns["payl_no"]; } }
            public DataColumn traceColumn { get { return Columns["trace"]; } }
            public DataColumn acct_savColumn { get { return Columns["acct_sav"]; } }
            public DataColumn acct_cheqColumn { get { return Columns["acct_cheq"]; } }
            public DataColumn acct_defaultColumn { get { return Columns["acct_default"]; } }
            public DataColumn entry_chipColumn { get { return Columns["entry_chip"]; } }
            public DataColumn entry_swipeColumn { get { return Columns["entry_swipe"]; } }
            public DataColumn entry_tapColumn { get { return Columns["entry_tap"]; } }
            public DataColumn entry_manualColumn { get { return Columns["entry_manual"]; } }
            public DataColumn entry_not_presentColumn { get { return Columns["entry_not_present"]; } }
            public DataColumn entry_otherColumn { get { return Columns["entry_other"]; } }
            public DataColumn future_4Column { get { return Columns["future_4"]; } }
            public DataColumn EMV_aidColumn { get { return Columns["EMV_aid"]; } }
            public DataColumn EMV_tvrColumn { get { return Columns["EMV_tvr"]; } }
            public DataColumn EMV_tsiColumn { get { return Columns["EMV_tsi"]; } }
            public DataColumn duplicateColumn { get { return Columns["duplicate"]; } }
            public DataColumn exp_dateColumn { get { return Columns["exp_date"]; } }
            public DataColumn card_typeColumn { get { return Columns["card_type"]; } }
            public DataColumn cust_nameColumn { get { return Columns["cust_name"]; } }
            public DataColumn emv_aipColumn { get { return Columns["emv_aip"]; } }
            public DataColumn emv_cmvrColumn { get { return Columns["emv_cmvr"]; } }
            public DataColumn emv_atcColumn { get { return Columns["emv_atc"]; } }
            public DataColumn emv_psColumn { get { return Columns["emv_ps"]; } }
            public DataColumn emv_updColumn { get { return Columns["emv_upd"]; } }
            public DataColumn emv_iadColumn { get { return Columns["emv_iad"]; } }
            public DataColumn emv_iacColumn { get { return Columns["emv_iac"]; } }
            public DataColumn emv_iacdnColumn { get { return Columns["emv_iacdn"]; } }
            public DataColumn emv_iacdfColumn { get { return Columns["emv_iacdf"]; } }
            public DataColumn emv_iacolColumn { get { return Columns["emv_iacol"]; } }
            public DataColumn signatureColumn { get { return Columns["signature"]; } }
            public DataColumn future_5Column { get { return Columns["future_5"]; } }
            public DataColumn accountColumn { get { return Columns["account"]; } }
            public DataColumn trans_headerColumn { get { return Columns["trans_header"]; } }
            public DataColumn emv_ttqColumn { get { return Columns["emv_ttq"]; } }
            public DataColumn emv_ctqColumn { get { return Columns["emv_ctq"]; } }
            public DataColumn void_purchaseColumn { get { return Columns["void_purchase"]; } }
            public DataColumn void_refundColumn { get { return Columns["void_refund"]; } }
            public DataColumn DemoColumn { get { return Columns["Demo"]; } }
            public DataColumn sequenceColumn { get { return Columns["sequence"]; } }
            public DataColumn cashierColumn { get { return Columns["cashier"]; } }
            public DataColumn future_6Column { get { return Columns["future_6"]; } }
            public DataColumn original_saleColumn { get { return Columns["original_sale"]; } }
            public DataColumn _refColumn { get { return Columns["_ref"]; } }
            public DataColumn tenderType_CreditColumn { get { return Columns["tenderType_Credit"]; } }
            public DataColumn tenderType_DebitColumn { get { return Columns["tenderType_Debit"]; } }
            public DataColumn future_7Column { get { return Columns["future_7"]; } }
            public DataColumn vipRedeemedColumn { get { return Columns["vipRedeemed"]; } }
            public DataColumn vipBalanceColumn { get { return Columns["vipBalance"]; } }
            public DataColumn vipRewardEarnedColumn { get { return Columns["vipRewardEarned"]; } }
            public DataColumn vipPretaxSaleColumn { get { return Columns["vipPretaxSale"]; } }
            public DataColumn vipRewardsTitleColumn { get { return Columns["vipRewardsTitle"]; } }
            public DataColumn tenderType_CashColumn { get { return Columns["tenderType_Cash"]; } }
            public DataColumn batchColumn { get { return Columns["batch"]; } }
            public DataColumn declinedColumn { get { return Columns["declined"]; } }
            public DataColumn cvd_responseColumn { get { return Columns["cvd_response"]; } }
            public DataColumn emv_tcColumn { get { return Columns["emv_tc"]; } }
            public DataColumn emv_tcdColumn { get { return Columns["emv_tcd"]; } }
            public DataColumn future_8Column { get { return Columns["future_8"]; } }
            public DataColumn future_9Column { get { return Columns["future_9"]; } }
            public DataColumn future_10Column { get { return Columns["future_10"]; } }
            public DataColumn donationColumn { get { return Columns["donation"]; } }
            public DataColumn bankResponseCodeColumn { get { return Columns["bankResponseCode"]; } }
            public tblReceiptTextRow NewtblReceiptTextRow() { return (tblReceiptTextRow)NewRow(); }
            public void AddtblReceiptTextRow(tblReceiptTextRow row) { Rows.Add(row); }
            public tblReceiptTextRow AddtblReceiptTextRow(string @service_type, string @lang, string @merc, string @loc, string @reg, string @term, string @card_no, string @auth, string @total, string @inv_no, string @welberio_no, string @cust_copy, string @merch_copy, string @sale, string @refund, string @void_text, string @tip, string @approved, string @swipe_msg, string @chip_msg, string @retain, string @preauth, string @preauth_complete, string @preauth_cancel, string @future_1, string @future_2, string @future_3, string @payl_no, string @trace, string @acct_sav, string @acct_cheq, string @acct_default, string @entry_chip, string @entry_swipe, string @entry_tap, string @entry_manual, string @entry_not_present, string @entry_other, string @future_4, string @EMV_aid, string @EMV_tvr, string @EMV_tsi, string @duplicate, string @exp_date, string @card_type, string @cust_name, string @emv_aip, string @emv_cmvr, string @emv_atc, string @emv_ps, string @emv_upd, string @emv_iad, string @emv_iac, string @emv_iacdn, string @emv_iacdf, string @emv_iacol, string @signature, string @future_5, string @account, string @trans_header, string @emv_ttq, string @emv_ctq, string @void_purchase, string @void_refund, string @Demo, string @sequence, string @cashier, string @future_6, string @original_sale, string @_ref, string @tenderType_Credit, string @tenderType_Debit, string @future_7, string @vipRedeemed, string @vipBalance, string @vipRewardEarned, string @vipPretaxSale, string @vipRewardsTitle, string @tenderType_Cash, string @batch, string @declined, string @cvd_response, string @emv_tc, string @emv_tcd, string @future_8, string @future_9, string @future_10, string @donation, string @bankResponseCode)
            {
                tblReceiptTextRow row = (tblReceiptTextRow)NewRow();
                object[] values = new object[Columns.Count];
                values[Columns.IndexOf("service_type")] = @service_type;
                values[Columns.IndexOf("lang")] = @lang;
                values[Columns.IndexOf("merc")] = @merc;
                values[Columns.IndexOf("loc")] = @loc;
                values[Columns.IndexOf("reg")] = @reg;
                values[Columns.IndexOf("term")] = @term;
                values[Columns.IndexOf("card_no")] = @card_no;
                values[Columns.IndexOf("auth")] = @auth;
                values[Columns.IndexOf("total")] = @total;
                values[Columns.IndexOf("inv_no")] = @inv_no;
                values[Columns.IndexOf("welberio_no")] = @welberio_no;
                values[Columns.IndexOf("cust_copy")] = @cust_copy;
                values[Columns.IndexOf("merch_copy")] = @merch_copy;
                values[Columns.IndexOf("sale")] = @sale;
                values[Columns.IndexOf("refund")] = @refund;
                values[Columns.IndexOf("void_text")] = @void_text;
                values[Columns.IndexOf("tip")] = @tip;
                values[Columns.IndexOf("approved")] = @approved;
                values[Columns.IndexOf("swipe_msg")] = @swipe_msg;
                values[Columns.IndexOf("chip_msg")] = @chip_msg;
                values[Columns.IndexOf("retain")] = @retain;
                values[Columns.IndexOf("preauth")] = @preauth;
                values[Columns.IndexOf("preauth_complete")] = @preauth_complete;
                values[Columns.IndexOf("preauth_cancel")] = @preauth_cancel;
                values[Columns.IndexOf("future_1")] = @future_1;
                values[Columns.IndexOf("future_2")] = @future_2;
                values[Columns.IndexOf("future_3")] = @future_3;
                values[Columns.IndexOf("payl_no")] = @payl_no;
                values[Columns.IndexOf("trace")] = @trace;
                values[Columns.IndexOf("acct_sav")] = @acct_sav;
                values[Columns.IndexOf("acct_cheq")] = @acct_cheq;
                values[Columns.IndexOf("acct_default")] = @acct_default;
                values[Columns.IndexOf("entry_chip")] = @entry_chip;
                values[Columns.IndexOf("entry_swipe")] = @entry_swipe;
                values[Columns.IndexOf("entry_tap")] = @entry_tap;
                values[Columns.IndexOf("entry_manual")] = @entry_manual;
                values[Columns.IndexOf("entry_not_present")] = @entry_not_present;
                values[Columns.IndexOf("entry_other")] = @entry_other;
                values[Columns.IndexOf("future_4")] = @future_4;
                values[Columns.IndexOf("EMV_aid")] = @EMV_aid;
                values[Columns.IndexOf("EMV_tvr")] = @EMV_tvr;
                values[Columns.IndexOf("EMV_tsi")] = @EMV_tsi;
                values[Columns.IndexOf("duplicate")] = @duplicate;
                values[Columns.IndexOf("exp_date")] = @exp_date;
                values[Columns.IndexOf("card_type")] = @card_type;
                values[Columns.IndexOf("cust_name")] = @cust_name;
                values[Columns.IndexOf("emv_aip")] = @emv_aip;
                values[Columns.IndexOf("emv_cmvr")] = @emv_cmvr;
                values[Columns.IndexOf("emv_atc")] = @emv_atc;
                values[Columns.IndexOf("emv_ps")] = @emv_ps;
                values[Columns.IndexOf("emv_upd")] = @emv_upd;
                values[Columns.IndexOf("emv_iad")] = @emv_iad;
                values[Columns.IndexOf("emv_iac")] = @emv_iac;
                values[Columns.IndexOf("emv_iacdn")] = @emv_iacdn;
                values[Columns.IndexOf("emv_iacdf")] = @emv_iacdf;
                values[Columns.IndexOf("emv_iacol")] = @emv_iacol;
                values[Columns.IndexOf("signature")] = @signature;
                values[Columns.IndexOf("future_5")] = @future_5;
                values[Columns.IndexOf("account")] = @account;
                values[Columns.IndexOf("trans_header")] = @trans_header;
                values[Columns.IndexOf("emv_ttq")] = @emv_ttq;
                values[Columns.IndexOf("emv_ctq")] = @emv_ctq;
                values[Columns.IndexOf("void_purchase")] = @void_purchase;
                values[Columns.IndexOf("void_refund")] = @void_refund;
                values[Columns.IndexOf("Demo")] = @Demo;
                values[Columns.IndexOf("sequence")] = @sequence;
                values[Columns.IndexOf("cashier")] = @cashier;
                values[Columns.IndexOf("future_6")] = @future_6;
                values[Columns.IndexOf("original_sale")] = @original_sale;
                values[Columns.IndexOf("_ref")] = @_ref;
                values[Columns.IndexOf("tenderType_Credit")] = @tenderType_Credit;
                values[Columns.IndexOf("tenderType_Debit")] = @tenderType_Debit;
                values[Columns.IndexOf("future_7")] = @future_7;
                values[Columns.IndexOf("vipRedeemed")] = @vipRedeemed;
                values[Columns.IndexOf("vipBalance")] = @vipBalance;
                values[Columns.IndexOf("vipRewardEarned")] = @vipRewardEarned;
                values[Columns.IndexOf("vipPretaxSale")] = @vipPretaxSale;
                values[Columns.IndexOf("vipRewardsTitle")] = @vipRewardsTitle;
                values[Columns.IndexOf("tenderType_Cash")] = @tenderType_Cash;
                values[Columns.IndexOf("batch")] = @batch;
                values[Columns.IndexOf("declined")] = @declined;
                values[Columns.IndexOf("cvd_response")] = @cvd_response;
                values[Columns.IndexOf("emv_tc")] = @emv_tc;
                values[Columns.IndexOf("emv_tcd")] = @emv_tcd;
                values[Columns.IndexOf("future_8")] = @future_8;
                values[Columns.IndexOf("future_9")] = @future_9;
                values[Columns.IndexOf("future_10")] = @future_10;
                values[Columns.IndexOf("donation")] = @donation;
                values[Columns.IndexOf("bankResponseCode")] = @bankResponseCode;
                row.ItemArray = values;
                Rows.Add(row);
                return row;
            }
            protected override DataTable CreateInstance() { return new tblReceiptTextDataTable(); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new tblReceiptTextRow(builder); }
            protected override Type GetRowType() { return typeof(tblReceiptTextRow); }
        }

        public partial class tblReceiptTextRow : DataRow
        {
            internal tblReceiptTextRow(DataRowBuilder builder) : base(builder) { }
            public string service_type { get { return Get<string>("service_type"); } set { this["service_type"] = value; } }
            public bool Isservice_typeNull() { return IsNull("service_type"); } public void Setservice_typeNull() { this["service_type"] = Convert.DBNull; }
            public string lang { get { return Get<string>("lang"); } set { this["lang"] = value; } }
            public bool IslangNull() { return IsNull("lang"); } public void SetlangNull() { this["lang"] = Convert.DBNull; }
            public string merc { get { return Get<string>("merc"); } set { this["merc"] = value; } }
            public bool IsmercNull() { return IsNull("merc"); } public void SetmercNull() { this["merc"] = Convert.DBNull; }
            public string loc { get { return Get<string>("loc"); } set { this["loc"] = value; } }
            public bool IslocNull() { return IsNull("loc"); } public void SetlocNull() { this["loc"] = Convert.DBNull; }
            public string reg { get { return Get<string>("reg"); } set { this["reg"] = value; } }
            public bool IsregNull() { return IsNull("reg"); } public void SetregNull() { this["reg"] = Convert.DBNull; }
            public string term { get { return Get<string>("term"); } set { this["term"] = value; } }
            public bool IstermNull() { return IsNull("term"); } public void SettermNull() { this["term"] = Convert.DBNull; }
            public string card_no { get { return Get<string>("card_no"); } set { this["card_no"] = value; } }
            public bool Iscard_noNull() { return IsNull("card_no"); } public void Setcard_noNull() { this["card_no"] = Convert.DBNull; }
            public string auth { get { return Get<string>("auth"); } set { this["auth"] = value; } }
            public bool IsauthNull() { return IsNull("auth"); } public void SetauthNull() { this["auth"] = Convert.DBNull; }
            public string total { get { return Get<string>("total"); } set { this["total"] = value; } }
            public bool IstotalNull() { return IsNull("total"); } public void SettotalNull() { this["total"] = Convert.DBNull; }
            public string inv_no { get { return Get<string>("inv_no"); } set { this["inv_no"] = value; } }
            public bool Isinv_noNull() { return IsNull("inv_no"); } public void Setinv_noNull() { this["inv_no"] = Convert.DBNull; }
            public string welberio_no { get { return Get<string>("welberio_no"); } set { this["welberio_no"] = value; } }
            public bool Iswelberio_noNull() { return IsNull("welberio_no"); } public void Setwelberio_noNull() { this["welberio_no"] = Convert.DBNull; }
            public string cust_copy { get { return Get<string>("cust_copy"); } set { this["cust_copy"] = value; } }
            public bool Iscust_copyNull() { return IsNull("cust_copy"); } public void Setcust_copyNull() { this["cust_copy"] = Convert.DBNull; }
            public string merch_copy { get { return Get<string>("merch_copy"); } set { this["merch_copy"] = value; } }
            public bool Ismerch_copyNull() { return IsNull("merch_copy"); } public void Setmerch_copyNull() { this["merch_copy"] = Convert.DBNull; }
            public string sale { get { return Get<string>("sale"); } set { this["sale"] = value; } }
            public bool IssaleNull() { return IsNull("sale"); } public void SetsaleNull() { this["sale"] = Convert.DBNull; }
            public string refund { get { return Get<string>("refund"); } set { this["refund"] = value; } }
            public bool IsrefundNull() { return IsNull("refund"); } public void SetrefundNull() { this["refund"] = Convert.DBNull; }
            public string void_text { get { return Get<string>("void_text"); } set { this["void_text"] = value; } }
            public bool Isvoid_textNull() { return IsNull("void_text"); } public void Setvoid_textNull() { this["void_text"] = Convert.DBNull; }
            public string tip { get { return Get<string>("tip"); } set { this["tip"] = value; } }
            public bool IstipNull() { return IsNull("tip"); } public void SettipNull() { this["tip"] = Convert.DBNull; }
            public string approved { get { return Get<string>("approved"); } set { this["approved"] = value; } }
            public bool IsapprovedNull() { return IsNull("approved"); } public void SetapprovedNull() { this["approved"] = Convert.DBNull; }
            public string swipe_msg { get { return Get<string>("swipe_msg"); } set { this["swipe_msg"] = value; } }
            public bool Isswipe_msgNull() { return IsNull("swipe_msg"); } public void Setswipe_msgNull() { this["swipe_msg"] = Convert.DBNull; }
            public string chip_msg { get { return Get<string>("chip_msg"); } set { this["chip_msg"] = value; } }
            public bool Ischip_msgNull() { return IsNull("chip_msg"); } public void Setchip_msgNull() { this["chip_msg"] = Convert.DBNull; }
            public string retain { get { return Get<string>("retain"); } set { this["retain"] = value; } }
            public bool IsretainNull() { return IsNull("retain"); } public void SetretainNull() { this["retain"] = Convert.DBNull; }
            public string preauth { get { return Get<string>("preauth"); } set { this["preauth"] = value; } }
            public bool IspreauthNull() { return IsNull("preauth"); } public void SetpreauthNull() { this["preauth"] = Convert.DBNull; }
            public string preauth_complete { get { return Get<string>("preauth_complete"); } set { this["preauth_complete"] = value; } }
            public bool Ispreauth_completeNull() { return IsNull("preauth_complete"); } public void Setpreauth_completeNull() { this["preauth_complete"] = Convert.DBNull; }
            public string preauth_cancel { get { return Get<string>("preauth_cancel"); } set { this["preauth_cancel"] = value; } }
            public bool Ispreauth_cancelNull() { return IsNull("preauth_cancel"); } public void Setpreauth_cancelNull() { this["preauth_cancel"] = Convert.DBNull; }
            public string future_1 { get { return Get<string>("future_1"); } set { this["future_1"] = value; } }
            public bool Isfuture_1Null() { return IsNull("future_1"); } public void Setfuture_1Null() { this["future_1"] = Convert.DBNull; }
            public string future_2 { get { return Get<string>("future_2"); } set { this["future_2"] = value; } }
            public bool Isfuture_2Null() { return IsNull("future_2"); } public void Setfuture_2Null() { this["future_2"] = Convert.DBNull; }
            public string future_3 { get { return Get<string>("future_3"); } set { this["future_3"] = value; } }
            public bool Isfuture_3Null() { return IsNull("future_3"); } public void Setfuture_3Null() { this["future_3"] = Convert.DBNull; }
            public string payl_no { get { return Get<string>("payl_no"); } set { this["payl_no"] = value; } }
            public bool Ispayl_noNull() { return IsNull("payl_no"); } public void Setpayl_noNull() { this["payl_no"] = Convert.DBNull; }
            public string trace { get { return Get<string>("trace"); } set { this["trace"] = value; } }
            public bool IstraceNull() { return IsNull("trace"); } public void SettraceNull() { this["trace"] = Convert.DBNull; }
            public string acct_sav { get { return Get<string>("acct_sav"); } set { this["acct_sav"] = value; } }
            public bool Isacct_savNull() { return IsNull("acct_sav"); } public void Setacct_savNull() { this["acct_sav"] = Convert.DBNull; }
            public string acct_cheq { get { return Get<string>("acct_cheq"); } set { this["acct_cheq"] = value; } }
            public bool Isacct_cheqNull() { return IsNull("acct_cheq"); } public void Setacct_cheqNull() { this["acct_cheq"] = Convert.DBNull; }
            public string acct_default { get { return Get<string>("acct_default"); } set { this["acct_default"] = value; } }
            public bool Isacct_defaultNull() { return IsNull("acct_default"); } public void Setacct_defaultNull() { this["acct_default"] = Convert.DBNull; }
            public string entry_chip { get { return Get<string>("entry_chip"); } set { this["entry_chip"] = value; } }
            public bool Isentry_chipNull() { return IsNull("entry_chip"); } public void Setentry_chipNull() { this["entry_chip"] = Convert.DBNull; }
            public string entry_swipe { get { return Get<string>("entry_swipe"); } set { this["entry_swipe"] = value; } }
            public bool Isentry_swipeNull() { return IsNull("entry_swipe"); } public void Setentry_swipeNull() { this["entry_swipe"] = Convert.DBNull; }
            public string entry_tap { get { return Get<string>("entry_tap"); } set { this["entry_tap"] = value; } }
            public bool Isentry_tapNull() { return IsNull("entry_tap"); } public void Setentry_tapNull() { this["entry_tap"] = Convert.DBNull; }
            public string entry_manual { get { return Get<string>("entry_manual"); } set { this["entry_manual"] = value; } }
            public bool Isentry_manualNull() { return IsNull("entry_manual"); } public void Setentry_manualNull() { this["entry_manual"] = Convert.DBNull; }
            public string entry_not_present { get { return Get<string>("entry_not_present"); } set { this["entry_not_present"] = value; } }
            public bool Isentry_not_presentNull() { return IsNull("entry_not_present"); } public void Setentry_not_presentNull() { this["entry_not_present"] = Convert.DBNull; }
            public string entry_other { get { return Get<string>("entry_other"); } set { this["entry_other"] = value; } }
            public bool Isentry_otherNull() { return IsNull("entry_other"); } public void Setentry_otherNull() { this["entry_other"] = Convert.DBNull; }
            public string future_4 { get { return Get<string>("future_4"); } set { this["future_4"] = value; } }
            public bool Isfuture_4Null() { return IsNull("future_4"); } public void Setfuture_4Null() { this["future_4"] = Convert.DBNull; }
            public string EMV_aid { get { return Get<string>("EMV_aid"); } set { this["EMV_aid"] = value; } }
            public bool IsEMV_aidNull() { return IsNull("EMV_aid"); } public void SetEMV_aidNull() { this["EMV_aid"] = Convert.DBNull; }
            public string EMV_tvr { get { return Get<string>("EMV_tvr"); } set { this["EMV_tvr"] = value; } }
            public bool IsEMV_tvrNull() { return IsNull("EMV_tvr"); } public void SetEMV_tvrNull() { this["EMV_tvr"] = Convert.DBNull; }
            public string EMV_tsi { get { return Get<string>("EMV_tsi"); } set { this["EMV_tsi"] = value; } }
            public bool IsEMV_tsiNull() { return IsNull("EMV_tsi"); } public void SetEMV_tsiNull() { this["EMV_tsi"] = Convert.DBNull; }
            public string duplicate { get { return Get<string>("duplicate"); } set { this["duplicate"] = value; } }
            public bool IsduplicateNull() { return IsNull("duplicate"); } public void SetduplicateNull() { this["duplicate"] = Convert.DBNull; }
            public string exp_date { get { return Get<string>("exp_date"); } set { this["exp_date"] = value; } }
            public bool Isexp_dateNull() { return IsNull("exp_date"); } public void Setexp_dateNull() { this["exp_date"] = Convert.DBNull; }
            public string card_type { get { return Get<string>("card_type"); } set { this["card_type"] = value; } }
            public bool Iscard_typeNull() { return IsNull("card_type"); } public void Setcard_typeNull() { this["card_type"] = Convert.DBNull; }
            public string cust_name { get { return Get<string>("cust_name"); } set { this["cust_name"] = value; } }
            public bool Iscust_nameNull() { return IsNull("cust_name"); } public void Setcust_nameNull() { this["cust_name"] = Convert.DBNull; }
            public string emv_aip { get { return Get<string>("emv_aip"); } set { this["emv_aip"] = value; } }
            public bool Isemv_aipNull() { return IsNull("emv_aip"); } public void Setemv_aipNull() { this["emv_aip"] = Convert.DBNull; }
            public string emv_cmvr { get { return Get<string>("emv_cmvr"); } set { this["emv_cmvr"] = value; } }
            public bool Isemv_cmvrNull() { return IsNull("emv_cmvr"); } public void Setemv_cmvrNull() { this["emv_cmvr"] = Convert.DBNull; }
            public string emv_atc { get { return Get<string>("emv_atc"); } set { this["emv_atc"] = value; } }
            public bool Isemv_atcNull() { return IsNull("emv_atc"); } public void Setemv_atcNull() { this["emv_atc"] = Convert.DBNull; }
            public string emv_ps { get { return Get<string>("emv_ps"); } set { this["emv_ps"] = value; } }
            public bool Isemv_psNull() { return IsNull("emv_ps"); } public void Setemv_psNull() { this["emv_ps"] = Convert.DBNull; }
            public string emv_upd { get { return Get<string>("emv_upd"); } set { this["emv_upd"] = value; } }
            public bool Isemv_updNull() { return IsNull("emv_upd"); } public void Setemv_updNull() { this["emv_upd"] = Convert.DBNull; }
            public string emv_iad { get { return Get<string>("emv_iad"); } set { this["emv_iad"] = value; } }
            public bool Isemv_iadNull() { return IsNull("emv_iad"); } public void Setemv_iadNull() { this["emv_iad"] = Convert.DBNull; }
            public string emv_iac { get { return Get<string>("emv_iac"); } set { this["emv_iac"] = value; } }
            public bool Isemv_iacNull() { return IsNull("emv_iac"); } public void Setemv_iacNull() { this["emv_iac"] = Convert.DBNull; }
            public string emv_iacdn { get { return Get<string>("emv_iacdn"); } set { this["emv_iacdn"] = value; } }
            public bool Isemv_iacdnNull() { return IsNull("emv_iacdn"); } public void Setemv_iacdnNull() { this["emv_iacdn"] = Convert.DBNull; }
            public string emv_iacdf { get { return Get<string>("emv_iacdf"); } set { this["emv_iacdf"] = value; } }
            public bool Isemv_iacdfNull() { return IsNull("emv_iacdf"); } public void Setemv_iacdfNull() { this["emv_iacdf"] = Convert.DBNull; }
            public string emv_iacol { get { return Get<string>("emv_iacol"); } set { this["emv_iacol"] = value; } }
            public bool Isemv_iacolNull() { return IsNull("emv_iacol"); } public void Setemv_iacolNull() { this["emv_iacol"] = Convert.DBNull; }
            public string signature { get { return Get<string>("signature"); } set { this["signature"] = value; } }
            public bool IssignatureNull() { return IsNull("signature"); } public void SetsignatureNull() { this["signature"] = Convert.DBNull; }
            public string future_5 { get { return Get<string>("future_5"); } set { this["future_5"] = value; } }
            public bool Isfuture_5Null() { return IsNull("future_5"); } public void Setfuture_5Null() { this["future_5"] = Convert.DBNull; }
            public string account { get { return Get<string>("account"); } set { this["account"] = value; } }
            public bool IsaccountNull() { return IsNull("account"); } public void SetaccountNull() { this["account"] = Convert.DBNull; }
            public string trans_header { get { return Get<string>("trans_header"); } set { this["trans_header"] = value; } }
            public bool Istrans_headerNull() { return IsNull("trans_header"); } public void Settrans_headerNull() { this["trans_header"] = Convert.DBNull; }
            public string emv_ttq { get { return Get<string>("emv_ttq"); } set { this["emv_ttq"] = value; } }
            public bool Isemv_ttqNull() { return IsNull("emv_ttq"); } public void Setemv_ttqNull() { this["emv_ttq"] = Convert.DBNull; }
            public string emv_ctq { get { return Get<string>("emv_ctq"); } set { this["emv_ctq"] = value; } }
            public bool Isemv_ctqNull() { return IsNull("emv_ctq"); } public void Setemv_ctqNull() { this["emv_ctq"] = Convert.DBNull; }
            public string void_purchase { get { return Get<string>("void_purchase"); } set { this["void_purchase"] = value; } }
            public bool Isvoid_purchaseNull() { return IsNull("void_purchase"); } public void Setvoid_purchaseNull() { this["void_purchase"] = Convert.DBNull; }
            public string void_refund { get { return Get<string>("void_refund"); } set { this["void_refund"] = value; } }
            public bool Isvoid_refundNull() { return IsNull("void_refund"); } public void Setvoid_refundNull() { this["void_refund"] = Convert.DBNull; }
            public string Demo { get { return Get<string>("Demo"); } set { this["Demo"] = value; } }
            public bool IsDemoNull() { return IsNull("Demo"); } public void SetDemoNull() { this["Demo"] = Convert.DBNull; }
            public string sequence { get { return Get<string>("sequence"); } set { this["sequence"] = value; } }
            public bool IssequenceNull() { return IsNull("sequence"); } public void SetsequenceNull() { this["sequence"] = Convert.DBNull; }
            public string cashier { get { return Get<string>("cashier"); } set { this["cashier"] = value; } }
            public bool IscashierNull() { return IsNull("cashier"); } public void SetcashierNull() { this["cashier"] = Convert.DBNull; }
            public string future_6 { get { return Get<string>("future_6"); } set { this["future_6"] = value; } }
            public bool Isfuture_6Null() { return IsNull("future_6"); } public void Setfuture_6Null() { this["future_6"] = Convert.DBNull; }
            public string original_sale { get { return Get<string>("original_sale"); } set { this["original_sale"] = value; } }
            public bool Isoriginal_saleNull() { return IsNull("original_sale"); } public void Setoriginal_saleNull() { this["original_sale"] = Convert.DBNull; }
            public string _ref { get { return Get<string>("_ref"); } set { this["_ref"] = value; } }
            public bool Is_refNull() { return IsNull("_ref"); } public void Set_refNull() { this["_ref"] = Convert.DBNull; }
            public string tenderType_Credit { get { return Get<string>("tenderType_Credit"); } set { this["tenderType_Credit"] = value; } }
            public bool IstenderType_CreditNull() { return IsNull("tenderType_Credit"); } public void SettenderType_CreditNull() { this["tenderType_Credit"] = Convert.DBNull; }
            public string tenderType_Debit { get { return Get<string>("tenderType_Debit"); } set { this["tenderType_Debit"] = value; } }
            public bool IstenderType_DebitNull() { return IsNull("tenderType_Debit"); } public void SettenderType_DebitNull() { this["tenderType_Debit"] = Convert.DBNull; }
            public string future_7 { get { return Get<string>("future_7"); } set { this["future_7"] = value; } }
            public bool Isfuture_7Null() { return IsNull("future_7"); } public void Setfuture_7Null() { this["future_7"] = Convert.DBNull; }
            public string vipRedeemed { get { return Get<string>("vipRedeemed"); } set { this["vipRedeemed"] = value; } }
            public bool IsvipRedeemedNull() { return IsNull("vipRedeemed"); } public void SetvipRedeemedNull() { this["vipRedeemed"] = Convert.DBNull; }
            public string vipBalance { get { return Get<string>("vipBalance"); } set { this["vipBalance"] = value; } }
            public bool IsvipBalanceNull() { return IsNull("vipBalance"); } public void SetvipBalanceNull() { this["vipBalance"] = Convert.DBNull; }
            public string vipRewardEarned { get { return Get<string>("vipRewardEarned"); } set { this["vipRewardEarned"] = value; } }
            public bool IsvipRewardEarnedNull() { return IsNull("vipRewardEarned"); } public void SetvipRewardEarnedNull() { this["vipRewardEarned"] = Convert.DBNull; }
            public string vipPretaxSale { get { return Get<string>("vipPretaxSale"); } set { this["vipPretaxSale"] = value; } }
            public bool IsvipPretaxSaleNull() { return IsNull("vipPretaxSale"); } public void SetvipPretaxSaleNull() { this["vipPretaxSale"] = Convert.DBNull; }
            public string vipRewardsTitle { get { return Get<string>("vipRewardsTitle"); } set { this["vipRewardsTitle"] = value; } }
            public bool IsvipRewardsTitleNull() { return IsNull("vipRewardsTitle"); } public void SetvipRewardsTitleNull() { this["vipRewardsTitle"] = Convert.DBNull; }
            public string tenderType_Cash { get { return Get<string>("tenderType_Cash"); } set { this["tenderType_Cash"] = value; } }
            public bool IstenderType_CashNull() { return IsNull("tenderType_Cash"); } public void SettenderType_CashNull() { this["tenderType_Cash"] = Convert.DBNull; }
            public string batch { get { return Get<string>("batch"); } set { this["batch"] = value; } }
            public bool IsbatchNull() { return IsNull("batch"); } public void SetbatchNull() { this["batch"] = Convert.DBNull; }
            public string declined { get { return Get<string>("declined"); } set { this["declined"] = value; } }
            public bool IsdeclinedNull() { return IsNull("declined"); } public void SetdeclinedNull() { this["declined"] = Convert.DBNull; }
            public string cvd_response { get { return Get<string>("cvd_response"); } set { this["cvd_response"] = value; } }
            public bool Iscvd_responseNull() { return IsNull("cvd_response"); } public void Setcvd_responseNull() { this["cvd_response"] = Convert.DBNull; }
            public string emv_tc { get { return Get<string>("emv_tc"); } set { this["emv_tc"] = value; } }
            public bool Isemv_tcNull() { return IsNull("emv_tc"); } public void Setemv_tcNull() { this["emv_tc"] = Convert.DBNull; }
            public string emv_tcd { get { return Get<string>("emv_tcd"); } set { this["emv_tcd"] = value; } }
            public bool Isemv_tcdNull() { return IsNull("emv_tcd"); } public void Setemv_tcdNull() { this["emv_tcd"] = Convert.DBNull; }
            public string future_8 { get { return Get<string>("future_8"); } set { this["future_8"] = value; } }
            public bool Isfuture_8Null() { return IsNull("future_8"); } public void Setfuture_8Null() { this["future_8"] = Convert.DBNull; }
            public string future_9 { get { return Get<string>("future_9"); } set { this["future_9"] = value; } }
            public bool Isfuture_9Null() { return IsNull("future_9"); } public void Setfuture_9Null() { this["future_9"] = Convert.DBNull; }
            public string future_10 { get { return Get<string>("future_10"); } set { this["future_10"] = value; } }
            public bool Isfuture_10Null() { return IsNull("future_10"); } public void Setfuture_10Null() { this["future_10"] = Convert.DBNull; }
            public string donation { get { return Get<string>("donation"); } set { this["donation"] = value; } }
            public bool IsdonationNull() { return IsNull("donation"); } public void SetdonationNull() { this["donation"] = Convert.DBNull; }
            public string bankResponseCode { get { return Get<string>("bankResponseCode"); } set { this["bankResponseCode"] = value; } }
            public bool IsbankResponseCodeNull() { return IsNull("bankResponseCode"); } public void SetbankResponseCodeNull() { this["bankResponseCode"] = Convert.DBNull; }
            private T Get<T>(string column)
            {
                object value = this[column];
                if (value is DBNull && typeof(T) == typeof(string)) return default(T);
                if (value is DBNull) throw new StrongTypingException("The value for column '" + column + "' in table 'tblReceiptText' is DBNull.");
                return (T)value;
            }
        }

        public tblPayLToClientCardTypeDataTable tblPayLToClientCardType { get { return (tblPayLToClientCardTypeDataTable)Tables["tblPayLToClientCardType"]; } }

        public partial class tblPayLToClientCardTypeDataTable : TypedTableBase<tblPayLToClientCardTypeRow>
        {
            public tblPayLToClientCardTypeDataTable()
            {
                TableName = "tblPayLToClientCardType";
                Columns.Add("payl_card_code", typeof(string));
                Columns.Add("payl_card_desc", typeof(string));
                Columns.Add("client_card_code", typeof(string));
            }
            public int Count { get { return Rows.Count; } }
            public tblPayLToClientCardTypeRow this[int index] { get { return (tblPayLToClientCardTypeRow)Rows[index]; } }
            public DataColumn payl_card_codeColumn { get { return Columns["payl_card_code"]; } }
            public DataColumn payl_card_descColumn { get { return Columns["payl_card_desc"]; } }
            public DataColumn client_card_codeColumn { get { return Columns["client_card_code"]; } }
            public tblPayLToClientCardTypeRow NewtblPayLToClientCardTypeRow() { return (tblPayLToClientCardTypeRow)NewRow(); }
            public void AddtblPayLToClientCardTypeRow(tblPayLToClientCardTypeRow row) { Rows.Add(row); }
            protected override DataTable CreateInstance() { return new tblPayLToClientCardTypeDataTable(); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new tblPayLToClientCardTypeRow(builder); }
            protected override Type GetRowType() { return typeof(tblPayLToClientCardTypeRow); }
        }

        public partial class tblPayLToClientCardTypeRow : DataRow
        {
            internal tblPayLToClientCardTypeRow(DataRowBuilder builder) : base(builder) { }
            public string payl_card_code { get { return Get<string>("payl_card_code"); } set { this["payl_card_code"] = value; } }
            public bool Ispayl_card_codeNull() { return IsNull("payl_card_code"); } public void Setpayl_card_codeNull() { this["payl_card_code"] = Convert.DBNull; }
            public string payl_card_desc { get { return Get<string>("payl_card_desc"); } set { this["payl_card_desc"] = value; } }
            public bool Ispayl_card_descNull() { return IsNull("payl_card_desc"); } public void Setpayl_card_descNull() { this["payl_card_desc"] = Convert.DBNull; }
            public string client_card_code { get { return Get<string>("client_card_code"); } set { this["client_card_code"] = value; } }
            public bool Isclient_card_codeNull() { return IsNull("client_card_code"); } public void Setclient_card_codeNull() { this["client_card_code"] = Convert.DBNull; }
            private T Get<T>(string column)
            {
                object value = this[column];
                if (value is DBNull && typeof(T) == typeof(string)) return default(T);
                if (value is DBNull) throw new StrongTypingException("The value for column '" + column + "' in table 'tblPayLToClientCardType' is DBNull.");
                return (T)value;
            }
        }

        public tblRetCodeDataTable tblRetCode { get { return (tblRetCodeDataTable)Tables["tblRetCode"]; } }

        public partial class tblRetCodeDataTable : TypedTableBase<tblRetCodeRow>
        {
            public tblRetCodeDataTable()
            {
                TableName = "tblRetCode";
                Columns.Add("ret_code", typeof(int));
                Columns.Add("lang", typeof(string));
                Columns.Add("ret_desc", typeof(string));
            }
            public int Count { get { return Rows.Count; } }
            public tblRetCodeRow this[int index] { get { return (tblRetCodeRow)Rows[index]; } }
            public DataColumn ret_codeColumn { get { return Columns["ret_code"]; } }
            public DataColumn langColumn { get { return Columns["lang"]; } }
            public DataColumn ret_descColumn { get { return Columns["ret_desc"]; } }
            public tblRetCodeRow NewtblRetCodeRow() { return (tblRetCodeRow)NewRow(); }
            public void AddtblRetCodeRow(tblRetCodeRow row) { Rows.Add(row); }
            protected override DataTable CreateInstance() { return new tblRetCodeDataTable(); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new tblRetCodeRow(builder); }
            protected override Type GetRowType() { return typeof(tblRetCodeRow); }
        }

        public partial class tblRetCodeRow : DataRow
        {
            internal tblRetCodeRow(DataRowBuilder builder) : base(builder) { }
            public int ret_code { get { return Get<int>("ret_code"); } set { this["ret_code"] = value; } }
            public bool Isret_codeNull() { return IsNull("ret_code"); } public void Setret_codeNull() { this["ret_code"] = Convert.DBNull; }
            public string lang { get { return Get<string>("lang"); } set { this["lang"] = value; } }
            public bool IslangNull() { return IsNull("lang"); } public void SetlangNull() { this["lang"] = Convert.DBNull; }
            public string ret_desc { get { return Get<string>("ret_desc"); } set { this["ret_desc"] = value; } }
            public bool Isret_descNull() { return IsNull("ret_desc"); } public void Setret_descNull() { this["ret_desc"] = Convert.DBNull; }
            private T Get<T>(string column)
            {
                object value = this[column];
                if (value is DBNull && typeof(T) == typeof(string)) return default(T);
                if (value is DBNull) throw new StrongTypingException("The value for column '" + column + "' in table 'tblRetCode' is DBNull.");
                return (T)value;
            }
        }

        public tblErrorLookupDataTable tblErrorLookup { get { return (tblErrorLookupDataTable)Tables["tblErrorLookup"]; } }

        public partial class tblErrorLookupDataTable : TypedTableBase<tblErrorLookupRow>
        {
            public tblErrorLookupDataTable()
            {
                TableName = "tblErrorLookup";
                Columns.Add("provider_code", typeof(string));
                Columns.Add("provider_resp_code", typeof(string));
                Columns.Add("action_code", typeof(string));
                Columns.Add("payl_resp_code", typeof(int));
            }
            public int Count { get { return Rows.Count; } }
            public tblErrorLookupRow this[int index] { get { return (tblErrorLookupRow)Rows[index]; } }
            public DataColumn provider_codeColumn { get { return Columns["provider_code"]; } }
            public DataColumn provider_resp_codeColumn { get { return Columns["provider_resp_code"]; } }
            public DataColumn action_codeColumn { get { return Columns["action_code"]; } }
            public DataColumn payl_resp_codeColumn { get { return Columns["payl_resp_code"]; } }
            public tblErrorLookupRow NewtblErrorLookupRow() { return (tblErrorLookupRow)NewRow(); }
            public void AddtblErrorLookupRow(tblErrorLookupRow row) { Rows.Add(row); }
            protected override DataTable CreateInstance() { return new tblErrorLookupDataTable(); }
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new tblErrorLookupRow(builder); }
            protected override Type GetRowType() { return typeof(tblErrorLookupRow); }
        }

        public partial class tblErrorLookupRow : DataRow
        {
            internal tblErrorLookupRow(DataRowBuilder builder) : base(builder) { }
            public string provider_code { get { return Get<string>("provider_code"); } set { this["provider_code"] = value; } }
            public bool Isprovider_codeNull() { return IsNull("provider_code"); } public void Setprovider_codeNull() { this["provider_code"] = Convert.DBNull; }
            public string provider_resp_code { get { return Get<string>("provider_resp_code"); } set { this["provider_resp_code"] = value; } }
            public bool Isprovider_resp_codeNull() { return IsNull("provider_resp_code"); } public void Setprovider_resp_codeNull() { this["provider_resp_code"] = Convert.DBNull; }
            public string action_code { get { return Get<string>("action_code"); } set { this["action_code"] = value; } }
            public bool Isaction_codeNull() { return IsNull("action_code"); } public void Setaction_codeNull() { this["action_code"] = Convert.DBNull; }
            public int payl_resp_code { get { return Get<int>("payl_resp_code"); } set { this["payl_resp_code"] = value; } }
            public bool Ispayl_resp_codeNull() { return IsNull("payl_resp_code"); } public void Setpayl_resp_codeNull() { this["payl_resp_code"] = Convert.DBNull; }
            private T Get<T>(string column)
            {
                object value = this[column];
                if (value is DBNull && typeof(T) == typeof(string)) return default(T);
                if (value is DBNull) throw new StrongTypingException("The value for column '" + column + "' in table 'tblErrorLookup' is DBNull.");
                return (T)value;
            }
        }
    }
}

namespace BeldeTra.dtsOtherSettingsTableAdapters
{
    public partial class tblReceiptTextTableAdapter : TypedTableAdapter
    {
        public tblReceiptTextTableAdapter() : base("tblReceiptText", "SELECT [service_type], [lang], [merc], [loc], [reg], [term], [card_no], [auth], [total], [inv_no], [welberio_no], [cust_copy], [merch_copy], [sale], [refund], [void_text], [tip], [approved], [swipe_msg], [chip_msg], [retain], [preauth], [preauth_complete], [preauth_cancel], [future_1], [future_2], [future_3], [payl_no], [trace], [acct_sav], [acct_cheq], [acct_default], [entry_chip], [entry_swipe], [entry_tap], [entry_manual], [entry_not_present], [entry_other], [future_4], [EMV_aid], [EMV_tvr], [EMV_tsi], [duplicate], [exp_date], [card_type], [cust_name], [emv_aip], [emv_cmvr], [emv_atc], [emv_ps], [emv_upd], [emv_iad], [emv_iac], [emv_iacdn], [emv_iacdf], [emv_iacol], [signature], [future_5], [account], [trans_header], [emv_ttq], [emv_ctq], [void_purchase], [void_refund], [Demo], [sequence], [cashier], [future_6], [original_sale], [_ref], [tenderType_Credit], [tenderType_Debit], [future_7], [vipRedeemed], [vipBalance], [vipRewardEarned], [vipPretaxSale], [vipRewardsTitle], [tenderType_Cash], [batch], [declined], [cvd_response], [emv_tc], [emv_tcd], [future_8], [future_9], [future_10], [donation], [bankResponseCode] FROM [tblReceiptText]", new System.Collections.Generic.Dictionary<string, SqlDbType> { {"service_type", SqlDbType.NVarChar}, {"lang", SqlDbType.NVarChar}, {"merc", SqlDbType.NVarChar}, {"loc", SqlDbType.NVarChar}, {"reg", SqlDbType.NVarChar}, {"term", SqlDbType.NVarChar}, {"card_no", SqlDbType.NVarChar}, {"auth", SqlDbType.NVarChar}, {"total", SqlDbType.NVarChar}, {"inv_no", SqlDbType.NVarChar}, {"welberio_no", SqlDbType.NVarChar}, {"cust_copy", SqlDbType.NVarChar}, {"merch_copy", SqlDbType.NVarChar}, {"sale", SqlDbType.NVarChar}, {"refund", SqlDbType.NVarChar}, {"void_text", SqlDbType.NVarChar}, {"tip", SqlDbType.NVarChar}, {"approved", SqlDbType.NVarChar}, {"swipe_msg", SqlDbType.NVarChar}, {"chip_msg", SqlDbType.NVarChar}, {"retain", SqlDbType.NVarChar}, {"preauth", SqlDbType.NVarChar}, {"preauth_complete", SqlDbType.NVarChar}, {"preauth_cancel", SqlDbType.NVarChar}, {"future_1", SqlDbType.NVarChar}, {"future_2", SqlDbType.NVarChar}, {"future_3", SqlDbType.NVarChar}, {"payl_no", SqlDbType.NVarChar}, {"trace", SqlDbType.NVarChar}, {"acct_sav", SqlDbType.NVarChar}, {"acct_cheq", SqlDbType.NVarChar}, {"acct_default", SqlDbType.NVarChar}, {"entry_chip", SqlDbType.NVarChar}, {"entry_swipe", SqlDbType.NVarChar}, {"entry_tap", SqlDbType.NVarChar}, {"entry_manual", SqlDbType.NVarChar}, {"entry_not_present", SqlDbType.NVarChar}, {"entry_other", SqlDbType.NVarChar}, {"future_4", SqlDbType.NVarChar}, {"EMV_aid", SqlDbType.NVarChar}, {"EMV_tvr", SqlDbType.NVarChar}, {"EMV_tsi", SqlDbType.NVarChar}, {"duplicate", SqlDbType.NVarChar}, {"exp_date", SqlDbType.NVarChar}, {"card_type", SqlDbType.NVarChar}, {"cust_name", SqlDbType.NVarChar}, {"emv_aip", SqlDbType.NVarChar}, {"emv_cmvr", SqlDbType.NVarChar}, {"emv_atc", SqlDbType.NVarChar}, {"emv_ps", SqlDbType.NVarChar}, {"emv_upd", SqlDbType.NVarChar}, {"emv_iad", SqlDbType.NVarChar}, {"emv_iac", SqlDbType.NVarChar}, {"emv_iacdn", SqlDbType.NVarChar}, {"emv_iacdf", SqlDbType.NVarChar}, {"emv_iacol", SqlDbType.NVarChar}, {"signature", SqlDbType.NVarChar}, {"future_5", SqlDbType.NVarChar}, {"account", SqlDbType.NVarChar}, {"trans_header", SqlDbType.NVarChar}, {"emv_ttq", SqlDbType.NVarChar}, {"emv_ctq", SqlDbType.NVarChar}, {"void_purchase", SqlDbType.NVarChar}, {"void_refund", SqlDbType.NVarChar}, {"Demo", SqlDbType.NVarChar}, {"sequence", SqlDbType.NVarChar}, {"cashier", SqlDbType.NVarChar}, {"future_6", SqlDbType.NVarChar}, {"original_sale", SqlDbType.NVarChar}, {"_ref", SqlDbType.NVarChar}, {"tenderType_Credit", SqlDbType.NVarChar}, {"tenderType_Debit", SqlDbType.NVarChar}, {"future_7", SqlDbType.NVarChar}, {"vipRedeemed", SqlDbType.NVarChar}, {"vipBalance", SqlDbType.NVarChar}, {"vipRewardEarned", SqlDbType.NVarChar}, {"vipPretaxSale", SqlDbType.NVarChar}, {"vipRewardsTitle", SqlDbType.NVarChar}, {"tenderType_Cash", SqlDbType.NVarChar}, {"batch", SqlDbType.NVarChar}, {"declined", SqlDbType.NVarChar}, {"cvd_response", SqlDbType.NVarChar}, {"emv_tc", SqlDbType.NVarChar}, {"emv_tcd", SqlDbType.NVarChar}, {"future_8", SqlDbType.NVarChar}, {"future_9", SqlDbType.NVarChar}, {"future_10", SqlDbType.NVarChar}, {"donation", SqlDbType.NVarChar}, {"bankResponseCode", SqlDbType.NVarChar} }, new[] { "service_type", "lang" }, "") { }
        public virtual dtsOtherSettings.tblReceiptTextDataTable GetData() { dtsOtherSettings.tblReceiptTextDataTable dataTable = new dtsOtherSettings.tblReceiptTextDataTable(); FillBy(dataTable, SelectSql); return dataTable; }
        public virtual int Fill(dtsOtherSettings.tblReceiptTextDataTable dataTable, string service_type, string lang) { return FillBy(dataTable, "SELECT * FROM tblReceiptText WHERE service_type = @service_type AND lang = @lang", "@service_type", service_type, "@lang", lang); }
    }
    public partial class tblPayLToClientCardTypeTableAdapter : TypedTableAdapter
    {
        public tblPayLToClientCardTypeTableAdapter() : base("tblPayLToClientCardType", "SELECT [payl_card_code], [payl_card_desc], [client_card_code] FROM [tblPayLToClientCardType]", new System.Collections.Generic.Dictionary<string, SqlDbType> { {"payl_card_code", SqlDbType.NVarChar}, {"payl_card_desc", SqlDbType.NVarChar}, {"client_card_code", SqlDbType.NVarChar} }, new[] { "payl_card_code" }, "") { }
        public virtual int Fill(dtsOtherSettings.tblPayLToClientCardTypeDataTable dataTable) { return FillBy(dataTable, SelectSql); }
        public virtual dtsOtherSettings.tblPayLToClientCardTypeDataTable GetData() { dtsOtherSettings.tblPayLToClientCardTypeDataTable dataTable = new dtsOtherSettings.tblPayLToClientCardTypeDataTable(); FillBy(dataTable, SelectSql); return dataTable; }
        public virtual string GetClientCrdCodeFromPLCrdCode(string payl_card_code) { return (string)Scalar("SELECT client_card_code FROM tblPayLToClientCardType WHERE payl_card_code = @payl_card_code", "@payl_card_code", payl_card_code); }
        public virtual string GetClientCrdCodeFromPaylCardDesc(string payl_card_desc) { return (string)Scalar("SELECT client_card_code FROM tblPayLToClientCardType WHERE payl_card_desc = @payl_card_desc", "@payl_card_desc", payl_card_desc); }
        public virtual string GetCardNameFromPLCardCode(string payl_card_code) { return (string)Scalar("SELECT payl_card_desc FROM tblPayLToClientCardType WHERE payl_card_code = @payl_card_code", "@payl_card_code", payl_card_code); }
    }
    public partial class tblRetCodeTableAdapter : TypedTableAdapter
    {
        public tblRetCodeTableAdapter() : base("tblRetCode", "SELECT [ret_code], [lang], [ret_desc] FROM [tblRetCode]", new System.Collections.Generic.Dictionary<string, SqlDbType> { {"ret_code", SqlDbType.Int}, {"lang", SqlDbType.NVarChar}, {"ret_desc", SqlDbType.NVarChar} }, new[] { "ret_code", "lang" }, "") { }
        public virtual int Fill(dtsOtherSettings.tblRetCodeDataTable dataTable) { return FillBy(dataTable, SelectSql); }
        public virtual dtsOtherSettings.tblRetCodeDataTable GetData() { dtsOtherSettings.tblRetCodeDataTable dataTable = new dtsOtherSettings.tblRetCodeDataTable(); FillBy(dataTable, SelectSql); return dataTable; }
        public virtual object PayLinqRespDesc(int ret_code, string lang) { return (object)Scalar("SELECT ret_desc FROM tblRetCode WHERE ret_code = @ret_code AND lang = @lang", "@ret_code", ret_code, "@lang", lang); }
    }
    public partial class tblErrorLookupTableAdapter : TypedTableAdapter
    {
        public tblErrorLookupTableAdapter() : base("tblErrorLookup", "SELECT [provider_code], [provider_resp_code], [action_code], [payl_resp_code] FROM [tblErrorLookup]", new System.Collections.Generic.Dictionary<string, SqlDbType> { {"provider_code", SqlDbType.NVarChar}, {"provider_resp_code", SqlDbType.NVarChar}, {"action_code", SqlDbType.NVarChar}, {"payl_resp_code", SqlDbType.Int} }, new[] { "provider_code", "provider_resp_code", "action_code" }, "") { }
        public virtual int Fill(dtsOtherSettings.tblErrorLookupDataTable dataTable) { return FillBy(dataTable, SelectSql); }
        public virtual dtsOtherSettings.tblErrorLookupDataTable GetData() { dtsOtherSettings.tblErrorLookupDataTable dataTable = new dtsOtherSettings.tblErrorLookupDataTable(); FillBy(dataTable, SelectSql); return dataTable; }
        public virtual object PLRespCodeFromProviderCodeAndAction(string provider_code, string provider_resp_code, string action_code) { return (object)Scalar("SELECT payl_resp_code FROM tblErrorLookup WHERE provider_code = @provider_code AND provider_resp_code = @provider_resp_code AND action_code = @action_code", "@provider_code", provider_code, "@provider_resp_code", provider_resp_code, "@action_code", action_code); }
    }
}
