// Stand-in for the TSI-style WebSocket terminal that processor 024 (TetraV2) drives at ws://<host>:<port>/tsi/v1/payment.
// In:  {"request":{"flow_id":"n","resource":{"type":"sale|refund|void|settlement|recall_last_transaction",
//       "amount":cents (sale/refund),"clerk_id":"..","tender_type":"ebt"?,"reference_no":"<void: original reference>"}}}
// Out: {"response":{"flow_id":"n","resource":{"status":"starting"}}} (accepted) or
//      {"response":{..,"resource":{"status":"error","error_info":{"code","facility":"WsTsi","text"}}}} (refused: bad message 2,
//      unknown type 3, sale/refund without amount 30, nothing to recall 5); then
//      {"event":{"flow_id":n,"resource":{"status":"completed","results":[{status, transaction_date yy/MM/dd, transaction_time,
//      total_amount, authorization_no, reference_no, batch_no, card{account_no, entry_mode{text}, type{text}}, emv{..}, ..}]}}},
//      which the processor answers with {"event_ack":{"flow_id":n,"resource":{"status":"ok"}}}.
// The last result is kept for recall_last_transaction. Cent rules (51-55): see Program.cs.
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;

namespace WsTerminal
{
    internal class TsiTerminal
    {
        private const string TerminalId = "TSI00001";
        private const string MerchantId = "000000000242";
        private readonly Journal _journal = new Journal();
        private readonly object _lock = new object();
        private JObject _lastResult;

        public void Serve(WsConnection conn)
        {
            conn.ServeRequests("TSI", request => Handle(conn, request));
        }

        private void Handle(WsConnection conn, JObject request)
        {
            var resource = request?["resource"] as JObject;
            string flowId = (string)request?["flow_id"];
            int flow;
            if (resource == null || !int.TryParse(flowId, out flow))
            {
                Send(conn, Refuse(flowId, "2", "Invalid message"));
                return;
            }

            string type = (string)resource["type"];
            int amount = (int?)resource["amount"] ?? 0;
            JObject result;
            switch (type)
            {
                case "sale":
                case "refund":
                    if (amount <= 0)
                    {
                        Send(conn, Refuse(flowId, "30", "Invalid amount"));
                        return;
                    }
                    Send(conn, Starting(flowId));
                    bool ebt = (string)resource["tender_type"] == "ebt";
                    switch (amount % 100)
                    {
                        case 51:
                            result = Result(type, "decline_by_host_or_card", null, 0, ebt);
                            result["host_response_code"] = "05";
                            result["host_response_text"] = "DECLINED";
                            break;
                        case 52:
                            result = Result(type, "cancelled_by_user", null, 0, ebt);
                            break;
                        case 53:
                            result = Result(type, "timeout_on_user_input", null, 0, ebt);
                            break;
                        case 55:
                            Program.Log("TSI rule 55: no answer to flow " + flowId);
                            return;
                        default:
                            var txn = new Txn { Type = type, Amount = amount, Ref = _journal.NextRef(), Auth = _journal.NewAuthCode() };
                            _journal.Add(txn);
                            result = Result(type, "approved", txn, amount, ebt);
                            break;
                    }
                    Remember(result);
                    if (amount % 100 == 54)
                    {
                        result = (JObject)result.DeepClone();
                        result["status"] = "function_not_completed";
                    }
                    break;

                case "void":
                    Send(conn, Starting(flowId));
                    var original = _journal.FindVoidable((string)resource["reference_no"]);
                    if (original == null)
                    {
                        result = Result(type, "transaction_record_not_found", null, 0, false);
                    }
                    else
                    {
                        _journal.MarkVoided(original);
                        result = Result(type, "approved", new Txn { Type = type, Amount = original.Amount, Ref = _journal.NextRef(), Auth = original.Auth }, original.Amount, false);
                    }
                    Remember(result);
                    break;

                case "settlement":
                    Send(conn, Starting(flowId));
                    var batch = _journal.Settle();
                    result = Result(type, batch.Item1 == 0 ? "batch_empty" : "approved", null, batch.Item2, false);
                    result["batch_no"] = batch.Item3.ToString();
                    result.Remove("card");
                    result.Remove("emv");
                    result.Remove("cvm_result");
                    break;

                case "recall_last_transaction":
                    lock (_lock) result = _lastResult;
                    if (result == null)
                    {
                        Send(conn, Refuse(flowId, "5", "No transaction to recall"));
                        return;
                    }
                    Send(conn, Starting(flowId));
                    break;

                default:
                    Send(conn, Refuse(flowId, "3", "Request type not supported: " + type));
                    return;
            }

            Send(conn, new JObject { ["event"] = new JObject { ["flow_id"] = flow, ["resource"] = new JObject { ["status"] = "completed", ["results"] = new JArray(result) } } });

            // The terminal keeps the result until the ECR acknowledges it with the same flow id.
            var ack = conn.Receive(5000);
            if (ack == null)
            {
                Program.Log("TSI: no event_ack for flow " + flowId);
                return;
            }
            Program.Log("TSI <- " + ack);
            JObject ackObj = WsConnection.Field(ack, "event_ack");
            if (ackObj == null)
            {
                Handle(conn, WsConnection.Field(ack, "request"));
            }
            else if ((int?)ackObj["flow_id"] != flow)
            {
                Program.Log("TSI: event_ack flow id " + ackObj["flow_id"] + " does not match " + flowId);
            }
        }

        private void Remember(JObject result)
        {
            lock (_lock) _lastResult = result;
        }

        private JObject Result(string type, string status, Txn txn, long total, bool ebt)
        {
            var now = DateTime.Now;
            var result = new JObject
            {
                ["type"] = type,
                ["status"] = status,
                ["transaction_date"] = now.ToString("yy'/'MM'/'dd"),
                ["transaction_time"] = now.ToString("HH:mm:ss"),
                ["total_amount"] = total.ToString(),
                ["batch_no"] = _journal.BatchNo.ToString(),
                ["terminal_id"] = TerminalId,
                ["merchant_id"] = MerchantId,
                ["host_response_code"] = txn != null ? "00" : "",
                ["host_response_text"] = txn != null ? "APPROVED" : status.Replace('_', ' ').ToUpper(),
                ["host_response_isocode"] = txn != null ? "00" : "",
                ["cvm_result"] = ebt ? "1" : (total >= 5000 ? "2" : "0"),
                ["customer_name"] = "",
                ["card"] = new JObject
                {
                    ["account_no"] = ebt ? "************4321" : "************0119",
                    ["entry_mode"] = new JObject { ["text"] = ebt ? "magnetic_strip" : "insert" },
                    ["type"] = new JObject { ["text"] = ebt ? "ebt_food_stamp" : "visa" },
                },
                ["emv"] = new JObject { ["aid"] = "A0000000031010", ["application_label"] = "VISA CREDIT", ["tsi"] = "E800", ["tvr"] = "0000008000" },
            };
            if (ebt) result.Remove("emv");
            if (txn != null)
            {
                result["authorization_no"] = txn.Auth;
                result["reference_no"] = txn.Ref;
            }
            return result;
        }

        private static JObject Starting(string flowId)
        {
            return new JObject { ["response"] = new JObject { ["flow_id"] = flowId, ["resource"] = new JObject { ["status"] = "starting" } } };
        }

        private static JObject Refuse(string flowId, string code, string text)
        {
            return new JObject
            {
                ["response"] = new JObject
                {
                    ["flow_id"] = flowId,
                    ["resource"] = new JObject { ["status"] = "error", ["error_info"] = new JObject { ["code"] = code, ["facility"] = "WsTsi", ["text"] = text } },
                },
            };
        }

        private static void Send(WsConnection conn, JObject message)
        {
            var text = message.ToString(Formatting.None);
            Program.Log("TSI -> " + text);
            conn.Send(text);
        }
    }
}
