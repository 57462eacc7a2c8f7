using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Threading;
using BeldeTra;
using PayLinq.Tests;
using Xunit;

// The console's reprint test (DorneMex.Tests) begins its sale here too.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("DorneMex.Tests")]

namespace BeldeTra.Tests
{
    /// <summary>
    /// Runs a POS message the way TCPClientReq.ProcessMessage runs it (parse, PayLinq id, request record,
    /// processing, response and receipt records) but begins behind the licence check: the processing step is
    /// the body of ProcessRequest_CreditDebit / _GiftCard / _Loyalty after their licence test. The processor is
    /// the real program the service launches; the terminal the stand-in.
    /// </summary>
    internal sealed class Driven
    {
        public TCPClientReq Client = new TCPClientReq();
        public string Reply;
        public CrDbMsgProcess CrDb;
        public dtsRequestRespone.tblRequestRow Request => Client.m_Request[0];
        public dtsRequestRespone.tblResponseRow Response => Client.m_Response[0];
        public string Tag(string tag) => Driver.Tag(Reply, tag);
    }

    internal static class Driver
    {
        const BindingFlags Private = BindingFlags.Instance | BindingFlags.NonPublic;

        internal static object Call(TCPClientReq client, string method, params object[] args)
        {
            return typeof(TCPClientReq).GetMethod(method, Private).Invoke(client, args);
        }

        static T Field<T>(TCPClientReq client, string field)
        {
            return (T)typeof(TCPClientReq).GetField(field, Private).GetValue(client);
        }

        public static string Tag(string reply, string tag)
        {
            Match m = Regex.Match(reply ?? "", "<" + tag + ">(.*?)</" + tag + ">", RegexOptions.Singleline);
            return m.Success ? m.Groups[1].Value : null;
        }

        public static string Trans(string requestType, string actionType, string extra, int transNo)
        {
            string id = extra.Contains("<REQ_TRANS_ID>") ? "" : "<REQ_TRANS_ID>" + transNo + "</REQ_TRANS_ID>";
            return "<TRANS><REQUEST_TYPE>" + requestType + "</REQUEST_TYPE><ACTION_TYPE>" + actionType + "</ACTION_TYPE><LOCATION>1</LOCATION><REGISTER>1</REGISTER>" + id + extra + "</TRANS>";
        }

        static int transNo = (int)(DateTime.Now.Ticks / 10000000 % 100000) * 100;
        public static int NextTransNo() => Interlocked.Increment(ref transNo);

        /// <summary>A credit/debit request (request type 00, 15, 16, 17) behind the DBCR check.</summary>
        public static Driven CreditDebit(string actionType, string extra = "", string requestType = "00", System.Net.Sockets.TcpClient posConnection = null)
        {
            Driven d = Begin(Trans(requestType, actionType, extra, NextTransNo()));
            if (posConnection != null) d.Client.TPCClient = posConnection;
            // ProcessRequest_CreditDebit after its checks
            d.Request.provider = GlobalParams.DefaultCRDBProvider;
            d.CrDb = GlobalParams.DefaultCRDBProvider.ToUpper() == "PCCHARGE" ? new CrDbMsgProcess_NonTerminal(d.Client.m_Request, d.Client.m_Response) : new CrDbMsgProcess(d.Client.m_Request, d.Client.m_Response);
            d.CrDb.ProcessCom = new ProcessorComm();
            d.CrDb.RemoteClient = d.Client;
            d.CrDb.SubSystemMsgProcessingEvent += d.Client.SubSystemMsgProcessingEvent;
            d.CrDb.ProcessMsgRequest("CRDB");
            Call(d.Client, "PostTransactionToDalnetoTrans", d.CrDb.ProcessorResponse, "");
            return End(d);
        }

        /// <summary>A gift card (10) or loyalty (20) request behind the Gift/Loyalty check.</summary>
        public static Driven GiftLoyal(string requestType, string actionType, string extra)
        {
            Driven d = Begin(Trans(requestType, actionType, extra, NextTransNo()));
            // ProcessRequest_Loyalty after its licence test
            if (requestType == "20" && actionType != "30" && (string.IsNullOrEmpty(d.Request.card_no) || string.IsNullOrEmpty(d.Request.provider)))
            {
                d.Response.resp_code = ((int)RESP_CODE.LOY_INVALID).ToString();
                return End(d);
            }
            GiftLoyalMsgProcess proc = new GiftLoyalMsgProcess(d.Client.m_Request, d.Client.m_Response);
            proc.ProcessCom = new ProcessorComm();
            proc.ProcessMsgRequest(d.Request.provider, requestType == "20" ? "LOYALTY" : "GIFT");
            return End(d);
        }

        static Driven Begin(string message)
        {
            Driven d = new Driven();
            Call(d.Client, "InitDBLog");
            Assert.True((bool)Call(d.Client, "ParseRequestMsg", message, false), "the request parses");
            d.Request.payl_trans_id = TCPClientReq.PAYLinqTransID();
            d.Response.payl_trans_id = d.Request.payl_trans_id;
            d.Response.register = d.Request.register;
            if (GlobalParams.RequireTransNo(d.Request.request_type, d.Request.action_type))
            {
                d.Request.trans_no = int.Parse(d.Request.req_trans_id);
                d.Response.trans_no = d.Request.trans_no;
            }
            Field<dtsRequestResponeTableAdapters.tblRequestTableAdapter>(d.Client, "m_daReq").Update(d.Client.m_Request);
            Call(d.Client, "SaveFailResponseToDB", true);
            return d;
        }

        static Driven End(Driven d)
        {
            if (string.IsNullOrEmpty(d.Response.resp_msg)) d.Response.resp_msg = Messaging.ResolveRespCodeToMsg(d.Response.resp_code);
            d.Response.request_type = d.Request.request_type;
            d.Response.action_type = d.Request.action_type;
            d.Response.req_trans_id = d.Request.req_trans_id;
            d.Response.location = d.Request.location;
            d.Response.cashier = d.Request.cashier;
            d.Response.provider = d.Request.provider;
            if (d.Response.resp_code == "0")
            {
                d.Response.isPartialApproval = d.Response.processed_amt != Convert.ToString(d.Request.amount);
                Field<dtsRequestResponeTableAdapters.tblResponseTableAdapter>(d.Client, "m_daResp").Update(d.Client.m_Response);
                Call(d.Client, "DeleteFailResponse");
            }
            else
            {
                Call(d.Client, "SaveFailResponseToDB", false);
            }
            Call(d.Client, "SaveTransReceipt");
            d.Reply = Messaging.SerializeResponseMsg(d.Client.m_Response);
            return d;
        }
    }

    /// <summary>A stand-in program from the test folder, run with mono on a free port of this machine.</summary>
    public sealed class StandInProcess : IDisposable
    {
        readonly Process process;
        public readonly int Port = ProcessorProcess.FreePort();

        public StandInProcess(string exe, Func<int, string> arguments)
        {
            process = ProcessorProcess.Start(exe + ".exe", arguments(Port), Port, output: line => { });
        }

        public void Dispose() => ProcessorProcess.Stop(process);
    }
}
