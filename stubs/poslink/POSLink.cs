// Stand-in for the terminal vendor's POSLink .NET library, which processor 028 (PAXUSA) calls. Only the types and
// members that the processor uses are here, written from its calls. All of them are public and XML-serialisable,
// because the processor logs each request and response through XmlSerializer.
// The real library talks to a payment terminal. This one does the terminal's work itself, in Terminal.cs, and
// documents its rules there (a decline when the amount's cents are 51, and so on).
using System;
using System.IO;

namespace POSLink
{
    public enum ProcessTransResultCode
    {
        OK,
        ERROR,
    }

    public class ProcessTransResult
    {
        public ProcessTransResultCode Code { get; set; }
        public string Msg { get; set; }
    }

    /// <summary>Where the terminal is: CommType (the terminal's protocol type), DestIP and DestPort, TimeOut in ms.</summary>
    public class CommSetting
    {
        public string CommType { get; set; }
        public string DestIP { get; set; }
        public string DestPort { get; set; }
        public string TimeOut { get; set; }
    }

    /// <summary>
    /// A payment. Amount and TipAmt are in cents. TenderType is 1 credit, 2 debit or 9 EBT. TransType is 2 sale,
    /// 3 return, 4 void, 6 force or 10 adjust. OrigRefNum names the original of a void or adjust. ExtData is an XML
    /// fragment of options.
    /// </summary>
    public class PaymentRequest
    {
        public string Amount { get; set; }
        public string TipAmt { get; set; }
        public string ClerkID { get; set; }
        public string ECRRefNum { get; set; }
        public string OrigRefNum { get; set; }
        public int TenderType { get; set; }
        public int TransType { get; set; }
        public string ExtData { get; set; }
        public string SigSavePath { get; set; }
    }

    public class PaymentResponse
    {
        public string ResultCode { get; set; }
        public string ResultTxt { get; set; }
        public string Message { get; set; }
        public string AuthCode { get; set; }
        public string ApprovedAmount { get; set; }
        public string RefNum { get; set; }
        public string BogusAccountNum { get; set; }
        public string CardType { get; set; }
        public string Timestamp { get; set; }
        public string HostCode { get; set; }
        public string HostResponse { get; set; }
        public string SigFileName { get; set; }
        public string ExtData { get; set; }
    }

    /// <summary>TransType 1 closes the batch.</summary>
    public class BatchRequest
    {
        public int TransType { get; set; }
    }

    public class BatchResponse
    {
        public string ResultCode { get; set; }
        public string ResultTxt { get; set; }
        public string BatchNum { get; set; }
        public string Timestamp { get; set; }
        public string CreditCount { get; set; }
        public string CreditAmount { get; set; }
        public string DebitCount { get; set; }
        public string DebitAmount { get; set; }
        public string CashCount { get; set; }
        public string CashAmount { get; set; }
        public string HostCode { get; set; }
        public string HostResponse { get; set; }
    }

    /// <summary>TransType 4 shows a dialog of up to two buttons (Title, Button1, Button2, Timeout, ButtonType).</summary>
    public class ManageRequest
    {
        public int TransType { get; set; }
        public string Title { get; set; }
        public string Button1 { get; set; }
        public string Button2 { get; set; }
        public string Timeout { get; set; }
        public string ButtonType { get; set; }
    }

    /// <summary>ButtonNum is the number of the button pressed; empty when none was.</summary>
    public class ManageResponse
    {
        public string ButtonNum { get; set; }
    }

    /// <summary>The library's own log: saveFile keeps the settings, and each ProcessTrans then writes one line when LogLevel is above 0.</summary>
    public class LogManagement
    {
        internal static int SavedLevel;
        internal static string SavedPath;

        public int LogLevel { get; set; }
        public string LogFilePath { get; set; }

        public void saveFile()
        {
            SavedLevel = LogLevel;
            SavedPath = LogFilePath;
        }

        internal static void Write(string line)
        {
            if (SavedLevel <= 0 || string.IsNullOrEmpty(SavedPath))
                return;
            try
            {
                File.AppendAllText(Path.Combine(SavedPath, "POSLink" + DateTime.Now.ToString("yyyyMMdd") + ".log"),
                    DateTime.Now.ToString("HH:mm:ss.fff ") + line + Environment.NewLine);
            }
            catch (IOException)
            {
            }
        }
    }

    /// <summary>
    /// One link to a terminal. The last request set (payment, batch or manage) is what ProcessTrans runs; its
    /// answer is then read from the matching response property.
    /// </summary>
    public class PosLink
    {
        PaymentRequest _paymentRequest;
        BatchRequest _batchRequest;
        ManageRequest _manageRequest;
        object _pending;

        public CommSetting CommSetting { get; set; }

        public PaymentRequest PaymentRequest
        {
            get { return _paymentRequest; }
            set { _paymentRequest = value; _pending = value; }
        }

        public BatchRequest BatchRequest
        {
            get { return _batchRequest; }
            set { _batchRequest = value; _pending = value; }
        }

        public ManageRequest ManageRequest
        {
            get { return _manageRequest; }
            set { _manageRequest = value; _pending = value; }
        }

        public PaymentResponse PaymentResponse { get; private set; }
        public BatchResponse BatchResponse { get; private set; }
        public ManageResponse ManageResponse { get; private set; }

        public ProcessTransResult ProcessTrans()
        {
            object request = _pending;
            _pending = null;
            if (CommSetting == null || string.IsNullOrWhiteSpace(CommSetting.DestIP))
                return Failed("CONNECT ERROR: no terminal address");
            if (request == null)
                return Failed("NO REQUEST");

            Terminal terminal = Terminal.At(CommSetting.DestIP.Trim() + ":" + CommSetting.DestPort);
            if (request is PaymentRequest)
            {
                PaymentResponse = terminal.Pay((PaymentRequest)request);
                LogManagement.Write(terminal.Name + " payment " + PaymentRequest.TransType + "/" + PaymentRequest.TenderType + " " +
                    PaymentRequest.Amount + " -> " + PaymentResponse.ResultCode + " " + PaymentResponse.ResultTxt);
            }
            else if (request is BatchRequest)
            {
                BatchResponse = terminal.Batch((BatchRequest)request);
                LogManagement.Write(terminal.Name + " batch -> " + BatchResponse.ResultCode + " " + BatchResponse.ResultTxt);
            }
            else
            {
                ManageResponse = terminal.Manage((ManageRequest)request);
                LogManagement.Write(terminal.Name + " manage " + ManageRequest.TransType + " -> button " + ManageResponse.ButtonNum);
            }
            return new ProcessTransResult { Code = ProcessTransResultCode.OK, Msg = "OK" };
        }

        static ProcessTransResult Failed(string message)
        {
            LogManagement.Write(message);
            return new ProcessTransResult { Code = ProcessTransResultCode.ERROR, Msg = message };
        }
    }
}
