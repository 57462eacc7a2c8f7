/*
 * Translates one cloud table-pay JSON request into TablePayRequest calls against the base
 * TablePayProcessorListener and builds the JSON reply. Every request first runs a query for the
 * given server, table and check. Only if that returns code 0 does the Action (GETTABLES, GETTABLE
 * or APPLYPAYMENT, compared case-insensitively) decide which response to build; any other code is
 * mapped to a status and description on an error GetTablesResponse. APPLYPAYMENT posts a payment
 * and, if that succeeds, queries again to report the balance left. The HTTP, TCP and
 * result-conversion overrides throw NotImplementedException.
 */
using System;
using Move5000;

using ca.renvolia.TablePay;

namespace ca.renvolia.paymentprocessors.Fendazo
{
    internal class FendazoTablePayController : TablePayProcessorListener
    {
        /// <summary>
        /// Maps the cloud's card names, compared case-insensitively, onto the names the POS payment
        /// record uses, e.g. "mcrd" becomes "M/C" and "Interac" becomes "DEBIT".
        /// </summary>
        internal string ParseCardType(string cardCode)
        {
            switch (cardCode.ToUpper())
            {
                case "AMEX":
                    return "AMEX";
                case "DSCVR":
                case "DISCOVER":
                    return "DISCOVER";
                case "VISA":
                    return "VISA";
                case "MCRD":
                case "MASTERCARD":
                    return "M/C";
                case "JCB":
                    return "JCB";
                case "INTERAC":
                case "BANK":
                case "DEBIT":
                    return "DEBIT";
                case "CASH":
                    return "CASH";
                case "GIFTCARD":
                case "GIFT":
                    return "GIFT";
                default:
                    // IndexOf > 0 excludes a match at the first character: "PREGC" gives GIFT, but
                    // "GCARD" gives UNKNOWN.
                    if (cardCode.StartsWith("GIFT", StringComparison.InvariantCultureIgnoreCase) || cardCode.IndexOf("GC", StringComparison.InvariantCultureIgnoreCase) > 0)
                    {
                        return "GIFT";
                    }
                    return "UNKNOWN";
            }
        }
        /// <summary>
        /// Takes the raw JSON of one request. Blank input returns an empty string, and an Action
        /// outside the three handled ones also leaves the reply empty.
        /// </summary>
        internal string ProcessFendazoRequest(string request, string ipAddress = "")
        {
            if (String.IsNullOrWhiteSpace(request))
            {
                return string.Empty;
            }

            FendazoTablePayRequest apiRequest = new FendazoTablePayRequest(request);
            
            string jsonResponse = string.Empty;

            // This query runs for every action, including APPLYPAYMENT. Its result both gates the
            // action and supplies the tables that GETTABLES and GETTABLE read.
            TablePayRequest tablePayRequest = new TablePayRequest();
            tablePayRequest.RequestType = RequestTypes.query;
            // The query takes Server, while the payment request below and the "No Tables" message
            // use ServerId.
            tablePayRequest.Server = apiRequest.Server;
            tablePayRequest.Table = apiRequest.TableId;
            tablePayRequest.Check = apiRequest.CheckId;
            tablePayRequest.TerminalIPAddress = ipAddress;
            tablePayRequest.TerminalSerialNumber = apiRequest.TerminalId;

            TablePayResponse response = base.ProcessRequest(tablePayRequest);
            
            // 0 means the query succeeded; every other code goes to the error mapping at the end.
            if (response.responseCode == 0)
            {
                switch (apiRequest.Action.ToUpper())
                {
                    case "GETTABLES":
                        GetTablesResponse getTablesResponse = new GetTablesResponse();
                        // The terminal, merchant, request and session values are copied back so
                        // the cloud can match the reply to its request.
                        getTablesResponse.TerminalId = apiRequest.TerminalId;
                        getTablesResponse.MerchantId = apiRequest.MerchantId;
                        getTablesResponse.RequestId = apiRequest.RequestId;
                        getTablesResponse.ResponseTimestamp = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
                        getTablesResponse.Session = apiRequest.Session;
                        if (response.tables.Count > 0)
                        {
                            getTablesResponse.Status = "200";
                            getTablesResponse.StatusDesc = "OK";
                            // Tables are flattened: each check becomes its own entry in the Tables
                            // list.
                            foreach (var table in response.tables)
                            {
                                foreach (var check in table.checks)
                                {
                                    // Checks with a negative balance are left out.
                                    if (check.balance >= 0)
                                    {
                                        // Id and name are both "table-check", e.g. table 12 check
                                        // 3 gives "12-3"; remaining and total are both set to the
                                        // check's balance.
                                        string checkId = String.Format("{0}-{1}", table.tableNumber, check.number);
                                        string checkName = String.Format("{0}-{1}", table.tableNumber, check.number);
                                        GetTablesResponse.Table newTable = new GetTablesResponse.Table();
                                        newTable.TableId = checkId;
                                        newTable.TableName = checkName;
                                        newTable.TableRemainingAmount = check.balance;
                                        newTable.TableTotalAmount = check.balance;
                                        getTablesResponse.Tables.Add(newTable);
                                    }
                                }
                            }
                        }
                        else
                        {
                            // Return Error
                            if (response.responseCode == ResultCodes.ERROR_COMMUNICATION)
                            {
                                getTablesResponse.Status = "600";
                                getTablesResponse.StatusDesc = "Cannot Communicate with POS";
                            }
                            else
                            {
                                getTablesResponse.Status = "615";
                                // The message names the ServerId from the request.
                                getTablesResponse.StatusDesc = String.Format("No Tables for Server {0}", apiRequest.ServerId);
                            }
                        }
                        jsonResponse = getTablesResponse.JSONData;
                        break;
                    case "GETTABLE":
                        GetTableResponse getTableResponse = new GetTableResponse();
                        getTableResponse.TerminalId = apiRequest.TerminalId;
                        getTableResponse.MerchantId = apiRequest.MerchantId;
                        getTableResponse.RequestId = apiRequest.RequestId;
                        getTableResponse.ResponseTimestamp = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
                        getTableResponse.Session = apiRequest.Session;
                        // Table and status are only filled when the query returns exactly one
                        // table; otherwise no table or status fields are set here.
                        if (response.tables.Count == 1)
                        {
                            getTableResponse.Table.TableId = response.tables[0].tableNumber;
                            getTableResponse.Table.TableName = response.tables[0].tableNumber;
                            // tableTotal is a string: thousands separators are removed, the value
                            // is parsed, rounded to a whole number by the F0 format and converted,
                            // e.g. "1,234.56" becomes 1235.
                            getTableResponse.Table.TableTotalAmount = Convert.ToInt32(double.Parse(response.tables[0].tableTotal.Replace(",", String.Empty)).ToString("F0"));
                            getTableResponse.Table.SplitMethod = 1;
                            if (response.tables[0].checks.Count > 0)
                            {
                                getTableResponse.Status = "200";
                                getTableResponse.StatusDesc = "OK";
                                foreach (var check in response.tables[0].checks)
                                {
                                    // Each check with a non-negative balance overwrites
                                    // MasterCheck, so it ends up describing the last such check,
                                    // while TableRemainingAmount adds up all their balances.
                                    if (check.balance >= 0)
                                    {
                                        getTableResponse.Table.MasterCheck.CheckId = check.number;
                                        getTableResponse.Table.MasterCheck.CheckName = !String.IsNullOrWhiteSpace(check.label) ? check.label : check.number.ToString();
                                        getTableResponse.Table.MasterCheck.Gratuity = check.tipAmount;
                                        // Pre-tax is the check amount minus its tax, e.g. 5000 -
                                        // 650 = 4350, in whatever unit the POS reports.
                                        getTableResponse.Table.MasterCheck.PreTaxAmount = check.amount - check.taxAmount;
                                        getTableResponse.Table.MasterCheck.RemainingAmount = check.balance;
                                        getTableResponse.Table.MasterCheck.TotalAmount = check.amount;
                                        getTableResponse.Table.TableRemainingAmount += check.balance;
                                    }
                                }
                            }
                            else
                            {
                                getTableResponse.Status = "616";
                                getTableResponse.StatusDesc = String.Format("No Checks for Table {0}", apiRequest.TableId);
                            }
                        }
                        jsonResponse = getTableResponse.JSONData;
                        break;
                    case "APPLYPAYMENT":
                        TablePayRequest applyPaymentRequest = new TablePayRequest();
                        // A second request to the POS, this time posting the payment against the
                        // check named in the cloud request.
                        applyPaymentRequest.RequestType = RequestTypes.postPayment;
                        applyPaymentRequest.Check = apiRequest.CheckId;
                        applyPaymentRequest.Server = apiRequest.ServerId;
                        applyPaymentRequest.Table = apiRequest.Check.TableId;
                        applyPaymentRequest.TerminalIPAddress = ipAddress;
                        applyPaymentRequest.TerminalSerialNumber = apiRequest.TerminalId;
                        // The posting date and time come from this machine's clock, not from the
                        // payment; "hh:mm tt" is 12-hour time with AM/PM.
                        applyPaymentRequest.PaymentResponse.TransDate = DateTime.Now.ToString("MM/dd/yyyy");
                        applyPaymentRequest.PaymentResponse.TransTime = DateTime.Now.ToString("hh:mm tt");
                        if (apiRequest.Payment.TenderType.Equals("CASH", StringComparison.InvariantCultureIgnoreCase))
                        {
                            // Cash has no card authorisation, so a number from 1000 to 999998 is
                            // drawn and zero-padded to six digits, e.g. 4821 becomes "004821".
                            applyPaymentRequest.PaymentResponse.AuthCode = new Random(Guid.NewGuid().GetHashCode()).Next(1000,999999).ToString().PadLeft(6, '0');
                            applyPaymentRequest.PaymentResponse.CardType = "CASH";
                            applyPaymentRequest.PaymentResponse.HostCardType = "CASH";
                        }
                        else
                        {
                            // Card tenders keep the host's authorisation number. CardType is
                            // normalised through ParseCardType, while HostCardType keeps the raw
                            // name except that any GIFT-prefixed name collapses to "GIFT".
                            applyPaymentRequest.PaymentResponse.AuthCode = apiRequest.Payment.Card.AuthNumber;
                            applyPaymentRequest.PaymentResponse.CardType = ParseCardType(apiRequest.Payment.Card.CardType);
                            applyPaymentRequest.PaymentResponse.HostCardType = apiRequest.Payment.Card.CardType;
                            if (applyPaymentRequest.PaymentResponse.HostCardType.StartsWith("GIFT", StringComparison.InvariantCultureIgnoreCase))
                            {
                                applyPaymentRequest.PaymentResponse.HostCardType = "GIFT";
                            }
                        }
                        
                        applyPaymentRequest.PaymentResponse.MerchantID = apiRequest.MerchantId;
                        // Left-padded with '*' to 16 characters, e.g. "4242" becomes twelve
                        // asterisks followed by 4242. These card fields are read for cash tenders
                        // too, so the request's Card object must be present in both cases.
                        applyPaymentRequest.PaymentResponse.CardNumber = apiRequest.Payment.Card.LastDigits.PadLeft(16, '*');
                        applyPaymentRequest.PaymentResponse.TermRefNo = apiRequest.Payment.Card.ReferenceNumber;
                       
                        // Amounts are passed to the POS as strings using each value's default
                        // ToString.
                        applyPaymentRequest.PaymentResponse.ApprovedAmount = apiRequest.Payment.PaidAmount.ToString();
                        applyPaymentRequest.PaymentResponse.Tip = apiRequest.Payment.TipAmount.ToString();
                        applyPaymentRequest.PaymentResponse.CashBack = apiRequest.Payment.CashBack.ToString();
                        applyPaymentRequest.PaymentResponse.Surcharge = apiRequest.Payment.Surcharge.ToString();
                        // The cloud's CheckId doubles as the invoice number on the posted payment.
                        applyPaymentRequest.PaymentResponse.InvoiceNo = apiRequest.CheckId;
                       
                        TablePayResponse applyPaymentResponse = base.ProcessRequest(applyPaymentRequest);
                        ApplyPaymentResponse applyResponse = new ApplyPaymentResponse();
                        applyResponse.TerminalId = apiRequest.TerminalId;
                        applyResponse.MerchantId = apiRequest.MerchantId;
                        applyResponse.RequestId = apiRequest.RequestId;
                        applyResponse.Session = apiRequest.Session;
                        applyResponse.ResponseTimestamp = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
                        applyResponse.Table.TableId = apiRequest.Check.TableId;
                        applyResponse.Check.CheckId = apiRequest.Check.CheckId;
                        applyResponse.Check.CheckName = apiRequest.CheckId;
                        if(applyPaymentResponse.success)
                        {
                            applyResponse.Status = "200";
                            applyResponse.StatusDesc = "Payment Posted to POS";
                            // After a successful post the check is queried again so the reply
                            // carries the balance left on it.
                            TablePayRequest queryRequest = new TablePayRequest();
                            queryRequest.RequestType = RequestTypes.query;
                            queryRequest.Check = applyPaymentRequest.Check;
                            queryRequest.Table = applyPaymentRequest.Table;
                            queryRequest.Server = applyPaymentRequest.Server;
                            queryRequest.TerminalSerialNumber = applyPaymentRequest.TerminalSerialNumber;
                            TablePayResponse queryResponse2 = base.ProcessRequest(queryRequest);
                            if (queryResponse2.hasTables && queryResponse2.tables[0].checks.Count > 0)
                            {
                                // All four amounts are set to the first check's new balance.
                                applyResponse.Check.RemainingAmount = queryResponse2.tables[0].checks[0].balance;
                                applyResponse.Check.TotalAmount = queryResponse2.tables[0].checks[0].balance;
                                applyResponse.Table.TableRemainingAmount = queryResponse2.tables[0].checks[0].balance;
                                applyResponse.Table.TableTotalAmount = queryResponse2.tables[0].checks[0].balance;
                            }
                            else
                            {
                                // With no tables or checks in the second query, the remaining
                                // amounts are reported as 0, and the totals fall back to the first
                                // check's amount from the initial query, floored at 0.
                                applyResponse.Check.RemainingAmount = 0;
                                applyResponse.Check.TotalAmount = response.tables[0].checks[0].amount>0?response.tables[0].checks[0].amount:0;
                                applyResponse.Table.TableRemainingAmount = 0;
                                applyResponse.Table.TableTotalAmount = response.tables[0].checks[0].amount > 0 ? response.tables[0].checks[0].amount : 0;
                            }
                        }
                        else
                        {
                            // A failed post returns only the status; the amount fields keep
                            // whatever ApplyPaymentResponse starts with.
                            applyResponse.Status = "600";
                            applyResponse.StatusDesc = "Failed to Post Transaction to POS";
                        }
                        jsonResponse = applyResponse.JSONData;
                        break;
                    default:
                        break;
                }
            }
            else
            {
                // Errors from the initial query are always reported in a GetTablesResponse shape,
                // whatever the action.
                GetTablesResponse errorResponse = new GetTablesResponse();
                errorResponse.TerminalId = apiRequest.TerminalId;
                errorResponse.MerchantId = apiRequest.MerchantId;
                errorResponse.RequestId = apiRequest.RequestId;
                errorResponse.ResponseTimestamp = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
                errorResponse.Session = apiRequest.Session;
                // Several codes share a status: 600 covers communication, locking, formatting,
                // cancelled, failed and unknown errors; 614 is only server-not-found; 616 covers a
                // check not found or not assigned; 615 covers the closed-check, no-open-checks and
                // table cases.
                switch (response.responseCode)
                {
                    case ResultCodes.ERROR_CHECKNOTFOUND:
                        errorResponse.Status = "616";
                        errorResponse.StatusDesc = "Check Not Found";
                        break;
                    case ResultCodes.ERROR_CHECKSETTLED:
                        errorResponse.Status = "615";
                        errorResponse.StatusDesc = "Check Closed";
                        break;
                    case ResultCodes.ERROR_CHECKNOTASSIGNEDTOSERVER:
                        errorResponse.Status = "616";
                        errorResponse.StatusDesc = "Check Not Assigned to You";
                        break;
                    // A locked check is reported to the cloud as a POS communication error.
                    case ResultCodes.ERROR_CHECKLOCKED:
                        errorResponse.Status = "600";
                        errorResponse.StatusDesc = "POS Communication Error";
                        break;
                    case ResultCodes.ERROR_COMMUNICATION:
                        errorResponse.Status = "600";
                        errorResponse.StatusDesc = "POS Communication Error";
                        break;
                    case ResultCodes.ERROR_FORMATTING:
                        errorResponse.Status = "600";
                        errorResponse.StatusDesc = "Internal Error (MESSGE FORMATTING)";
                        break;
                    case ResultCodes.ERROR_SERVERNOTFOUND:
                        errorResponse.Status = "614";
                        errorResponse.StatusDesc = "Server Not Found";
                        break;
                    case ResultCodes.ERROR_NOCHECKSFORSERVER:
                        errorResponse.Status = "615";
                        errorResponse.StatusDesc = "No Open Tables/Checks";
                        break;
                    case ResultCodes.ERROR_NOTABLESFORSERVER:
                        errorResponse.Status = "615";
                        errorResponse.StatusDesc = "No Open Tables/Checks";
                        break;
                    case ResultCodes.ERROR_TABLENOTASSIGNEDTOSERVER:
                        errorResponse.Status = "615";
                        errorResponse.StatusDesc = "Table Not Assigned to You";
                        break;
                    case ResultCodes.ERROR_TABLENOTFOUND:
                        errorResponse.Status = "615";
                        errorResponse.StatusDesc = "Table Not Found";
                        break;
                    case ResultCodes.ERROR_NOCHECKSFORTABLE:
                        errorResponse.Status = "615";
                        errorResponse.StatusDesc = "No Open Tables/Checks";
                        break;
                    case ResultCodes.ERROR_TRANSACTIONCANCELLED:
                        errorResponse.Status = "600";
                        errorResponse.StatusDesc = "Transaction Cancelled";
                        break;
                    case ResultCodes.ERROR_TRANSACTIONFAILED:
                        errorResponse.Status = "600";
                        errorResponse.StatusDesc = "Transaction Failed";
                        break;
                    case ResultCodes.ERROR_UNSPECIFIED:
                        errorResponse.Status = "600";
                        errorResponse.StatusDesc = "Unknown Error Encountered";
                        break;
                    // Any code not listed gets the same reply as ERROR_UNSPECIFIED.
                    default:
                        errorResponse.Status = "600";
                        errorResponse.StatusDesc = "Unknown Error Encountered";
                        break;
                }
                jsonResponse = errorResponse.JSONData;
            }
            return jsonResponse;
        }

        /// <summary>
        /// The HTTP, TCP and result-conversion entry points of the base listener are not supported
        /// by this controller and throw.
        /// </summary>
        internal override void ProcessHttpRequest(System.Net.HttpListenerContext connection)
        {
            throw new NotImplementedException();
        }

        internal override void ProcessTcpRequest(System.Net.Sockets.TcpClient connection)
        {
            throw new NotImplementedException();
        }

        internal override object ProcessTablePayResult(TablePayResponse response, object processorMessage)
        {
            throw new NotImplementedException();
        }

        internal override bool SendTablePayHttpResponseToTerminal(object response, System.Net.HttpListenerContext connection)
        {
            throw new NotImplementedException();
        }
    }
   
}
