/*
 * Translates between a point-of-sale request format and the XML transaction format of the host
 * service, as an AbstractConverter subclass. FromInputMessage parses the native request with
 * TenderRetailCanadaRequest, maps its transaction type to an action code and builds a TRANS XML
 * string with the amount in cents. ToOutputMessage works the other way: it deserializes the host's
 * XML reply with ProcessorResponseParam, turns cent amounts back into two-decimal strings and
 * fills a TenderRetailCanadaResponse, whose NativePOSMessage is returned. The constructor reads
 * the BelriRenPort setting from the same config file that Program reads. All four framing
 * indicators are empty, so messages carry no start or end markers.
 */
using System;
using System.Globalization;
using System.IO;
using System.Text;
using System.Xml;
using ZenbeVia;
using BeldeTra.POS.ThirdPartyPOS;
using WelbeRioTool;

namespace BelriRen
{
    class Converter_TenderRetail : AbstractConverter
    {
        static string m_strTransNo = string.Empty;
        /// <summary>
        /// Listening port text read from the BelriRenPort setting by ReadSetting; it is kept as a
        /// string and not parsed in this class.
        /// </summary>
        string m_strSvrPort;

        string m_strDefaultLocCode = string.Empty;
        string m_strDefaultRegCode = string.Empty;
        string m_strTermOpID = string.Empty;
        ZenbeVia.RenvoliaRegisterIP[] m_PTreeIP = new ZenbeVia.RenvoliaRegisterIP[0];
        private System.Collections.Generic.List<receipt> m_Receipts = new System.Collections.Generic.List<receipt>();

        public Converter_TenderRetail(string Pm3host, int Pm3Port)
            : base(Pm3host, Pm3Port)
        {
            // Runs during construction, so a missing config file makes the constructor throw;
            // Program.Main builds converters inside its try block and logs that exception.
            ReadSetting();
        }

        public override System.Text.Encoding ClientEncoding
        {
            // iso-8859-1 is a single-byte encoding, so each byte from the client maps to exactly
            // one character; Program copies this value into the server's ClientEncode.
            get { return Encoding.GetEncoding("iso-8859-1"); }
        }

        /// <summary>
        /// Finds the config file the same way Program.ReadSetting does. It tries the common
        /// application data subfolder first and falls back to the current directory when that file
        /// is absent, the folder path is empty, or building the path throws.
        /// </summary>
        private void ReadSetting()
        {
            XmlNodeList xNodePode;
            string fName = string.Empty;

            try
            {
                if (Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) != "")
                {
                    fName = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\\Renvolia\\Renvolia\\Renvolia.ini";

                    if (!File.Exists(fName))
                    {
                        fName = Environment.CurrentDirectory + "\\Renvolia.ini";
                    }
                }
                else
                {
                    fName = Environment.CurrentDirectory + "\\Renvolia.ini";
                }
            }
            catch (Exception ex)
            {
                //Got a security error trying to build path to program data folder, log error and then use current path
                WelbeRioLogger.WriteLog(WelbeRioLogger.LogType.ERROR, ex.Message);

                fName = Environment.CurrentDirectory + "\\Renvolia.ini";
            }

            if (File.Exists(fName))
            {
                // The raw text is kept so the tag can still be pulled out when XML parsing fails.
                string strConfigData = File.ReadAllText(fName);

                XmlDocument xConfigSettings = new XmlDocument();
                try
                {
                    // A malformed file leaves the document empty, and the XmlException is
                    // swallowed so the raw-text fallback below can still find the port.
                    xConfigSettings.Load(fName);
                }
                catch (XmlException)
                {
                }

                // If several BelriRenPort elements exist, the first one wins.
                xNodePode = xConfigSettings.GetElementsByTagName("BelriRenPort");
                if (xNodePode.Count >= 1)
                {
                    m_strSvrPort = xNodePode[0].InnerXml;
                }
                else
                {
                    // Reached when XML parsing failed or the element is absent; the tag is
                    // searched for in the raw file text instead.
                    m_strSvrPort = MsgTool.GetXMLTagValue(strConfigData, "BelriRenPort");
                }
            }
            else
            {
                // Thrown out of the constructor, so no converter is built.
                throw (new Exception("Configuration file is missing"));
            }
        }

        /// <summary>
        /// All four indicators return empty text and their setters ignore assignments, so the
        /// server frames this converter's messages with nothing.
        /// </summary>
        public override string InputMsgEndIndicator
        {
            get
            {
                return "";
            }
            set
            {
            }
        }

        public override string InputMsgStartIndicator
        {
            get
            {
                return "";
            }
            set
            {
            }
        }

        public override string OutputMsgEndIndicator
        {
            get
            {
                return "";
            }
            set
            {
            }
        }

        public override string OutputMsgStartIndicator
        {
            get
            {
                return "";
            }
            set
            {
            }
        }

        public override string TimeOutError
        {
            get
            {
                // Because the output indicators are empty, the result is just the XML declaration
                // followed by the ErrorCode -1 and ResultText elements, with no enclosing root
                // element.
                return "<?xml version=\"1.0\" standalone=\"yes\"?>"
                                + OutputMsgStartIndicator
                                + "<ErrorCode>-1</ErrorCode><ResultText>Time out</ResultText>"
                                + OutputMsgEndIndicator;
            }
            set
            {
            }
        }

        /// <summary>
        /// Converts one native request into the host's TRANS XML. ClInfo supplies the source IP
        /// placed in IP_ADDRESS; OrigAmt is neither read nor written here.
        /// </summary>
        public override string FromInputMessage(string nativeRequest, ref RoutingInfo ClInfo, ref string OrigAmt)
        {
            TenderRetailCanadaRequest tr = new TenderRetailCanadaRequest(nativeRequest);
            double val = 0.0d;
            int iAmount = 0;
            string act = string.Empty;
            bool refund = false;

            // A failed parse leaves val at 0, so an unreadable amount is sent as AMOUNT 0 rather
            // than raising an error. The en-US culture fixes '.' as the decimal point.
            double.TryParse(tr.Amount, NumberStyles.Any, new CultureInfo("en-US"), out val);

            // Converts dollars to cents. Convert.ToInt32 rounds to the nearest integer instead of
            // truncating, so small binary errors in val * 100 don't drop a cent: 12.34 gives 1234.
            // Amounts above 21474836.47 overflow Int32 and throw.
            iAmount = Convert.ToInt32(val * 100d);

            // Two type codes map to each action: 00 and 01 give 00, 40 and 41 give 10, and 30 and
            // 31 give 30 and mark a refund. Any other type leaves act empty, so ACTION_TYPE is
            // sent blank instead of being rejected.
            switch (tr.TransactionType)
            {
                case "00":
                case "01": 
                    {
                        act = "00";
                        break;
                    }
                case "40":
                case "41":
                    {
                        act = "10";
                        break;
                    }
                case "30":
                case "31":
                    {
                        refund = true;
                        act = "30";
                        break;
                    }
            }
               
            //<TRANS>
            //<REQUEST_TYPE>00</REQUEST_TYPE>
            //<ACTION_TYPE>00</ACTION_TYPE>
            //<REQ_TRANS_ID>123</REQ_TRANS_ID>
            //<AMOUNT>1000</AMOUNT>
            //<LOCATION/>
            //<REGISTER/>
			//<ORIG_AUTH_CODE>456</ORIG_AUTH_CODE>
            //<CASHIER>John Doe</CASHIER>
            //<IP_ADDRESS>127.0.0.1</IP_ADDRESS>
            //</TRANS>
            if (refund)
            {
                // Only refunds carry ORIG_AUTH_CODE, filled from the request's AuthNumber;
                // otherwise both strings are the same. REQUEST_TYPE is always 00, and LOCATION and
                // REGISTER are always empty. Field values are inserted as raw text.
                return @"<TRANS><REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>" + act + @"</ACTION_TYPE><REQ_TRANS_ID>" + tr.CheckNumber + @"</REQ_TRANS_ID><AMOUNT>" + iAmount + @"</AMOUNT><LOCATION></LOCATION><REGISTER></REGISTER><ORIG_AUTH_CODE>" + tr.AuthNumber + @"</ORIG_AUTH_CODE><CASHIER>" + tr.Cashier + @"</CASHIER><IP_ADDRESS>" + ClInfo.SourceIP + @"</IP_ADDRESS></TRANS>"; 
            }
            else
            {
			    return @"<TRANS><REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>" + act + @"</ACTION_TYPE><REQ_TRANS_ID>" + tr.CheckNumber + @"</REQ_TRANS_ID><AMOUNT>" + iAmount + @"</AMOUNT><LOCATION></LOCATION><REGISTER></REGISTER><CASHIER>" + tr.Cashier + @"</CASHIER><IP_ADDRESS>" + ClInfo.SourceIP + @"</IP_ADDRESS></TRANS>";
            }
        }

        /// <summary>
        /// Builds the POS reply from the host's response XML by copying ProcessorResponseParam
        /// fields into a TenderRetailCanadaResponse. ClInfo and OrigAmt are not used.
        /// </summary>
        public override string ToOutputMessage(string responseXml, RoutingInfo ClInfo, string OrigAmt)
        {
            TenderRetailCanadaResponse tResponse = new TenderRetailCanadaResponse();
            ProcessorResponseParam pr = new ProcessorResponseParam();
            decimal oAmt, oSur, oTip, oCash;

            pr.DeSerializeXMLResponse(responseXml);

            oAmt = 0;
            // Host amounts are in cents. Any comma becomes a point before parsing, then the value
            // is divided by 100, so "1234" becomes 12.34. If parsing fails, TryParse writes 0 and
            // the division is skipped, leaving 0.
            if (decimal.TryParse(pr.ProcessAmt.Replace(",", "."), NumberStyles.Any, new CultureInfo("en-US"), out oAmt))
            {
                oAmt = oAmt / 100;
            }

            oSur = 0;
            // Surcharge, tip and cash back go through the same cents-to-decimal step as the
            // processed amount.
            if (decimal.TryParse(pr.Surcharge.Replace(",", "."), NumberStyles.Any, new CultureInfo("en-US"), out oSur))
            {
                oSur = oSur / 100;
            }

            oTip = 0;
            if (decimal.TryParse(pr.TipAmt.Replace(",", "."), NumberStyles.Any, new CultureInfo("en-US"), out oTip))
            {
                oTip = oTip / 100;
            }

            oCash = 0;
            if (decimal.TryParse(pr.CashBack.Replace(",", "."), NumberStyles.Any, new CultureInfo("en-US"), out oCash))
            {
                oCash = oCash / 100;
            }

            tResponse.Account = ParseAccountType(pr.Account);
            tResponse.AID = pr.EmvAid;
            tResponse.AIP = pr.EMVAIP;
            tResponse.AppLabel = pr.EMVAppLabel;
            tResponse.ApprovalCode = pr.ProviderTransID;
            // N2 with en-US gives exactly two decimals and comma grouping, so 1234.5 becomes
            // "1,234.50".
            tResponse.ApprovedAmount = oAmt.ToString("N2", new CultureInfo("en-US"));
            tResponse.ATC = pr.EMVATC;
            tResponse.CardEntryMethod = ParseCardEntryMode(pr.CardEntryMode);
            tResponse.CardLanguage = ParseLanguage(pr.CustLang);
            tResponse.CardNumber = pr.CardNo;
            tResponse.CardType = ParseCardType(pr.CardCodePT);
            tResponse.CashBack = oCash.ToString("N2", new CultureInfo("en-US"));
            tResponse.DisplayText = pr.HostRespText;
            tResponse.IAD = pr.EMVIAD;
            tResponse.InvoiceNumber = pr.InvoiceNo;
            tResponse.Sequence = pr.SequenceNumber;
            tResponse.Surcharge = oSur.ToString("N2", new CultureInfo("en-US"));
            tResponse.TerminalId = pr.TermID;
            tResponse.Tip = oTip.ToString("N2", new CultureInfo("en-US"));
            // Date and time come from the local clock at the moment of conversion, not from the
            // host reply. They use Program's m_DateFormat and m_TimeFormat, which the config can
            // override.
            tResponse.TransactionDate = DateTime.Now.ToString(Program.m_DateFormat);
            tResponse.TransactionStatus = ParseTransactionStatus(pr.ResponseCode);
            tResponse.TransactionTime = DateTime.Now.ToString(Program.m_TimeFormat);
            tResponse.TVR = pr.EmvTvr;
            tResponse.ReceiptCustomer = pr.CustomerReceipt;
            tResponse.ReceiptMerchant = pr.MerchantReceipt;

            // Each flag is true only when ResponseCode equals that enum member's integer written
            // as a decimal string; any other code leaves all three flags false.
            tResponse.IsApproved = pr.ResponseCode.Equals(((int)ProcessorResponseCode.Approved).ToString());
            tResponse.IsCancelled = pr.ResponseCode.Equals(((int)ProcessorResponseCode.UserCancel).ToString());
            tResponse.IsDeclined = pr.ResponseCode.Equals(((int)ProcessorResponseCode.Declined).ToString());
            bool bReq = false;
            // SignatureReq must read "true" or "false" in any letter case; anything else parses as
            // false. The bool is then sent as "1" or "0".
            bool.TryParse(pr.SignatureReq, out bReq);
            tResponse.SignatureRequired = Convert.ToInt32(bReq).ToString();

            return tResponse.NativePOSMessage;
        }

        /// <summary>
        /// Account codes "2" and "1" map to fixed labels; any other value, including null, falls
        /// back to the default label.
        /// </summary>
        string ParseAccountType(string accountType)
        {
            if (accountType == "2")
            {
                return "CHEQUING [49]";
            }
            else if (accountType == "1")
            {
                return "SAVINGS [50]";
            }
            else
            {
                return "DEFAULT [48]";
            }
        }

        /// <summary>
        /// Both S and A count as swiped, and an unknown or missing mode also falls back to the
        /// swiped label.
        /// </summary>
        string ParseCardEntryMode(string cardEntryMode)
        {
            if (cardEntryMode == "S" || cardEntryMode == "A")
            {
                return "SWIPED [49]";
            }
            else if (cardEntryMode == "I")
            {
                return "ICC [53]";
            }
            else if (cardEntryMode == "C")
            {
                return "TAP_ICC [51]";
            }
            else if (cardEntryMode == "M")
            {
                return "MANUAL [50]";
            }

            return "SWIPED [49]";
        }

        /// <summary>
        /// Known brand names map to fixed labels, and three brands map to an empty string. The
        /// listed names such as CASH share the default branch with unknown names, which returns the
        /// input unchanged, so null comes back as null.
        /// </summary>
        string ParseCardType(string cardType)
        {
            switch (cardType)
            {
                case "AMEX":
                    {
                        return "AMEX [51]";
                    }

                case "BLANCHE":
                    {
                        return "";
                    }

                case "DEBIT":
                    {
                        return "DEBIT [60]";
                    }

                case "DINERS":
                    {
                        return "DINERS [54]";
                    }

                case "DISCOVER":
                    {
                        return "DISCOVER [52]";
                    }

                case "JCB":
                    {
                        return "JCB [55]";
                    }

                case "LASER":
                    {
                        return "";
                    }

                case "M/C":
                    {
                        return "MC [49]";
                    }

                case "UNIONPAY":
                    {
                        return "";
                    }

                case "VISA":
                    {
                        return "VISA [50]";
                    }

                case "ACCORDD":
                case "CASH":
                case "ENROUTE":
                case "REVOLUTION":
                default:
                    {
                        return cardType;
                    }
            }
        }

        /// <summary>
        /// Only "FRA" gives the French label; every other code, including null, gives English.
        /// </summary>
        string ParseLanguage(string languageCode)
        {
            if (languageCode == "ENG")
            {
                return "ENGLISH [48]";
            }
            else if (languageCode == "FRA")
            {
                return "FRENCH [49]";
            }
            else
            {
                return "ENGLISH [48]";
            }
        }

        /// <summary>
        /// Uses the same test as IsApproved: only the Approved code yields the first label, and
        /// every other code yields the second.
        /// </summary>
        string ParseTransactionStatus(string transStatus)
        {
            return transStatus == ((int)ProcessorResponseCode.Approved).ToString() ? "1 [49]" : "0 [48]";
        }
    }
}
