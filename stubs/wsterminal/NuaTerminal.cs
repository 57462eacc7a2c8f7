// Stand-in for the NUA-style WebSocket terminal that processor 022 (IngenicoNUA) drives at ws://<host>:<port>/.
// In:  {"request":{"header":{"flow_id":"n","endpoint":"/NAR/v1/transaction"},
//       "resource":{"txn_type":"sale|refund|void|settlement","amount":{"transaction_amount":{"value":cents,"currency":124}},
//                   "ref_num":"<void: reference of the original>","invoice":"..","print_receipt":true}}}
// Out: {"response":{"header":..,"resource":{"status":"ok"}}} (accepted) or {"response":{..,"resource":{"status":"error","error_info":{..}}}}
//      (refused: bad message 2, unknown txn_type 3, sale/refund without amount 35); then, when print_receipt is true, an
//      event_type "print_receipt" event; then one final event: event_type "completed" (status/txn_status, host_approval_code,
//      ref_num, amount.final_amt, card data) or event_type "error" with error_info (8 cancelled, 38 input timeout, 26 no such
//      transaction to void). Cent rules: see Program.cs.
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace WsTerminal
{
    internal class NuaTerminal
    {
        private const string Endpoint = "/NAR/v1/transaction";
        private const string TerminalId = "NUA00001";
        private const string MerchantId = "000000000221";
        private readonly Journal _journal = new Journal();

        public void Serve(WsConnection conn)
        {
            conn.ServeRequests("NUA", request => Handle(conn, request));
        }

        private void Handle(WsConnection conn, JObject request)
        {
            var header = request?["header"] as JObject;
            var resource = request?["resource"] as JObject;
            if (header == null || resource == null || (string)header["endpoint"] != Endpoint)
            {
                Send(conn, Response(header, RequestError("2", "Invalid message format")));
                return;
            }

            string txnType = (string)resource["txn_type"];
            long amount = (long?)resource.SelectToken("amount.transaction_amount.value") ?? 0;
            int currency = (int?)resource.SelectToken("amount.transaction_amount.currency") ?? 124;
            bool printReceipt = (bool?)resource["print_receipt"] ?? false;

            switch (txnType)
            {
                case "sale":
                case "refund":
                    if (amount <= 0)
                    {
                        Send(conn, Response(header, RequestError("35", "Invalid amount")));
                        return;
                    }
                    Send(conn, Response(header, new JObject { ["status"] = "ok" }));
                    // The outcome rests only on the amount's last two digits: 52 sends a cancel
                    // error event, 53 an input-timeout error event, 51 a host decline with a final
                    // amount of 0 and no journal entry, and any other value an approval that is
                    // journaled with a new reference and authorization code. A real terminal gets
                    // its outcome from the card holder and the host instead.
                    switch (amount % 100)
                    {
                        case 52:
                            Send(conn, Event(header, ErrorEvent("8", "Cancelled by user")));
                            return;
                        case 53:
                            Send(conn, Event(header, ErrorEvent("38", "Timeout on user input")));
                            return;
                        case 51:
                            Complete(conn, header, printReceipt, Completed(txnType, "decline_by_host_or_card", "DECLINED", null, "05", "DECLINED", 0, currency, amount));
                            return;
                    }
                    var txn = new Txn { Type = txnType, Amount = amount, Ref = _journal.NextRef(), Auth = _journal.NewAuthCode() };
                    _journal.Add(txn);
                    Complete(conn, header, printReceipt, Completed(txnType, "approved", "APPROVED", txn, "00", "APPROVED", amount, currency, amount));
                    return;

                case "void":
                    Send(conn, Response(header, new JObject { ["status"] = "ok" }));
                    var original = _journal.FindVoidable((string)resource["ref_num"]);
                    if (original == null)
                    {
                        Send(conn, Event(header, ErrorEvent("26", "Transaction not found")));
                        return;
                    }
                    _journal.MarkVoided(original);
                    var voidTxn = new Txn { Type = "void", Amount = original.Amount, Ref = _journal.NextRef(), Auth = original.Auth };
                    Complete(conn, header, printReceipt, Completed(txnType, "approved", "APPROVED", voidTxn, "00", "APPROVED", original.Amount, currency, original.Amount));
                    return;

                case "settlement":
                    Send(conn, Response(header, new JObject { ["status"] = "ok" }));
                    var batch = _journal.Settle();
                    var settled = new JObject
                    {
                        ["event_type"] = "completed",
                        ["txn_type"] = txnType,
                        ["status"] = batch.Item1 == 0 ? "batch_empty" : "approved",
                        ["ref_num"] = batch.Item3.ToString("D6"),
                        ["invoice"] = (string)resource["invoice"],
                        ["term_id"] = TerminalId,
                        ["merchant_id"] = MerchantId,
                        ["host_response_text"] = "BATCH " + batch.Item3 + " CLOSED, " + batch.Item1 + " TXN",
                        ["amount"] = new JObject { ["final_amt"] = Money(batch.Item2, currency) },
                    };
                    Complete(conn, header, printReceipt, settled);
                    return;

                default:
                    Send(conn, Response(header, RequestError("3", "Transaction type not supported: " + txnType)));
                    return;
            }
        }

        private void Complete(WsConnection conn, JObject header, bool printReceipt, JObject completed)
        {
            if (printReceipt)
            {
                Send(conn, Event(header, new JObject { ["event_type"] = "print_receipt", ["status"] = "ok", ["receipt_type"] = "merchant" }));
            }
            Send(conn, Event(header, completed));
        }

        private static JObject Completed(string txnType, string status, string txnStatus, Txn txn, string hostCode, string hostText, long finalAmount, int currency, long requested)
        {
            // Every completed event here reports the same fixed card (VISA credit, inserted,
            // masked PAN ending 0119, one AID), whatever card is presented, unlike a real
            // terminal, which reports the card it read. Only the card verification method varies:
            // it is signature from 5000 cents up.
            var resource = new JObject
            {
                ["event_type"] = "completed",
                ["txn_type"] = txnType,
                ["status"] = status,
                ["txn_status"] = txnStatus,
                ["host_response_code"] = hostCode,
                ["host_response_text"] = hostText,
                ["term_id"] = TerminalId,
                ["merchant_id"] = MerchantId,
                ["transaction_time"] = System.DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss"),
                ["amount"] = new JObject { ["transaction_amount"] = Money(requested, currency), ["final_amt"] = Money(finalAmount, currency) },
                ["pan"] = "************0119",
                ["exp"] = "1230",
                ["entry_mode"] = "INSERT",
                ["cust_card_brand"] = "VISA",
                ["cust_card_type"] = "CREDIT",
                ["cvm_type"] = requested >= 5000 ? "SIGNATURE" : "NO_CVM",
                ["emv_aid"] = "A0000000031010",
                ["emv_tvr"] = txn != null ? "0000008000" : "0000048000",
            };
            if (txn != null)
            {
                resource["host_approval_code"] = txn.Auth;
                resource["ref_num"] = txn.Ref;
            }
            return resource;
        }

        private static JObject Money(long value, int currency)
        {
            return new JObject { ["value"] = value, ["currency"] = currency };
        }

        private static JObject RequestError(string code, string text)
        {
            return new JObject { ["status"] = "error", ["error_info"] = new JObject { ["code"] = code, ["text"] = text } };
        }

        private static JObject ErrorEvent(string code, string text)
        {
            return new JObject { ["event_type"] = "error", ["status"] = "error", ["error_info"] = new JObject { ["code"] = code, ["text"] = text } };
        }

        private static JObject Response(JObject header, JObject resource)
        {
            return new JObject { ["response"] = new JObject { ["header"] = header ?? new JObject(), ["resource"] = resource } };
        }

        private static JObject Event(JObject header, JObject resource)
        {
            return new JObject { ["event"] = new JObject { ["header"] = header, ["resource"] = resource } };
        }

        private static void Send(WsConnection conn, JObject message)
        {
            var text = message.ToString(Formatting.None);
            Program.Log("NUA -> " + text);
            conn.Send(text);
        }
    }
}
