/*
 * Turns an XML payment request from a host application into a request for a remote payment server
 * over TCP, and turns the server's reply into an XML Authorization answer returned as a pointer to
 * unmanaged ANSI text. Authorize handles sales and returns. Admin handles test, void, refund and
 * settlement codes, and sends only voids to the server. Authorize and SendVoidToRenvolia build the
 * request text, and SendToRenvolia sends it and reads until the closing TRANS tag. Server address,
 * client id, location and debug logging come from a settings file that LoadIniData reads into
 * static fields, once, on the first call that finds the host empty.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;//needed for process calls
using System.IO;
using System.Threading;//needed for threads
using System.Net.Sockets;//needed for sockets
using System.Text;
using System.Xml;

namespace VelviVo
{
    public class VelviVo
    {
        /// <summary>
        /// The fallback answer that every public entry point returns when parsing, sending or
        /// allocation throws.
        /// </summary>
        private const string UNAPPROVED = "<Authorization><Approved>0</Approved><DisplayMsg>Not Approved</DisplayMsg></Authorization>";
        /// <summary>
        /// Returns a CoTaskMem ANSI string holding an Authorization element, which the caller owns
        /// and must free with CoTaskMemFree or Marshal.FreeCoTaskMem. Every failure is logged and
        /// collapses to UNAPPROVED. A server reply that is not TRANS text becomes a decline showing
        /// that text.
        /// </summary>
        public static IntPtr Authorize(string inputXML)
        {
            XmlDocument xdFull = null;
            XmlNodeList xdList = null;
            string retStr = UNAPPROVED;
            string dataElementRequired = string.Empty;
            string dataElementOptional = string.Empty;
            string receipt = string.Empty;
            double dblTransAmt, dblReqAmt, dblTipAmt;
            bool boolReturn = false;
            double dblTaxAmt = 0;
            try
            {
                WriteLog("AUTHORIZE inputXML: " + inputXML);
                // An empty host means the settings have not been loaded yet. A failed load leaves
                // it empty, so the load is retried on the next call and again inside
                // SendToRenvolia.
                if (m_strPm3Host == string.Empty)
                {
                    LoadIniData();
                }
                // LoadIniData clears ClientID and Location unless both were present, so these two
                // elements are either both sent or neither is.
                if (m_strClientID != string.Empty)
                {
                    dataElementRequired = dataElementRequired + "<ClientID>" + m_strClientID + "</ClientID>";
                }
                if (m_strLoc != string.Empty)
                {
                    dataElementRequired = dataElementRequired + "<Location>" + m_strLoc + "</Location>";
                }
                xdFull = new XmlDocument();
                // A null resolver stops LoadXml from fetching external DTDs or entities that the
                // input might reference.
                xdFull.XmlResolver = null;
                xdFull.LoadXml(inputXML);
                // Only the first Amount element is read. A missing, unparseable or zero amount
                // throws, and the outer catch turns it into UNAPPROVED.
                xdList = xdFull.GetElementsByTagName("Amount");
                if (xdList.Count >= 1)
                {
                    if (double.TryParse(xdList[0].InnerXml, out dblTransAmt))
                    {
                        if (dblTransAmt > 0)
                        {
                            // The sign of the amount picks the action: a positive amount gets
                            // ACTION_TYPE 00, and a negative one gets ACTION_TYPE 10 and is
                            // flagged as a return. The header is put in front of the
                            // ClientID/Location text that was built first.
                            dataElementRequired = "<Trans><REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>00</ACTION_TYPE>" + dataElementRequired;
                        }
                        else if (dblTransAmt < 0)
                        {
                            dataElementRequired = "<Trans><REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>10</ACTION_TYPE>" + dataElementRequired;
                            boolReturn = true;
                        }
                        else
                        {
                            throw (new Exception("Invalid amount found in request"));
                        }

                        // Keeps the signed amount in cents for the tip split further down. For
                        // example, -5.00 gives -500, while AMOUNT below sends the absolute value,
                        // 500.
                        dblReqAmt = Math.Round(dblTransAmt * 100);
                        dataElementRequired = dataElementRequired + "<AMOUNT>" + Math.Round(Math.Abs(dblTransAmt) * 100).ToString(System.Globalization.CultureInfo.InvariantCulture) + "</AMOUNT>";
                        try
                        {
                            // Adds up TAX1 through TAX5, whichever are present. For example, TAX1
                            // 1.5 plus TAX3 0.25 gives 1.75, sent as TAXAMOUNT 175. If a value
                            // fails to convert, the loop stops silently and keeps the total
                            // gathered so far.
                            for (int i = 1; i <= 5; i++)
                            {
                                xdList = xdFull.GetElementsByTagName("TAX" + i.ToString());
                                if (xdList.Count >= 1)
                                {
                                    dblTaxAmt += Convert.ToDouble(xdList[0].InnerXml);
                                }
                            }
                        }
                        catch
                        {
                        }

                        if (dblTaxAmt != 0)
                        {
                            dataElementRequired = dataElementRequired + "<TAXAMOUNT>" + Math.Round(Math.Abs(dblTaxAmt)*100).ToString(System.Globalization.CultureInfo.InvariantCulture) + "</TAXAMOUNT>";
                        }
                    }
                    else
                    {
                        throw (new Exception("Invalid amount found in request"));
                    }
                }
                else
                {
                    throw (new Exception("Amount not found"));
                }
	    	    // TransNum and StationNumber are optional. Their inner XML is copied into the
	    	    // request as it stands.
	    	    xdList = xdFull.GetElementsByTagName("TransNum");
                if (xdList.Count >= 1)
                {
                    dataElementRequired = dataElementRequired + "<REQ_TRANS_ID>" + xdList[0].InnerXml + "</REQ_TRANS_ID>";
                }
                xdList = xdFull.GetElementsByTagName("StationNumber");
                if (xdList.Count >= 1)
                {
                    dataElementRequired = dataElementRequired + "<REGISTER>" + xdList[0].InnerXml + "</REGISTER>";
                }
                
                dataElementRequired = dataElementRequired + "</TRANS>";

                // SendToRenvolia returns either the server's reply or a plain error message. The
                // two are told apart only by whether the text starts with TRANS, ignoring case.
                receipt = SendToRenvolia(dataElementRequired);
                if (!receipt.ToUpper().StartsWith("<TRANS>"))
                {
                    retStr = "<Authorization><Approved>0</Approved><DisplayMsg>" + receipt + "</DisplayMsg></Authorization>";
                }
                else
                {
                    // Ampersands, apostrophes and double quotes in the reply are turned into
                    // entities before it is parsed as XML.
                    receipt = receipt.Replace("&", "&amp;");
                    receipt = receipt.Replace("'", "&apos;");
                    receipt = receipt.Replace("\"", "&quot;");
                    xdFull = new XmlDocument();
                    xdFull.XmlResolver = null;
                    xdFull.LoadXml(receipt);
                    receipt = string.Empty;

                    // A reply without TransRespCode throws "Response cannot be parsed" and ends as
                    // UNAPPROVED. The code "0" is the only value treated as approved.
                    xdList = xdFull.GetElementsByTagName("TransRespCode");
                    if (xdList.Count >= 1)
                    {
                        if (xdList[0].InnerXml == "0")
                        {
                            retStr = "<Authorization><Approved>1</Approved>";

                            // The server's ProviderTransID is passed back as AuthCode. Admin's
                            // void later sends this value back as Orig_Auth_Code.
                            xdList = xdFull.GetElementsByTagName("ProviderTransID");
                            if (xdList.Count >= 1)
                            {
                            	    retStr = retStr + "<AuthCode>" + xdList[0].InnerXml + "</AuthCode>";
                            }

                            // Both figures are in cents here. Without ProcessedAmount the tender
                            // stays 0. For a return, the processed amount is negated so that its
                            // sign matches dblReqAmt.
                            dblTransAmt = 0;
                            dblTipAmt = 0;
                            xdList = xdFull.GetElementsByTagName("ProcessedAmount");
                            if (xdList.Count >= 1)
                            {
                                dblTransAmt = Double.Parse(xdList[0].InnerXml);
                                if (boolReturn)
                                {
                                    dblTransAmt *= -1;
                                }
                            }

                            xdList = xdFull.GetElementsByTagName("TipAmt");
                            if (xdList.Count >= 1)
                            {
                                // An unparseable TipAmt leaves the tip at 0, because TryParse
                                // writes 0 on failure.
                                double.TryParse(xdList[0].InnerXml, out dblTipAmt);
                            }

                            // When the server reports no tip but processed more than was asked,
                            // the excess is treated as tip. For example, requested 1000 and
                            // processed 1200 gives tip 200 and tender 1000, shown as Tip 2 and
                            // Tender 10. For a return of 1000 that processed 1200, the result is
                            // tip -200 and tender -1000.
                            if (dblTipAmt == 0 && Math.Abs(dblTransAmt) > Math.Abs(dblReqAmt))
                            {
                                dblTipAmt = dblTransAmt - dblReqAmt;
                                dblTransAmt = dblReqAmt;
                            }

			                // Tip and Tender are converted back from cents to currency units. The
			                // Tip element is left out when the tip is zero.
			                if (dblTipAmt != 0)
			                {
                	                retStr = retStr + "<Tip>" + (dblTipAmt / 100).ToString() + "</Tip>";
			                }
                                    retStr = retStr + "<Tender>" + (dblTransAmt / 100).ToString() + "</Tender>";

                            xdList = xdFull.GetElementsByTagName("CardCode");
                            if (xdList.Count >= 1)
                            {
                                retStr = retStr + "<CardType>" + xdList[0].InnerXml + "</CardType>";
                            }

                            // On approval the merchant receipt is preferred, and the customer
                            // receipt is used only when the merchant one is blank.
                            xdList = xdFull.GetElementsByTagName("MerchantReceipt");
                            if (xdList.Count >= 1 && xdList[0].InnerXml.Trim().Length > 0)
                            {
                                receipt += xdList[0].InnerXml;
                            }
                            if (string.IsNullOrWhiteSpace(receipt))
                            {
                                xdList = xdFull.GetElementsByTagName("CustomerReceipt");
                                if (xdList.Count >= 1 && xdList[0].InnerXml.Trim().Length > 0)
                                {
                                    receipt = xdList[0].InnerXml;
                                }
                            }
                            // Drops everything from the last Environment.NewLine onward. For
                            // example, "A\r\nB\r\nC" becomes "A\r\nB".
                            if (receipt.Trim().Length > 0)
                            {
                                //Strip off everything from the last line break
                                if (receipt.LastIndexOf(System.Environment.NewLine) >= 0)
                                {
                                    receipt = receipt.Substring(0, receipt.LastIndexOf(System.Environment.NewLine));
                                }
                                retStr = retStr + "<Receipt>" + receipt + "</Receipt>";
                            }

                            // The processor's own transaction id, if present, is passed back as
                            // ProcessorInfo.
                            xdList = xdFull.GetElementsByTagName("PAYLinqTransId");
                            if (xdList.Count >= 1)
                            {
                                retStr = retStr + "<ProcessorInfo>" + xdList[0].InnerXml + "</ProcessorInfo>";
                            }

                            retStr = retStr + "</Authorization>";
                        }
                        else
                        {
                            // On decline the preference is reversed: the customer receipt is used
                            // first, and the merchant receipt only when no customer receipt was
                            // found.
                            xdList = xdFull.GetElementsByTagName("CustomerReceipt");
                            if (xdList.Count >= 1 && xdList[0].InnerXml.Trim().Length > 0)
                            {
                                receipt += xdList[0].InnerXml;
                            }
                            xdList = xdFull.GetElementsByTagName("MerchantReceipt");
                            if (xdList.Count >= 1 && xdList[0].InnerXml.Trim().Length > 0 && receipt == string.Empty)
                            {
                                receipt = xdList[0].InnerXml;
                            }

                            if (receipt.Trim().Length > 0)
                            {
                                //Strip off everything from the last line break
                                if (receipt.LastIndexOf(System.Environment.NewLine) >= 0)
                                {
                                    receipt = receipt.Substring(0, receipt.LastIndexOf(System.Environment.NewLine));
                                }
                                receipt = "<Receipt>" + receipt + "</Receipt>";
                            }
                            else
                            {
                                receipt = "";
                            }

                            // The server's TransRespMsg becomes the display text. Without it, the
                            // generic text "Declined" is shown.
                            xdList = xdFull.GetElementsByTagName("TransRespMsg");
                            if (xdList.Count >= 1)
                            {
                                retStr = "<Authorization><Approved>0</Approved><DisplayMsg>" + xdList[0].InnerXml + "</DisplayMsg>" + receipt + "</Authorization>";
                            }
                            else
                            {
                                retStr = "<Authorization><Approved>0</Approved><DisplayMsg>Declined</DisplayMsg>" + receipt + "</Authorization>";
                            }

                        }
                    }
                    else
                    {
                        throw (new Exception("Response cannot be parsed"));
                    }
                }
                // WriteLog adds its own timestamp, so the logged line carries the date and time
                // twice.
                WriteLog(DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToShortTimeString() + " Response: " + retStr);
                try
                {
                    // If this allocation throws, the error is logged and control falls through to
                    // the final return, which tries to allocate UNAPPROVED instead.
                    return Marshal.StringToCoTaskMemAnsi(retStr);
                }
                catch (Exception ex)
                {
                    WriteLog(DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToShortTimeString() + ": " + ex.Message);
                }
            }
            catch (Exception ex)
            {
                WriteLog(DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToShortTimeString() + ": " + ex.Message);
            }

            return Marshal.StringToCoTaskMemAnsi(UNAPPROVED);
        }

        
        /// <summary>
        /// Dispatches on the first RequestType value. Codes 1 and 8 are approved locally without
        /// contacting the server, 4 is sent as a void, and 5 is declined as unsupported. Any other
        /// code, or a missing RequestType, returns UNAPPROVED. The returned CoTaskMem string must
        /// be freed by the caller.
        /// </summary>
        public static IntPtr Admin(string inputXML)
        {
            XmlDocument xdFull = null;
            XmlNodeList xdList = null;

            string retStr = UNAPPROVED;

            try
            {
                WriteLog("ADMIN inputXML: " + inputXML);
                xdFull = new XmlDocument();
                xdFull.XmlResolver = null;
                xdFull.LoadXml(inputXML);
                xdList = xdFull.GetElementsByTagName("RequestType");
                if (xdList.Count >= 1)
                {
                    if (xdList[0].InnerXml == "1")//Test
                    {
                        retStr = "<Authorization><Approved>1</Approved></Authorization>";
                    }
                    else if (xdList[0].InnerXml == "4")//Void
                    {
                        // Admin does not load settings itself. If no earlier call has loaded them,
                        // ClientID and Location are still empty when the void request is built,
                        // because SendToRenvolia loads the settings only after that request is
                        // complete.
                        retStr = SendVoidToRenvolia(xdFull);
                    }
                    else if (xdList[0].InnerXml == "5")//Refund
                    {
                        retStr = "<Authorization><Approved>0</Approved><DisplayMsg>Request type not supported</DisplayMsg></Authorization>";
                    }
                    else if (xdList[0].InnerXml == "8")//Settlement
                    {
                        retStr = "<Authorization><Approved>1</Approved></Authorization>";
                    }
                }
                return Marshal.StringToCoTaskMemAnsi(retStr);
            }
            catch (Exception ex)
            {
                WriteLog(DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToShortTimeString() + ": Error occurred in CustomPayment.Admin() " + ex.Message);
            }

            return Marshal.StringToCoTaskMemAnsi(UNAPPROVED);
        }

        /// <summary>
        /// Returns UNAPPROVED for every input, and the input is never read. The caller must free
        /// the CoTaskMem string, as with the other entry points.
        /// </summary>
        public static IntPtr Gift(string inputXML)
        {
            string retStr = UNAPPROVED;
            try
            {
                return Marshal.StringToCoTaskMemAnsi(retStr);
            }
            catch (Exception ex)
            {
                WriteLog(DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToShortTimeString() + ": Error occurred in CustomPayment.Gift() " + ex.Message);
            }

            return Marshal.StringToCoTaskMemAnsi(UNAPPROVED);
        }

        /// <summary>
        /// Builds an ACTION_TYPE 30 request from the admin document's TransNum and AuthCode, sends
        /// it, and returns Authorization text instead of a pointer. Exceptions, such as an
        /// unparseable reply, propagate to Admin's catch.
        /// </summary>
        private static string SendVoidToRenvolia(XmlDocument xdFile)
        {
            string dataElementRequired = string.Empty;
            string retFromServer = string.Empty;
            string retStr = string.Empty;
            string receipt = string.Empty;

            if (m_strClientID != string.Empty)
            {
                dataElementRequired = dataElementRequired + "<ClientID>" + m_strClientID + "</ClientID>";
            }
            if (m_strLoc != string.Empty)
            {
                dataElementRequired = dataElementRequired + "<Location>" + m_strLoc + "</Location>";
            }

            // The header is put in front of the ClientID/Location elements built just above, as in
            // Authorize.
            dataElementRequired = "<Trans><REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>30</ACTION_TYPE>" + dataElementRequired;

            XmlNodeList xdList = xdFile.GetElementsByTagName("TransNum");
            if (xdList.Count >= 1)
            {
                dataElementRequired = dataElementRequired + "<REQ_TRANS_ID>" + xdList[0].InnerXml + "</REQ_TRANS_ID>";
            }
            xdList = xdFile.GetElementsByTagName("AuthCode");
            if (xdList.Count >= 1)
            {
                dataElementRequired = dataElementRequired + "<Orig_Auth_Code>" + xdList[0].InnerXml + "</Orig_Auth_Code>";
            }
            dataElementRequired = dataElementRequired + "</TRANS>";
            WriteLog("SendVoidToRenvolia to Renvolia: " + dataElementRequired);
            retFromServer = SendToRenvolia(dataElementRequired);
            WriteLog("SendVoidToRenvolia from renvolia: " + retFromServer);
            // A reply that does not start with TRANS is an error message from SendToRenvolia and
            // is shown as the decline text.
            if (!retFromServer.ToUpper().StartsWith("<TRANS>"))
            {
                retStr = "<Authorization><Approved>0</Approved><DisplayMsg>" +
                    retFromServer + "</DisplayMsg></Authorization>";
            }
            else
            {
                xdFile = new XmlDocument();
                xdFile.XmlResolver = null;
                xdFile.LoadXml(retFromServer);
                xdList = xdFile.GetElementsByTagName("TransRespCode");
                if (xdList.Count >= 1)
                {
                    if (xdList[0].InnerXml == "0")
                    {
                        retStr = "<Authorization><Approved>1</Approved>";
                        retStr += "<DisplayMsg>Approved</DisplayMsg>";

                        // The receipt variable is always empty at this point, so the first
                        // non-blank CustomerReceipt is used. Unlike Authorize, no text is trimmed
                        // after the last line break.
                        xdList = xdFile.GetElementsByTagName("CustomerReceipt");

                        //Only use CustomerReceipt for the receipt
                        if ((xdList.Count >= 1) && (xdList[0].InnerXml.Trim().Length > 0) && (receipt == string.Empty))
                        {
                            receipt = xdList[0].InnerXml;
                        }

                        if (receipt.Trim().Length > 0)
                        {
                            retStr = retStr + "<Receipt>" + receipt + "</Receipt>";
                        }
                        retStr += "</Authorization>";
                    }
                    else
                    {
                        // TransRespMsg is read without a count check. If it is absent, indexing
                        // throws, and Admin returns UNAPPROVED.
                        xdList = xdFile.GetElementsByTagName("TransRespMsg");
                        retStr = "<Authorization><Approved>0</Approved><DisplayMsg>" + xdList[0].InnerXml + "</DisplayMsg>";

                        xdList = xdFile.GetElementsByTagName("CustomerReceipt");

                        //Only display CustomerReceipt for the receipt
                        if ((xdList.Count >= 1) && (xdList[0].InnerXml.Trim().Length > 0) && (receipt == string.Empty))
                        {
                            receipt = xdList[0].InnerXml;
                        }


                        if (receipt.Trim().Length > 0)
                        {
                            retStr = retStr + "<Receipt>" + receipt + "</Receipt>";
                        }
                        retStr += "</Authorization>";
                    }
                }
                else
                {
                    // A TRANS reply with no TransRespCode is reported as a decline with this text,
                    // instead of throwing as Authorize does.
                    retStr = "<Authorization><Approved>0</Approved><DisplayMsg>TransRespCode not found</DisplayMsg></Authorization>";
                }
            }

            WriteLog("SendVoidToRenvolia retStr: " + retStr);
            return retStr;
        }

        /// <summary>
        /// Sends one request and gathers the reply as ASCII text. The result is either data
        /// received from the server or one of two error sentences, which callers tell apart by the
        /// TRANS prefix.
        /// </summary>
        private static string SendToRenvolia(string strPm3Request)
        {
            string dataReceived = string.Empty;
            byte[] ret = new byte[1024];
            int bytesReceived = 0;

            if (m_strPm3Host == string.Empty)
            {
                if (LoadIniData() == false)
                {
                    // Debug is forced on so that this failure is written to the log even when the
                    // settings never turned logging on.
                    m_boolDebug = true;
                    WriteLog("Renvolia server info could not be found");
                    return "Renvolia server info could not be found";
                }
            }

            // The host and port come from the settings. The port stays 0 if the file had no
            // RenvoliaPort.
            TcpClient tcpSock1 = new TcpClient();

            try
            {
                tcpSock1.Connect(m_strPm3Host, m_intPm3Port);

                if (tcpSock1.Connected)
                {
                    // The request is encoded with m_ClienEnc, which is ASCII.
                    tcpSock1.Client.Send(m_ClienEnc.GetBytes(strPm3Request));

                    // The first read blocks until up to 1024 bytes arrive. The code reads on only
                    // if the closing TRANS tag, matched without regard to case, is not yet in the
                    // text.
                    bytesReceived = tcpSock1.Client.Receive(ret);
                    dataReceived = System.Text.Encoding.ASCII.GetString(ret, 0, bytesReceived);

                    if (dataReceived.ToUpper().IndexOf("</TRANS>") < 0)//keep reading till TRANS is parsed
                    {
                        do
                        {
                            bytesReceived = tcpSock1.Client.Receive(ret);
                            if (bytesReceived > 0)
                                dataReceived += System.Text.Encoding.ASCII.GetString(ret, 0, bytesReceived);
                            // Reading stops when the closing tag appears, when Receive returns 0
                            // because the peer closed, or when the socket reports it is
                            // disconnected. The pause spaces out the reads by 100 ms.
                            Thread.Sleep(100);//only needs to wait till data is recieved
                        } while (bytesReceived > 0 && dataReceived.ToUpper().IndexOf("</TRANS>") < 0 && tcpSock1.Client.Connected);
                    }
                }
            }
            catch
            {
                // Any exception, whether on connect, send or receive, discards partial data and
                // returns this message. It does not start with TRANS, so callers show it as the
                // decline text.
                dataReceived = "Renvolia service is not running or no connection could be made.";
                WriteLog(DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToShortTimeString() + ": Error occurred in CustomPayment.SendToRenvolia() " + dataReceived);
            }       
            
            return dataReceived;

        }

        /// <summary>
        /// Appends one timestamped line to a daily file named Renvolia plus yyyyMMdd plus .log, in
        /// the current directory, but only while m_boolDebug is true. Authorize logs its input
        /// before the settings are loaded, so that first message is dropped unless debug is already
        /// on. Write errors are swallowed.
        /// </summary>
        private static void WriteLog(string strMsg)
        {
            try
            {
                if (m_boolDebug)
                {
                    StreamWriter sw = new StreamWriter("Renvolia" + DateTime.Now.Date.ToString("yyyyMMdd") + ".log", true);
                    sw.WriteLine(DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToShortTimeString() + ": " + strMsg);
                    sw.Close();
                }
            }
            catch { }
        }

        /// <summary>
        /// Reads the XML settings file into the static fields and returns false when the file or
        /// RenvoliaHost is missing, or when RenvoliaPort is not an integer. Fields read before a
        /// false return keep their new values.
        /// </summary>
        private static bool LoadIniData()
        {
            string strPath = string.Empty;

            try
            {
                if (Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) != "")
                {
                    strPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Renvolia", "Renvolia", "Renvolia.ini");
                    if (File.Exists(strPath) == false)
                    {
                        strPath = Path.Combine(System.Environment.CurrentDirectory, "Renvolia.ini");
                    }
                }
                else
                {
                    strPath = Path.Combine(System.Environment.CurrentDirectory, "Renvolia.ini");
                }
            }
            catch (Exception)
            {
                strPath = Path.Combine(System.Environment.CurrentDirectory, "Renvolia.ini");
            }

            if (File.Exists(strPath))
            {
                string text = File.ReadAllText(strPath);
                XmlDocument xdFile = new XmlDocument();
                xdFile.XmlResolver = null;

                // Despite the .ini name, the file is parsed as XML, and the first element with
                // each tag name wins.
                xdFile.Load(strPath);

                XmlNodeList xdList = xdFile.GetElementsByTagName("RenvoliaHost");
                if (xdList.Count >= 1)
                {
                    m_strPm3Host = xdList[0].InnerXml;
                }
                else
                {
                    return false;
                }

                xdList = xdFile.GetElementsByTagName("RenvoliaPort");
                if (xdList.Count >= 1)
                {
                    // A missing RenvoliaPort is accepted and leaves the port unchanged, but a
                    // present value that is not an integer makes the load fail after the host has
                    // already been set.
                    if (int.TryParse(xdList[0].InnerXml, out m_intPm3Port) == false)
                    {
                        return false;
                    }
                }
                xdList = xdFile.GetElementsByTagName("ClientID");
                if ((xdList.Count >= 1) && (xdList[0].InnerXml.Trim().Length > 0))
                {
                    m_strClientID = xdList[0].InnerXml.Trim();
                }
                xdList = xdFile.GetElementsByTagName("Location");
                if ((xdList.Count >= 1) && (xdList[0].InnerXml.Trim().Length > 0))
                {
                    m_strLoc = xdList[0].InnerXml.Trim();
                }
                xdList = xdFile.GetElementsByTagName("Debug");
                if ((xdList.Count >= 1) && (xdList[0].InnerXml.Trim().Length > 0))
                {
                    // Accepts "true" or "false" in any case. Any other value turns debug off,
                    // because TryParse writes false on failure.
                    bool.TryParse(xdList[0].InnerXml.Trim(), out m_boolDebug);
                }

                // ClientID and Location count only as a pair. If either is missing, both are
                // cleared, so requests carry neither.
                if (m_strClientID == string.Empty || m_strLoc == string.Empty)
                {
                    m_strClientID = string.Empty;
                    m_strLoc = string.Empty;
                }
            }
            else
            {
                return false;
            }


            return true;
        }

        /// <summary>
        /// The empty host doubles as the "settings not loaded" flag that Authorize and
        /// SendToRenvolia check. All five fields are static, so every call in the process shares
        /// one configuration.
        /// </summary>
        private static string m_strPm3Host = string.Empty;
        private static int m_intPm3Port = 0;
        private static string m_strClientID = string.Empty;
        private static string m_strLoc = string.Empty;
        private static bool m_boolDebug = false;
        /// <summary>
        /// Used only to encode outgoing requests. Replies are always decoded with Encoding.ASCII
        /// directly.
        /// </summary>
        private static System.Text.Encoding m_ClienEnc = System.Text.Encoding.ASCII;


    }
}
