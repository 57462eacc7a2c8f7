using System;
using System.Net.Sockets;
using System.Threading;

using ZenbeVia;
using PayLTool;
using System.Text;
using System.Security.Authentication;

namespace Givex
{
    /// <summary>
    /// Turns one gateway request into a single host message over TLS 1.2 and fills the response
    /// structure. Each instance handles exactly one message.
    /// </summary>
    class RequestProcessing
    {
        #region "message Variables"
        private const char MSG_START_INDICATOR = '\u0002';
        private const char MSG_END_INDICATOR = '\u0003';
        private const char FIELD_SEPARATOR = '\u001C';
        #endregion

        #region "Internal variables"
        //Get the HOST TCPIP and Port number
        private string m_strHostIP = "";
        /// <summary>
        /// Overwritten by the constructor in every shown use.
        /// </summary>
        private int m_intHostPort = 50019;
        private int m_intHostCommTO = 15000;
        #endregion

        #region "Transaction Requested and Response Value"
        internal ProcessorRequestParam m_strctReq = new ProcessorRequestParam();
        internal ProcessorResponseParam m_strctResp = new ProcessorResponseParam();
        #endregion

        #region "Member functions"

        public RequestProcessing(string HostIP, int HostPort)
        {
            m_strHostIP = HostIP;
            m_intHostPort = HostPort;
        }

        /// <summary>
        /// Always returns a serialized response, including on failure. Code 0 means success, -1
        /// means an error reported by the host or gateway, and -2 means a timeout or a reply the
        /// host left incomplete.
        /// </summary>
        public String ProcessMessage(String Parameters)
        {
            try
            {
                //Deserialize the request message into request structure
                m_strctReq.DeSerializeXMLRequest(Parameters);
                //Initial the value of return values
                m_strctResp.CardType = "GIVEXGC";

                //Get the communication Time out
                if (!int.TryParse(m_strctReq.TransTO, out m_intHostCommTO))
                {
                    // Used when the request's TransTO is missing or not numeric. The value is
                    // handed to MsgClient as the host communication timeout.
                    m_intHostCommTO = 24000;
                }


                // Go through the Action to see what kind of transaction to send
                switch (m_strctReq.Action)
                {
                    case "00":                      //Card Activation
                        CardActivate();
                        break;
                    case "01":          //Card Increment
                        CardIncrement();
                        break;
                    case "10":           //Redeemption
                        CardSecureRedeem();
                        break;
                    case "30":           //Void
                        CardVoidTransaction();
                        break;
                    case "20":           //Balance inquiry
                        CardBalance();
                        break;
                    case "50":                      //Reversal
                        CardReversal();
                        break;
                    // Answers without contacting the host, so it only shows that the gateway is
                    // running.
                    case "40":           //Gateway health check
                        SetRespRetCode(0);
                        break;
                    default:
                        SetRespRetCode(-1);
                        SetRespVerbiage("Unsupported functionality: " + m_strctReq.Action);
                        break;
                }       //End Switch                      
            }
            catch (Exception ex)
            {
                SetRespRetCode(-1);
                SetRespVerbiage(ex.Message);
                // The timeout check looks at the innermost exception, because the socket error can
                // arrive wrapped.
                if (ex.InnerException != null && ex.InnerException.GetBaseException() is SocketException)
                {
                    // 10060 is the Winsock connection timed-out code. Only that case is reported
                    // as -2, and every other failure stays -1.
                    if (((SocketException)ex.InnerException.GetBaseException()).ErrorCode == 10060)   // WSAETIMEDOUT error code
                    {
                        SetRespRetCode(-2);
                        SetRespVerbiage("Transaction request timed out");
                    }
                }
            }
            // A reply whose message field is missing is treated the same as a timeout, code -2.
            // This match depends on the exact text set in ParseResponseCodeAndMsg, so changing
            // either string breaks it.
            if (m_strctResp.ResponseCode == "-1" && m_strctResp.Verbiage == "No detail message return from host")
            {
                SetRespRetCode(-2);
            }
            return WriteTransResult();
        }


        /// <summary>
        /// Write message back the transaction result
        /// </summary>
        private String WriteTransResult()
        {
            return m_strctResp.SerializeResponse();
        }

        private void TransTimeOutSendReversal()
        {
            // Reuses the original message id as the reversal target. CardReversal sends
            // VoidTransID in the message id position.
            Thread.Sleep(10); //A little wait in case of communication latency

            m_strctReq.VoidTransID = m_strctReq.MessageIdentifier;  //Use the original transaction id
            CardReversal();
        }


        #region "Function to easily set the response message"
        /// <summary>
        /// Wrapen function to set Verbiage response
        /// </summary>
        /// <param name="RetVal"></param>
        internal void SetRespVerbiage(String RetVal)
        {
            m_strctResp.Verbiage = RetVal;
        }

        /// <summary>
        /// Wrapen function to set return code in Response structure
        /// </summary>
        /// <param name="Retcode"></param>
        internal void SetRespRetCode(Int32 Retcode)
        {
            m_strctResp.ResponseCode = Retcode.ToString();
        }

        /// <summary>
        /// Wrapen function to set card balance in retrun response structure
        /// </summary>
        /// <param name="RetVal"></param>
        internal void SetRespCrdBal(String RetVal)
        {
            if (!String.IsNullOrEmpty(RetVal))
            {
                // Converts a decimal amount string into whole cents, e.g. "12.345" gives 1234. The
                // cast truncates instead of rounding. Decimal.Parse uses the current culture and
                // throws on bad text, and that exception reaches ProcessMessage's catch.
                m_strctResp.CardBalance = ((Int32)(Decimal.Parse(RetVal) * 100)).ToString();
            }
        }

        /// <summary>
        /// Wrapen function to set Process ammount in retrun response structure
        /// </summary>
        /// <param name="RetVal"></param>
        internal void SetRespProcessAmt(String RetVal)
        {
            if (!String.IsNullOrEmpty(RetVal))
            {
                m_strctResp.ApprovedAmount = ((Int32)(Decimal.Parse(RetVal) * 100)).ToString();
            }
        }

        /// <summary>
        /// Wrapen function to set response Transaction ID in retrun response structure
        /// </summary>
        /// <param name="RetVal"></param>
        internal void SetRespTransID(String RetVal)
        {
            // Keeps only the text before the first colon, e.g. "123456:7" gives "123456". A colon
            // in the first position, or no colon at all, keeps the whole value. A null value
            // throws.
            if (RetVal.IndexOf(":") > 0)
            {
                m_strctResp.AuthCode = RetVal.Substring(0, RetVal.IndexOf(":"));
            }
            else
            {
                m_strctResp.AuthCode = RetVal;
            }
        }

        /// <summary>
        /// Wrapen function to set response Transaction Date in retrun response structure
        /// </summary>
        /// <param name="RetVal"></param>
        internal void SetRespTransDate(String RetVal)
        {
            m_strctResp.TransDate = RetVal;

        }

        /// <summary>
        /// Wrapen function to set response Transaction Time in retrun response structure
        /// </summary>
        /// <param name="RetVal"></param>
        internal void SetRespTransTime(String RetVal)
        {
            m_strctResp.TransTime = RetVal;
        }

        /// <summary>
        /// Wrapen function to set response CardExp field in retrun response structure
        /// </summary>
        /// <param name="RetVal"></param>
        internal void SetRespCardExpDt(String RetVal)
        {
            m_strctResp.CardExpirationDate = RetVal;
        }
        #endregion

        private string[] ParseGivexUserIDPassword()
        {
            string[] strRet = { m_strctReq.ClientUID, m_strctReq.ClientPwd };
            return strRet;
        }

        /// <summary>
        /// Reads the result code from intCodePos and, on a non-zero code, the message from
        /// intMsgPos. A reply too short to hold a code is marked -1. A code field that is not
        /// numeric throws out of Int32.Parse.
        /// </summary>
        private void ParseResponseCodeAndMsg(string[] ResponseSplit, int intCodePos, int intMsgPos)
        {
            //Check the length to avoid out of bound when the trax is wrong
            if (ResponseSplit.Length > intCodePos)
            {
                SetRespRetCode(Int32.Parse(ResponseSplit[intCodePos]));
            }
            else
            {
                SetRespRetCode(-1);
            }
            if (m_strctResp.ResponseCode != "0")
            {
                if (ResponseSplit.Length > intMsgPos)
                {
                    SetRespVerbiage(ResponseSplit[intMsgPos]);
                }
                else
                {
                    SetRespVerbiage("No detail message return from host");
                }
            }
        }

        /// <summary>
        /// Sends an activation as message type 906. If the host answers code 8, the same data is
        /// sent again as type 905 on the same client, and the second reply replaces the first.
        /// </summary>
        internal void CardActivate()
        {
            string strMessage = "";
            string strResponse = "";
            const int CERT_EXP_RESPONSE = 8;

            string[] strUserIPPwd = ParseGivexUserIDPassword();

            MsgClient cmsgToHost = new MsgClient(m_strHostIP, m_intHostPort);

            try
            {

                // The fields are joined with 0x1C in a fixed order: type, language, message id,
                // client id, password, account, amount. The host reads them by position.
                strMessage = (String.Join(Convert.ToString(FIELD_SEPARATOR),    //POS Mate OMSG 189 delimiter
                                        "906",                                  //Message Type
                                        "en",                                   //Language
                                        m_strctReq.MessageIdentifier,           //Message ID
                                        strUserIPPwd[0],      //Client ID
                                        strUserIPPwd[1],     //Client Pwd
                                        m_strctReq.AccountNumber,               //Gift Account No.
                                        m_strctReq.Amount));                    //Amount

                // An unsuccessful send leaves strResponse empty, and that empty reply raises
                // "Error communicating with host" below.
                if (cmsgToHost.SendSecureRequest(strMessage, System.Text.Encoding.GetEncoding("ISO-8859-1"),
                                                 m_intHostCommTO, true, SslProtocols.Tls12))
                {
                    strResponse = cmsgToHost.TransResponse;
                }
            }
            catch
            {
                throw; //Some error in transaction, let parent handle error
            }

            //If no exception, then check the resposne, otherwise exception will finish the function and return to Parent

            if (strResponse.Length > 0)
            {
                // In a reply, index 2 holds the code and index 3 holds the message. On success,
                // index 3 carries the transaction id and index 4 onward carry the balance and
                // expiry.
                String[] ResponseSplit = strResponse.Split(FIELD_SEPARATOR);

                ParseResponseCodeAndMsg(ResponseSplit, 2, 3);

                if (m_strctResp.ResponseCode == CERT_EXP_RESPONSE.ToString())
                {
                    strMessage = (String.Join(Convert.ToString(FIELD_SEPARATOR),    //POS Mate OMSG 189 delimiter
                                               "905",                                  //Message Type
                                               "en",                                   //Language
                                               m_strctReq.MessageIdentifier,           //Message ID
                                               strUserIPPwd[0],    //Client ID
                                               strUserIPPwd[1], //Client Pwd
                                               m_strctReq.AccountNumber,               //Gift Account No.
                                               m_strctReq.Amount));                    //Amount

                    if (cmsgToHost.SendSecureRequest(strMessage, System.Text.Encoding.GetEncoding("ISO-8859-1"),
                                                     m_intHostCommTO, true, SslProtocols.Tls12))
                    {
                        strResponse = cmsgToHost.TransResponse;

                        if (strResponse.Length > 0)
                        {
                            ResponseSplit = strResponse.Split(FIELD_SEPARATOR);

                            ParseResponseCodeAndMsg(ResponseSplit, 2, 3);
                        }
                    }
                }

                // On success ResponseSplit comes from the last reply parsed. A reply that says
                // success but has too few fields throws IndexOutOfRange, which ProcessMessage
                // reports as -1.
                if (m_strctResp.ResponseCode == "0")
                {
                    SetRespTransID(ResponseSplit[3]);
                    SetRespCrdBal(ResponseSplit[4]);
                    SetRespCardExpDt(ResponseSplit[5]);
                    // The date and time are taken from the local clock, not from the host reply.
                    SetRespTransDate(DateTime.Today.ToShortDateString());
                    SetRespTransTime(DateTime.Now.ToShortTimeString());
                    SetRespProcessAmt(m_strctReq.Amount);
                }
            }
            else
            {
                throw new Exception("Error communicating with host");
            }
        }

        /// <summary>
        /// Message type 902. Nothing in ProcessMessage dispatches to this method. Its success reply
        /// carries the processed amount at index 4, ahead of the balance.
        /// </summary>
        internal void CardForceRedeem()
        {
            string strMessage = "";
            string strResponse = "";
            String[] ResponseSplit;

            string[] strUserIPPwd = ParseGivexUserIDPassword();

            MsgClient cmsgToHost = new MsgClient(m_strHostIP, m_intHostPort);

            try
            {

                strMessage = (String.Join(Convert.ToString(FIELD_SEPARATOR),    //POS Mate OMSG 189 delimiter
                                        "902",                                  //Message Type
                                        "en",                                   //Language
                                        m_strctReq.MessageIdentifier,           //Message ID
                                        strUserIPPwd[0],      //Client ID
                                        strUserIPPwd[1],     //Client Pwd
                                        m_strctReq.AccountNumber,               //Gift Account No.
                                        m_strctReq.Amount));                    //Amount

                if (cmsgToHost.SendSecureRequest(strMessage, System.Text.Encoding.GetEncoding("ISO-8859-1"),
                                                 m_intHostCommTO, true, SslProtocols.Tls12))
                {
                    strResponse = cmsgToHost.TransResponse;
                }
            }
            catch
            {
                throw; //Some error in transaction, let parent handle error
            }

            //If no exception, then check the resposne, otherwise exception will finish the function and return to Parent

            if (strResponse.Length > 0)
            {
                ResponseSplit = strResponse.Split(FIELD_SEPARATOR);

                ParseResponseCodeAndMsg(ResponseSplit, 2, 3);

                if (m_strctResp.ResponseCode == "0")
                {
                    SetRespTransID(ResponseSplit[3]);
                    SetRespProcessAmt(ResponseSplit[4]);
                    SetRespCrdBal(ResponseSplit[5]);
                    SetRespCardExpDt(ResponseSplit[6]);
                    SetRespTransDate(DateTime.Today.ToShortDateString());
                    SetRespTransTime(DateTime.Now.ToShortTimeString());
                }
            }
            else
            {
                throw new Exception("Error communicating with host");
            }
        }

        /// <summary>
        /// Redemption, message type 901. The approved amount reported is the requested amount, not
        /// a value from the host.
        /// </summary>
        internal void CardSecureRedeem()
        {
            string strMessage = "";
            string strResponse = "";
            String[] ResponseSplit;

            string[] strUserIPPwd = ParseGivexUserIDPassword();

            MsgClient cmsgToHost = new MsgClient(m_strHostIP, m_intHostPort);

            try
            {

                strMessage = (String.Join(Convert.ToString(FIELD_SEPARATOR),    //POS Mate OMSG 189 delimiter
                                        "901",                                  //Message Type
                                        "en",                                   //Language
                                        m_strctReq.MessageIdentifier,           //Message ID
                                        strUserIPPwd[0],      //Client ID
                                        strUserIPPwd[1],     //Client Pwd
                                        m_strctReq.AccountNumber,               //Gift Account No.
                                        m_strctReq.Amount));                    //Amount

                if (cmsgToHost.SendSecureRequest(strMessage, System.Text.Encoding.GetEncoding("ISO-8859-1"),
                                                 m_intHostCommTO, true, SslProtocols.Tls12))
                {
                    strResponse = cmsgToHost.TransResponse;
                }
            }
            catch
            {
                throw; //Some error in transaction, let parent handle error
            }

            //If no exception, then check the resposne, otherwise exception will finish the function and return to Parent

            if (strResponse.Length > 0)
            {
                ResponseSplit = strResponse.Split(FIELD_SEPARATOR);

                ParseResponseCodeAndMsg(ResponseSplit, 2, 3);

                if (m_strctResp.ResponseCode == "0")
                {
                    SetRespTransID(ResponseSplit[3]);
                    SetRespCrdBal(ResponseSplit[4]);
                    SetRespProcessAmt(m_strctReq.Amount);
                    SetRespCardExpDt(ResponseSplit[5]);
                    SetRespTransDate(DateTime.Today.ToShortDateString());
                    SetRespTransTime(DateTime.Now.ToShortTimeString());
                }
            }
            else
            {
                throw new Exception("Error communicating with host");
            }
        }

        /// <summary>
        /// Void, message type 907. It adds VoidTransID as a ninth field naming the transaction to
        /// cancel.
        /// </summary>
        internal void CardVoidTransaction()
        {
            string strMessage = "";
            string strResponse = "";
            String[] ResponseSplit;

            string[] strUserIPPwd = ParseGivexUserIDPassword();

            MsgClient cmsgToHost = new MsgClient(m_strHostIP, m_intHostPort);

            try
            {

                strMessage = (String.Join(Convert.ToString(FIELD_SEPARATOR),    //POS Mate OMSG 189 delimiter
                                        "907",                                  //Message Type
                                        "en",                                   //Language
                                        m_strctReq.MessageIdentifier,           //Message ID
                                        strUserIPPwd[0],      //Client ID
                                        strUserIPPwd[1],     //Client Pwd
                                        m_strctReq.AccountNumber,               //Gift Account No.
                                        m_strctReq.Amount,                      //Amount
                                        m_strctReq.VoidTransID));               //transaction id to be void           

                if (cmsgToHost.SendSecureRequest(strMessage, System.Text.Encoding.GetEncoding("ISO-8859-1"),
                                                 m_intHostCommTO, true, SslProtocols.Tls12))
                {
                    strResponse = cmsgToHost.TransResponse;
                }
            }
            catch
            {
                throw; //Some error in transaction, let parent handle error
            }

            //If no exception, then check the resposne, otherwise exception will finish the function and return to Parent

            if (strResponse.Length > 0)
            {
                ResponseSplit = strResponse.Split(FIELD_SEPARATOR);

                ParseResponseCodeAndMsg(ResponseSplit, 2, 3);

                if (m_strctResp.ResponseCode == "0")
                {
                    SetRespTransID(ResponseSplit[3]);
                    SetRespProcessAmt(m_strctReq.Amount);
                    SetRespCrdBal(ResponseSplit[4]);
                    SetRespCardExpDt(ResponseSplit[5]);
                    SetRespTransDate(DateTime.Today.ToShortDateString());
                    SetRespTransTime(DateTime.Now.ToShortTimeString());
                }
            }
            else
            {
                throw new Exception("Error communicating with host");
            }
        }

        /// <summary>
        /// Balance inquiry, message type 909. It sends only the language, message id, client id and
        /// account, with no password and no amount.
        /// </summary>
        internal void CardBalance()
        {
            string strMessage = "";
            string strResponse = "";
            String[] ResponseSplit;

            string[] strUserIPPwd = ParseGivexUserIDPassword();

            MsgClient cmsgToHost = new MsgClient(m_strHostIP, m_intHostPort);

            try
            {

                strMessage = (String.Join(Convert.ToString(FIELD_SEPARATOR),    //POS Mate OMSG 189 delimiter
                                        "909",                                  //Message Type
                                        "en",                                   //Language
                                        m_strctReq.MessageIdentifier,           //Message ID
                                        strUserIPPwd[0],     //Client ID
                                        m_strctReq.AccountNumber));                    //Gift Account No.

                if (cmsgToHost.SendSecureRequest(strMessage, System.Text.Encoding.GetEncoding("ISO-8859-1"),
                                                 m_intHostCommTO, true, SslProtocols.Tls12))
                {
                    strResponse = cmsgToHost.TransResponse;
                }
            }
            catch
            {
                throw; //Some error in transaction, let parent handle error
            }

            //If no exception, then check the resposne, otherwise exception will finish the function and return to Parent

            if (strResponse.Length > 0)
            {
                ResponseSplit = strResponse.Split(FIELD_SEPARATOR);

                ParseResponseCodeAndMsg(ResponseSplit, 2, 3);

                if (m_strctResp.ResponseCode == "0")
                {
                    // Re-reads the code from index 2, which gives the same value
                    // ParseResponseCodeAndMsg set. Here index 3 holds the balance, and expiry is
                    // at index 5.
                    SetRespRetCode(Int32.Parse(ResponseSplit[2]));
                    // The inquiry has no transaction id or amount, so the auth code is blank and
                    // the processed amount becomes "0", which is 0 cents.
                    SetRespTransID("");
                    SetRespProcessAmt("0");
                    SetRespCrdBal(ResponseSplit[3]);
                    SetRespCardExpDt(ResponseSplit[5]);
                    SetRespTransDate(DateTime.Today.ToShortDateString());
                    SetRespTransTime(DateTime.Now.ToShortTimeString());
                }
            }
            else
            {
                throw new Exception("Error communicating with host");
            }
        }

        /// <summary>
        /// Top-up, message type 905. This is also the type CardActivate falls back to when the host
        /// answers code 8.
        /// </summary>
        internal void CardIncrement()
        {
            string strMessage = "";
            string strResponse = "";
            String[] ResponseSplit;

            string[] strUserIPPwd = ParseGivexUserIDPassword();

            MsgClient cmsgToHost = new MsgClient(m_strHostIP, m_intHostPort);

            try
            {

                strMessage = (String.Join(Convert.ToString(FIELD_SEPARATOR),    //POS Mate OMSG 189 delimiter
                                        "905",                                  //Message Type
                                        "en",                                   //Language
                                        m_strctReq.MessageIdentifier,           //Message ID
                                        strUserIPPwd[0],      //Client ID
                                        strUserIPPwd[1],     //Client Pwd
                                        m_strctReq.AccountNumber,               //Gift Account No.
                                        m_strctReq.Amount));                    //Amount

                if (cmsgToHost.SendSecureRequest(strMessage, System.Text.Encoding.GetEncoding("ISO-8859-1"),
                                                 m_intHostCommTO, true, SslProtocols.Tls12))
                {
                    strResponse = cmsgToHost.TransResponse;
                }
            }
            catch
            {
                throw; //Some error in transaction, let parent handle error
            }

            //If no exception, then check the resposne, otherwise exception will finish the function and return to Parent

            if (strResponse.Length > 0)
            {
                ResponseSplit = strResponse.Split(FIELD_SEPARATOR);

                ParseResponseCodeAndMsg(ResponseSplit, 2, 3);

                if (m_strctResp.ResponseCode == "0")
                {
                    SetRespTransID(ResponseSplit[3]);
                    SetRespCrdBal(ResponseSplit[4]);
                    SetRespCardExpDt(ResponseSplit[5]);
                    SetRespTransDate(DateTime.Today.ToShortDateString());
                    SetRespTransTime(DateTime.Now.ToShortTimeString());
                    SetRespProcessAmt(m_strctReq.Amount);
                }
            }
            else
            {
                throw new Exception("Error communicating with host");
            }
        }

        /// <summary>
        /// Reversal, message type 918. VoidTransID stands in the message id position so the host
        /// can match the original transaction, and it must be set before this method is called.
        /// </summary>
        internal void CardReversal()
        {
            String strMessage = "";
            String strResponse = "";
            String[] ResponseSplit;

            string[] strUserIPPwd = ParseGivexUserIDPassword();

            MsgClient cmsgToHost = new MsgClient(m_strHostIP, m_intHostPort);

            try
            {

                strMessage = (String.Join(Convert.ToString(FIELD_SEPARATOR),    //POS Mate OMSG 189 delimiter
                                        "918",                                  //Message Type
                                        "en",                                   //Language
                                        m_strctReq.VoidTransID,                 //Message ID use the original message id
                                        strUserIPPwd[0],      //Client ID
                                        strUserIPPwd[1],     //Client Pwd
                                        m_strctReq.AccountNumber,               //Gift Account No.
                                        m_strctReq.Amount));                    //Amount

                if (cmsgToHost.SendSecureRequest(strMessage, System.Text.Encoding.GetEncoding("ISO-8859-1"),
                                                 m_intHostCommTO, true, SslProtocols.Tls12))
                {
                    strResponse = cmsgToHost.TransResponse;
                }
            }
            catch
            {
                throw; //Some error in transaction, let parent handle error
            }

            //If no exception, then check the resposne, otherwise exception will finish the function and return to Parent

            if (strResponse.Length > 0)
            {
                ResponseSplit = strResponse.Split(FIELD_SEPARATOR);


                ParseResponseCodeAndMsg(ResponseSplit, 2, 3);


                if (m_strctResp.ResponseCode == "0")
                {
                    SetRespTransID(ResponseSplit[3]);
                    SetRespCrdBal(ResponseSplit[4]);
                    SetRespCardExpDt(ResponseSplit[5]);
                    SetRespTransDate(DateTime.Today.ToShortDateString());
                    SetRespTransTime(DateTime.Now.ToShortTimeString());
                    SetRespProcessAmt(m_strctReq.Amount);
                }
            }
            else
            {
                throw new Exception("Error communicating with host");
            }
        }


        #endregion
    }
}
