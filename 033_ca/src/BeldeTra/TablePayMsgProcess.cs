using System;
using System.Data.SqlClient;
using System.Threading;

namespace BeldeTra
{
    /// <summary>
    /// Legacy table payment (request type 30): a card transaction sent to the processor of the
    /// TablePay provider (TCPClientReq sets the provider), processed as ProcessMsgRequest("TABLEPAY");
    /// it also builds the receipts of a reposted TablePay transaction. The table-pay host's own
    /// actions: 60 stores a check of the POS in tblTablePurchase, 61 claims the table's stored checks
    /// for the terminal and charges them (SendTerminalAmountThread), 15 takes a cash payment at the terminal.
    /// </summary>
    internal class TablePayMsgProcess : CrDbMsgProcess
    {
        public TablePayMsgProcess(dtsRequestRespone.tblRequestDataTable dtRequest, dtsRequestRespone.tblResponseDataTable dtResponse)
            : base(dtRequest, dtResponse)
        {
        }

        protected internal override void ProcessMsgRequest(string strServiceType = "CRDB")
        {
            dtsRequestRespone.tblRequestRow request = RequestData[0];
            if (!GlobalParams.Platforms.ContainsKey(request.provider ?? string.Empty))
            {
                // No TablePay platform: answered as the card process answers an unknown provider.
                base.ProcessMsgRequest(strServiceType);
                return;
            }
            switch (request.action_type)
            {
                case "60":
                    using (dtsTablePayTableAdapters.tblTablePurchaseTableAdapter adapter = new dtsTablePayTableAdapters.tblTablePurchaseTableAdapter())
                    {
                        adapter.Connection = DBServer.DBCnn;
                        // Stored as strings (an empty tag too): the charge finds the row again by cashier, table and check.
                        string cashier = request.cashier ?? string.Empty, table = request.table_no ?? string.Empty, receipt = Convert.ToString(request["receipt_no"]);
                        if (adapter.Update_UpdateBalanceAfterProcess(request.amount, cashier, table, receipt) == 0)
                        {
                            dtsTablePay.tblTablePurchaseDataTable checks = new dtsTablePay.tblTablePurchaseDataTable();
                            dtsTablePay.tblTablePurchaseRow check = checks.NewtblTablePurchaseRow();
                            check.gprs_id = request.gprs_id;
                            check.cashier_no = cashier;
                            check.table_no = table;
                            check.receipt_no = receipt;
                            check.CheckLabel = Convert.ToString(request["CheckLabel"]);
                            check.balance = request.amount;
                            checks.AddtblTablePurchaseRow(check);
                            adapter.Update(checks);
                        }
                    }
                    ResponseData[0].resp_code = ((int)RESP_CODE.NORMAL).ToString();
                    break;
                case "61":
                    DBServer.ExecuteNonQuery("UPDATE tblTablePurchase SET terminal_no = @terminal_no WHERE terminal_no IS NULL AND table_no = @table_no",
                        new[] { new SqlParameter("@terminal_no", (object)request.terminal_no ?? DBNull.Value), new SqlParameter("@table_no", (object)request.table_no ?? DBNull.Value) });
                    new Thread(new SendTerminalAmountThread(request.terminal_no, request.table_no, Convert.ToString(request["receipt_no"]), request.cashier).ProcessTableTerminalPayment).Start();
                    ResponseData[0].resp_code = ((int)RESP_CODE.NORMAL).ToString();
                    break;
                case "15":
                    string payment = string.Empty;
                    if (new SendTerminalAmountThread(request.terminal_no).CashPayment(request, ref payment))
                    {
                        ResponseData[0].resp_code = ((int)RESP_CODE.NORMAL).ToString();
                        ResponseData[0].processed_amt = payment;
                        ResponseData[0].card_code = "CASH";
                    }
                    break;
                default:
                    base.ProcessMsgRequest(strServiceType);
                    break;
            }
        }
    }
}
