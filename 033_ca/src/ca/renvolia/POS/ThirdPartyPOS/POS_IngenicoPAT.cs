/*
 * Connects a payment terminal's table and check requests to a restaurant POS over TCP, in one of
 * two message layouts chosen by the restaurant type string given at construction. ProcessRequest
 * hands the request to SendRequestToPOS, which builds the native message through
 * POSRequestToNativeFormat, opens a connection with a one-second connect limit, and sends the
 * message either on the raw socket or over TLS with a client certificate loaded from resources.
 * When a reply is wanted, its five-character length header is read first, and the body is passed
 * to ParseResponse, which turns it into POSTable and POSCheck objects. Type-1 parsing sets the
 * static AbstractPOS.PosAmountsInDecimalFormat flag, and the type-1 payment post reads it later,
 * so the amount format learnt from an earlier lookup reply decides how a later payment is written.
 */
using System;
using System.IO;
using System.Linq;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Security.Authentication;
using System.Text;
using System.Xml;
using ca.renvolia.paymentprocessors.Ingenico;
using ca.renvolia.POS;
using BeldeTra;
using PayLTool;
using BeldeTra.Properties;


namespace ca.renvolia.POS.ThirdPartyPOS
{
    /// <summary>
    /// POS adapter whose request building and reply parsing both branch on
    /// _ingenicoPATRestaurantType, while the transport in SendRequestToPOS is shared by both
    /// layouts.
    /// </summary>
    class POS_IngenicoPAT : AbstractPOS, IPOS
    {
        /// <summary>
        /// Selects the message layout: "4" uses the tagged type-4 format in both directions; "1"
        /// and "PIXEL" build type-1 requests; any value other than "4" parses replies as type 1.
        /// </summary>
        private string _ingenicoPATRestaurantType = "1";

        public POS_IngenicoPAT() : base()
        {

        }
        
        /// <summary>
        /// Chains to the parameterless constructor first, so base setup runs before the type is
        /// replaced.
        /// </summary>
        public POS_IngenicoPAT(string ingenicoPATRestaurantType) : this()
        {
            _ingenicoPATRestaurantType = ingenicoPATRestaurantType;
        }

        /// <summary>
        /// Public entry point; everything it returns comes from SendRequestToPOS.
        /// </summary>
        public POSResponse ProcessRequest(POSRequest request)
        {
            return SendRequestToPOS(request);
        }

        /// <summary>
        /// Replies for "PIXEL", "1" and any unknown type all take the type-1 parser.
        /// </summary>
        protected override POSResponse ParseResponse(POSRequest request, object posResponseData)
        {
            switch (_ingenicoPATRestaurantType)
            {
                case "4" :
                    return ParseResponse_RestaurantType4(posResponseData);

                default :
                    return ParseResponse_RestaurantType1(request, posResponseData);
            }

        }


        /// <summary>
        /// Reads a type-1 reply from a byte array and groups its checks by table number. A
        /// non-byte[] argument fails the cast inside the try and ends as ERROR_UNSPECIFIED.
        /// </summary>
        protected POSResponse ParseResponse_RestaurantType1(POSRequest request, object posResponseData)
        {
            POSResponse _posResponse = new POSResponse();

            try
            {
                // The raw reply is decoded as ASCII twice, once for the log and once for the
                // parser, so non-ASCII bytes become '?' in both.
                PayLLogger.WriteCommMsg("BeldeTra.POS_IngenicoPAT.ParseResponse: Response: " + Encoding.ASCII.GetString((byte[])posResponseData), GlobalParams.PAYLSetup.logTablePay);
                IngenicoPATType1POSRequestResponse nativeResponse = new IngenicoPATType1POSRequestResponse(Encoding.ASCII.GetString((byte[])posResponseData));
                // The flag is true when any check balance contains a '.', e.g. "12.50". It is
                // static and shared, so it stays in force for later payment posts until another
                // type-1 reply is parsed.
                AbstractPOS.PosAmountsInDecimalFormat = nativeResponse.Checks.Any(x => x.Balance.Contains("."));

                // A numeric error code is stored and parsing then carries on into the checks. Only
                // a code that does not convert to an integer ends the method early through the
                // catch below.
                if (!String.IsNullOrWhiteSpace(nativeResponse.ErrorCode))
                {
                    try
                    {
                        // The integer is cast to ResultCodes without a range check, so a value
                        // with no named member is still stored as-is.
                        _posResponse.ErrorCode = (ResultCodes)Convert.ToInt32(nativeResponse.ErrorCode);
                    }
                    catch
                    {
                        // Reached only when ErrorCode is non-blank and not numeric; the Result
                        // text then picks the code, and the response is returned with no tables.
                        if (!String.IsNullOrWhiteSpace(nativeResponse.Result))
                        {
                            switch (nativeResponse.Result)
                            {
                                case "808" :
                                    _posResponse.ErrorCode = ResultCodes.ERROR_NOTABLESFORSERVER;
                                    break;

                                case "831":
                                    _posResponse.ErrorCode = ResultCodes.ERROR_SERVERNOTFOUND;
                                    break;

                                default :
                                    _posResponse.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
                                    break;
                                
                            }
                        }
                        else
                        {
                            _posResponse.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
                        }
                        return _posResponse;
                    }
                }

                if (nativeResponse.Checks.Count > 0)
                {
                    // Parse checks
                    foreach (IngenicoPATType1POSRequestResponse.ExternalCheck nativeCheck in nativeResponse.Checks)
                    {
                        // Tracks whether posTable came from the response, so that only new tables
                        // are appended at the end of the loop.
                        bool tableExists = true;

                        POSTable posTable = null;

                        // Find if matching table is already added to POSResponse
                        posTable = _posResponse.Tables.Find(x => x.tableNumber == nativeCheck.Table);

                        if (posTable == null)
                        {
                            tableExists = false;
                            posTable = new POSTable();
                            posTable.tableName = nativeCheck.TableName;
                        }

                        posTable.tableNumber = nativeCheck.Table;

                        // Overwritten for each check, so TableNumber ends as the table of the last
                        // check in the reply.
                        _posResponse.TableNumber = nativeCheck.Table;

                        POSCheck posCheck = new POSCheck();

                        // POS might be sending amounts in decimals while other times in cents
                        if (AbstractPOS.PosAmountsInDecimalFormat)
                        {
                            // Decimal balances are scaled to cents, e.g. "12.50" gives 1250.
                            // Convert.ToInt32 rounds to the nearest integer rather than
                            // truncating.
                            posCheck.amount = Convert.ToInt32(Convert.ToDouble(nativeCheck.Balance) * 100);
                        }
                        else
                        {
                            // Cent balances convert directly. A value such as "12.50" here would
                            // throw and be caught by the outer handler.
                            posCheck.amount = Convert.ToInt32(nativeCheck.Balance);
                        }
                        
                        posCheck.label = nativeCheck.CheckName;
                        posCheck.number = nativeCheck.CheckNumber;

                        try
                        {
                            PayLLogger.WriteCommMsg("Attempting to parse Seat # from Check description", GlobalParams.PAYLSetup.logTablePay);
                            // Seat parsing is best-effort. Names of 10 characters or fewer, or
                            // blank names, leave seat at its default.
                            if (!String.IsNullOrWhiteSpace(nativeCheck.CheckName) && nativeCheck.CheckName.Length > 10)
                            {
                                PayLLogger.WriteCommMsg("Check name greater than 10 characters", GlobalParams.PAYLSetup.logTablePay);
                                char[] checkNameChars = nativeCheck.CheckName.ToCharArray();

                                // Needs exactly two '/' characters and a '#' that is not the first
                                // character. For "Guest 1/2/ #3 Joe", the text after '#' is "3
                                // Joe", it is cut at the space to "3", and seat becomes 3.
                                if (checkNameChars.Count(c => object.Equals(c, '/')) == 2 && nativeCheck.CheckName.IndexOf("#") > 0)
                                {
                                    PayLLogger.WriteCommMsg("Contains two FORWARD SLASHES and contains #", GlobalParams.PAYLSetup.logTablePay);
                                    String seatString = nativeCheck.CheckName.Substring(nativeCheck.CheckName.IndexOf("#") + 1);
                                    // If no space follows the '#', IndexOf returns -1, Substring
                                    // throws, and the catch logs it. The check is still added,
                                    // without a seat.
                                    seatString = seatString.Substring(0, seatString.IndexOf(" ")).Trim();

                                    // All() is true for an empty string, so "# " reaches
                                    // Int32.Parse("") and throws into the catch below.
                                    if (seatString.All(c => Char.IsDigit(c)))
                                    {
                                        posCheck.seat = Int32.Parse(seatString);
                                    }
                                    PayLLogger.WriteCommMsg("Parsing successful", GlobalParams.PAYLSetup.logTablePay);
                                }
                            }
                        }
                        catch (Exception _ex)
                        {
                            PayLLogger.WriteCommMsg(String.Format("Attempting to parse Seat # from Check description EXCEPTION => {0}", _ex.ToString()));
                        }


                        posCheck.tableLabel = nativeCheck.TableName;
                        posCheck.tableNumber = nativeCheck.Table;

                        // POS might be sending amounts in decimals while other times in cents
                        // Tax
                        try
                        {
                            // Tax is added into amount in the same unit as the balance, e.g.
                            // balance "20.00" and tax "2.60" give 2000 + 260 = 2260. A tax that
                            // does not parse leaves TryParse at 0, so nothing is added.
                            if (AbstractPOS.PosAmountsInDecimalFormat)
                            {
                                double taxAmount = 0;
                                Double.TryParse(nativeCheck.Tax, out taxAmount);
                                posCheck.amount += Convert.ToInt32(taxAmount * 100);

                                // taxAmount is filled only when TipOnPretax is set, so that
                                // setting decides whether the check carries its tax separately.
                                if (GlobalParams.PAYLSetup.TipOnPretax)
                                {
                                    posCheck.taxAmount = Convert.ToInt32(taxAmount * 100);
                                }
                            }
                            else
                            {
                                int taxAmount = 0;
                                Int32.TryParse(nativeCheck.Tax, out taxAmount);
                                posCheck.amount += taxAmount;

                                if (GlobalParams.PAYLSetup.TipOnPretax)
                                {
                                    posCheck.taxAmount = taxAmount;
                                }
                            }
                        }
                        catch (Exception _syex)
                        {
                            PayLLogger.WriteCommMsg("BeldeTra.POS_IngenicoPAT.ParseResponse: Exception parsing Tax => " + _syex.ToString());
                        }
                       
                        // Every check gets the reply-level server number, not a per-check value.
                        posCheck.server = nativeResponse.ServerNumber;

                        posTable.checks.Add(posCheck);
                        if(posTable != null)
                        {
                            posCheck.tableNumber = posTable.tableNumber;
                        }

                        // New tables are appended only after their first check is added, so a
                        // table whose parsing threw earlier in the loop is left out.
                        if (!tableExists)
                        {
                            _posResponse.Tables.Add(posTable);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure returns ERROR_UNSPECIFIED, but tables and checks parsed before the
                // failure stay in the response.
                PayLLogger.WriteCommMsg("BeldeTra.POS_IngenicoPAT.ParseResponse: Exception => " + ex.ToString());
                _posResponse.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
            }

            return _posResponse;
        }

        /// <summary>
        /// Parses a type-4 tagged reply, given either as a string or as ASCII bytes, into tables
        /// and checks. Every exception is swallowed, and whatever was built so far is returned.
        /// </summary>
        protected POSResponse ParseResponse_RestaurantType4(object posResponseData)
        {
            var pr = new POSResponse();
            // The 'as string' test lets a string be passed straight through; anything else must be
            // a byte[], or the cast throws before the try.
            string rawIngenicoData = posResponseData as string ?? Encoding.ASCII.GetString((byte[])posResponseData);
            try
            {
                var ingenicoResponse = new IngenicoProcessorResponse();
                // ParseMessage runs on the full text first; the tag loop below then overwrites the
                // listed fields from the same text.
                ingenicoResponse.ParseMessage(rawIngenicoData);
                PayLLogger.WriteCommMsg("Message from POS: " + rawIngenicoData, GlobalParams.PAYLSetup.logTablePay);
                #region parsing
                // The first 12 characters are dropped before splitting on '<'. A shorter message
                // throws and yields an empty response.
                rawIngenicoData = rawIngenicoData.Substring(12);
                // Each piece is turned back into a "<NAME>value" string, e.g. "<MTYPE>TAG" for
                // setVal to split.
                var dataTags = rawIngenicoData.Split('<')
                    .Where(x => !string.IsNullOrEmpty(x)).Select(x => "<" + x).ToList();
                var tableData = string.Empty;
                Action<string> setVal = (x) =>
                {
                    // Splits "<TTYPE>61" into ["TTYPE", "61"]. A piece with no '>' or more than
                    // one is ignored, as are unknown tag names.
                    var parts = x.TrimStart('<').Split('>');
                    if (parts.Length != 2)
                        return;
                    switch (parts[0].ToUpper())
                    {
                        case "MTYPE":
                            ingenicoResponse.MTYPE = parts[1];
                            break;
                        case "SRC":
                            ingenicoResponse.SRC = parts[1];
                            break;
                        case "DEST":
                            ingenicoResponse.DEST = parts[1];
                            break;
                        case "ACT":
                            ingenicoResponse.ACT = parts[1];
                            break;
                        case "VER":
                            ingenicoResponse.VER = parts[1];
                            break;
                        case "TTYPE":
                            ingenicoResponse.TTYPE = parts[1];
                            break;
                        case "TINFO":
                            // TINFO is not stored on the response; its value feeds the table
                            // reader below.
                            tableData = parts[1];
                            break;
                        case "DEPT":
                            ingenicoResponse.DEPT = parts[1];
                            break;
                        case "TSN":
                            ingenicoResponse.TSN = parts[1];
                            break;
                        case "POS":
                            ingenicoResponse.POS = parts[1];
                            break;
                        case "SEQ":
                            ingenicoResponse.SEQ = parts[1];
                            break;
                        case "MID":
                            ingenicoResponse.MID = parts[1];
                            break;
                        case "TID":
                            ingenicoResponse.TID = parts[1];
                            break;
                        case "TENAM":
                            ingenicoResponse.TENAM = parts[1];
                            break;
                        case "UTBID":
                            ingenicoResponse.UTBID = parts[1];
                            break;
                        case "BATCH":
                            ingenicoResponse.BATCH = parts[1];
                            break;
                        case "DATE":
                            ingenicoResponse.DATE = parts[1];
                            break;
                        case "TIME":
                            ingenicoResponse.TIME = parts[1];
                            break;
                    }
                };
                dataTags.ForEach(x => setVal(x));
                Func<string> getTableData = () =>
                {
                    // Returns the text up to the next 0x1C separator and removes it plus the
                    // separator from tableData, e.g. "12\x1cPatio\x1c…" returns "12" and leaves
                    // "Patio\x1c…". With no separator left, IndexOf gives -1 and Substring throws,
                    // which ends parsing.
                    var data = tableData.Substring(0, tableData.IndexOf('\x001c'));
                    tableData = tableData.Substring(data.Length + 1);
                    return data;
                };
                // Runs at least once, so a reply with no TINFO throws on the first read and
                // returns an empty response.
                do
                {
                    POSTable tbl;
                    string tableName = string.Empty, checkCounter;
                    // Each table record is table number, name and check count, followed by that
                    // many checks.
                    string tableNo = getTableData();
                    tableName = getTableData();
                    checkCounter = getTableData();
                    // Repeated table numbers add their checks to the table already in the
                    // response.
                    tbl = pr.Tables.FirstOrDefault(x => x.tableNumber == tableNo);
                    if (tbl == null)
                    {
                        tbl = new POSTable()
                        {
                            tableName = tableName,
                            tableNumber = tableNo
                        };
                    }
                    int chk;
                    // A count that does not parse becomes 0, so the table is added with no checks.
                    Int32.TryParse(checkCounter, out chk);
                    for (int i = 0; i < chk; i++)
                    {
                        int amt = 0,
                            tipAmt = 0;

                        var newChk = new POSCheck();
                        // Each check uses three fields in order: number, amount and tip. Amounts
                        // are taken as integers, with no decimal handling; a field that does not
                        // parse becomes 0.
                        newChk.number = getTableData();

                        int.TryParse(getTableData(), out amt);
                        int.TryParse(getTableData(), out tipAmt);
                        newChk.amount = amt;
                        newChk.tipAmount = tipAmt;
                        tbl.checks.Add(newChk);
                    }
                    // Contains compares by reference, so it is false only for a table made in this
                    // pass.
                    if (!pr.Tables.Contains(tbl))
                    {
                        pr.Tables.Add(tbl);
                    }
                } while (!string.IsNullOrWhiteSpace(tableData));
                #endregion parsing
            }
            catch (Exception)
            {
            }
            return pr;
        }

        /// <summary>
        /// Any restaurant type other than "1", "4" or "PIXEL" yields null, and SendRequestToPOS
        /// then fails while encoding it, ending in ERROR_UNSPECIFIED.
        /// </summary>
        protected override object POSRequestToNativeFormat(POSRequest request)
        {
            switch (_ingenicoPATRestaurantType)
            {
                case "1" :
                    return POSRequestToNativeFormat_RestaurantType1(request);

                case "4":
                    return POSRequestToNativeFormat_RestaurantType4(request);

                case "PIXEL" :
                    return POSRequestToNativeFormat_RestaurantType1(request);

                default :
                    return null;
            }
        }


        /// <summary>
        /// Builds type-1 text. A payment post is a serialized Brivivo.POSRequest; every other
        /// transaction is the IngenicoPATType1POSRequestResponse XML with a five-digit length
        /// prefix.
        /// </summary>
        public object POSRequestToNativeFormat_RestaurantType1(POSRequest request)
        {
            string req;
            if (request.TransactionCode == POSRequest.TransactionCodes.PostPaymentToPOS)
            {
                Brivivo.POSRequest postPayment = new Brivivo.POSRequest();

                uint iFile = 0;
                // The interface file number is advanced before it is read, so each post takes a
                // new id. uint.Parse throws if the stored value is not numeric.
                BeldeTra.GlobalParams.TABLEPAYSetup.IncrementFile();
                iFile = uint.Parse(BeldeTra.GlobalParams.TABLEPAYSetup.InterfaceFileNum);
                postPayment.POSDefaultInfo = new Brivivo.POSRequestPOSDefaultInfo();
                postPayment.Ident = new Brivivo.TrnIdent();
                postPayment.Payment = new Brivivo.POSRequestPayment();
                postPayment.Auth = new Brivivo.POSRequestAuth();
                postPayment.Ident.id = iFile;
                postPayment.Ident.termserialno = request.TerminalSerialNumber;
                postPayment.Ident.ttype = "46";
                postPayment.POSDefaultInfo.server = request.Server;

                long table = 0;
                // Table and check are set only when they parse as whole numbers; otherwise they
                // keep their defaults.
                if (long.TryParse(request.Table, out table))
                {
                    postPayment.POSDefaultInfo.table = table;
                }

                long check = 0;
                if (long.TryParse(request.Check, out check))
                {
                    postPayment.POSDefaultInfo.check = check;
                }

                postPayment.Payment.edc = 0;
                long pamt = 0, tamt = 0, cback = 0, schrg = 0;

                // Payment amounts are parsed as whole numbers of cents; any that fail to parse are
                // sent as 0.
                long.TryParse(request.PaymentResponse.ApprovedAmount, out pamt);
                long.TryParse(request.PaymentResponse.Tip, out tamt);
                long.TryParse(request.PaymentResponse.CashBack, out cback);
                long.TryParse(request.PaymentResponse.Surcharge, out schrg);

                postPayment.Payment.pamt = pamt;
                postPayment.Payment.cback = cback;
                postPayment.Payment.schrg = schrg;
                postPayment.Payment.tamt = tamt;
                postPayment.Payment.acct = request.PaymentResponse.CardNumber;
                postPayment.Payment.exp = request.PaymentResponse.CardExpirationDate;

                postPayment.Auth.auth = request.PaymentResponse.AuthCode;

                BeldeTra.Logger.WriteDebugLog("PAMT: " + postPayment.Payment.pamt);

                postPayment.Payment.cardType = request.PaymentResponse.CardType;

                req = Brivivo.MsgUtility.Serialize(postPayment);

                // Uses the flag set by the last type-1 reply. The document is edited only when it
                // has a POSResponse root with child nodes under Checks, and then each cback, tamt,
                // schrg and pamt attribute is divided by 100 and written with two decimals, e.g.
                // "1250" becomes "12.50".
                if (AbstractPOS.PosAmountsInDecimalFormat)
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = req;

                    if (xmlDoc["POSResponse"] != null)
                    {
                        if (xmlDoc["POSResponse"]["Checks"] != null && xmlDoc["POSResponse"]["Checks"].ChildNodes.Count > 0)
                        {
                            foreach (XmlNode checkXmlNode in xmlDoc["POSResponse"]["Checks"].ChildNodes)
                            {
                                if (checkXmlNode.Attributes["cback"] != null && !String.IsNullOrWhiteSpace(checkXmlNode.Attributes["cback"].Value))
                                {
                                    checkXmlNode.Attributes["cback"].Value = (Convert.ToDouble(checkXmlNode.Attributes["cback"].Value) / 100.0).ToString("F");
                                }

                                if (checkXmlNode.Attributes["tamt"] != null && !String.IsNullOrWhiteSpace(checkXmlNode.Attributes["tamt"].Value))
                                {
                                    checkXmlNode.Attributes["tamt"].Value = (Convert.ToDouble(checkXmlNode.Attributes["tamt"].Value) / 100.0).ToString("F");
                                }

                                if (checkXmlNode.Attributes["schrg"] != null && !String.IsNullOrWhiteSpace(checkXmlNode.Attributes["schrg"].Value))
                                {
                                    checkXmlNode.Attributes["schrg"].Value = (Convert.ToDouble(checkXmlNode.Attributes["schrg"].Value) / 100.0).ToString("F");
                                }

                                if (checkXmlNode.Attributes["pamt"] != null && !String.IsNullOrWhiteSpace(checkXmlNode.Attributes["pamt"].Value))
                                {
                                    checkXmlNode.Attributes["pamt"].Value = (Convert.ToDouble(checkXmlNode.Attributes["pamt"].Value) / 100.0).ToString("F");
                                }
                            }
                        }
                    }

                    req = xmlDoc.InnerXml;
                }

                // The payment post returns here, with double quotes turned into single quotes but
                // with no length prefix.
                return req.Replace("\"", "'");
            }
            else
            {
                // TransactionCode is cast between the two enums by numeric value, so the members
                // must line up.
                IngenicoPATType1POSRequestResponse ingenicoPayload = new IngenicoPATType1POSRequestResponse()
                {
                    CheckNumber = request.Check,
                    TerminalSerialNumber = request.TerminalSerialNumber,
                    ErrorCode = request.ErrorCode,
                    Result = request.Result,
                    ServerNumber = request.Server,
                    TableNumber = request.Table,
                    TransactionCode = (IngenicoPATType1POSRequestResponse.TransactionCodes)request.TransactionCode
                };

                req = ingenicoPayload.XML;
            }
            // Prefixes the length as five digits, e.g. a 230-character XML gives "00230".
            // Replacing '"' with ''' keeps the length, so the prefix still matches.
            return req.Length.ToString().PadLeft(5, '0') + req.Replace("\"", "'");
        }

        /// <summary>
        /// Builds a tagged type-4 message. PostPaymentToPOS fills the payment-result block; every
        /// other code sends TTYPE 61 with only the header fields.
        /// </summary>
        protected object POSRequestToNativeFormat_RestaurantType4(POSRequest request)
        {
            // Returns the first argument unless it is null or whitespace, so values in
            // ExtendedProperties take priority over those from PaymentResponse.
            Func<string, string, string> getSequence = (val1, val2) =>
            {
                if (!string.IsNullOrWhiteSpace(val1))
                    return val1;
                return val2;
            };
            var msgRequest = new IngenicoProcessorRequest();
            msgRequest.MTYPE = "TAG";
            msgRequest.SRC = "PAYMENT";
            msgRequest.DEST = "TGICLIENT";
            msgRequest.ACT = "NO";
            msgRequest.VER = "3";
            // A blank table, server or check is sent as "0".
            msgRequest.TBLNO = !string.IsNullOrWhiteSpace(request.Table) ? request.Table : "0";
            msgRequest.DEPT = "0";
            msgRequest.CLERK = !string.IsNullOrWhiteSpace(request.Server) ? request.Server : "0";
            msgRequest.CHECK = !string.IsNullOrWhiteSpace(request.Check) ? request.Check : "0";
            msgRequest.MID = request.ExtendedProperties.MID;
            msgRequest.POS = request.ExtendedProperties.POS;
            // ExtendedProperties and PaymentResponse are used without null checks, so a request
            // missing either throws. Inside SendRequestToPOS that ends in ERROR_UNSPECIFIED.
            msgRequest.SEQ = getSequence(request.ExtendedProperties.SEQ, request.PaymentResponse.SequenceNumber);
            msgRequest.TENAM = request.ExtendedProperties.TENAM;
            msgRequest.TID = request.ExtendedProperties.TID;
            msgRequest.TSN = request.TerminalSerialNumber;
            msgRequest.UTBID = request.ExtendedProperties.UTBID;
            if (request.TransactionCode == POSRequest.TransactionCodes.PostPaymentToPOS)
            {
                msgRequest.TTYPE = "66"; // TTYPE 66 applies a payment to a check
                msgRequest.BATCH = getSequence(request.ExtendedProperties.BATCH, request.PaymentResponse.BatchNo);
                msgRequest.DATE = getSequence(request.ExtendedProperties.DATE, request.PaymentResponse.TransDate);
                msgRequest.TIME = getSequence(request.ExtendedProperties.TIME, request.PaymentResponse.TransTime);
                msgRequest.PaymentResult.PTYPE = request.ExtendedProperties.PTYPE;
                msgRequest.PaymentResult.PNUM = getSequence(request.ExtendedProperties.PNUM, request.PaymentResponse.TermRefNo);
                msgRequest.PaymentResult.RRN = getSequence(request.ExtendedProperties.RRN, request.PaymentResponse.DebitRRN);
                msgRequest.PaymentResult.TRESP = getSequence(request.ExtendedProperties.TRESP, request.PaymentResponse.RenvoliaResponseCode);
                msgRequest.PaymentResult.HNAME = getSequence(request.ExtendedProperties.HNAME, request.PaymentResponse.EmvName);
                msgRequest.PaymentResult.ACODE = getSequence(request.ExtendedProperties.ACODE, request.PaymentResponse.AuthCode);
                msgRequest.PaymentResult.BAISO = request.ExtendedProperties.BAISO;
                msgRequest.PaymentResult.BARES = getSequence(request.ExtendedProperties.BARES, request.PaymentResponse.HostRespText);
                msgRequest.PaymentResult.HOREC = request.ExtendedProperties.HOREC;
                msgRequest.PaymentResult.BAT = getSequence(request.ExtendedProperties.BAT, request.PaymentResponse.BatchNo);
                msgRequest.PaymentResult.CUSNA = getSequence(request.ExtendedProperties.CUSNA, request.PaymentResponse.CustomerName);
            }
            else
            {
                msgRequest.TTYPE = "61";
            }

            var raw = msgRequest.GetRawTerminalMessage(); 
            // Type-4 messages use a four-digit length prefix, e.g. 87 characters give "0087".
            return raw.Length.ToString().PadLeft(4, '0') + raw;
        }

        /// <summary>
        /// Sends one request and, when required, reads one reply on a new TcpClient per call. IO
        /// and socket failures map to ERROR_COMMUNICATION and anything else to ERROR_UNSPECIFIED,
        /// each with a message.
        /// </summary>
        protected override POSResponse SendRequestToPOS(POSRequest request)
        {
            POSResponse response = new POSResponse();

            try
            {
                PayLLogger.WriteCommMsg("POS_IngenicoPAT.SendRequestToPOS: Request to POS => " + request.XML, GlobalParams.PAYLSetup.logTablePay);
                // The native message is built before connecting, so a build error is reported
                // before any network traffic.
                string requestMessage = (string)POSRequestToNativeFormat(request);
                PayLLogger.WriteCommMsg("POS_IngenicoPAT.SendRequestToPOS: Native request to POS => " + requestMessage, GlobalParams.PAYLSetup.logTablePay);

                using (TcpClient client = new TcpClient())
                {
                    PayLLogger.WriteCommMsg("POS_IngenicoPAT.SendRequestToPOS: Connecting to host", GlobalParams.PAYLSetup.logTablePay);

                    // These timeouts cover each blocking send or receive; the connect itself is
                    // limited separately below.
                    client.SendTimeout = this._sendTimeout;
                    client.ReceiveTimeout = this._receiveTimeout;

                    // Waits up to 1000 ms for the connection. On timeout it returns a
                    // communication error, and the pending connect is left to the disposal of the
                    // client.
                    if (!client.ConnectAsync(BeldeTra.GlobalParams.TABLEPAYSetup.PosIP, BeldeTra.GlobalParams.TABLEPAYSetup.PosPort).Wait(1000))
                    {
                        PayLLogger.WriteCommMsg("POS_IngenicoPAT.SendRequestToPOS: Timeout connecting", GlobalParams.PAYLSetup.logTablePay);
                        response.ErrorCode = ResultCodes.ERROR_COMMUNICATION;
                        response.ErrorMessage = "Timeout communicating with POS (connect)";
                        return response;
                    }

                    PayLLogger.WriteCommMsg("POS_IngenicoPAT.SendRequestToPOS: Connected to host", GlobalParams.PAYLSetup.logTablePay);

                    byte[] msg = Encoding.ASCII.GetBytes(requestMessage);

                    if (EnableSSL == true)
                    {
                        PayLLogger.WriteCommMsg("POS_IngenicoPAT.SendRequestToPOS: Creating SSL stream", GlobalParams.PAYLSetup.logTablePay);
                        // The second argument leaves the inner network stream open when the
                        // SslStream is disposed; the TcpClient using block closes it.
                        using (SslStream sslStream = new SslStream(
                            client.GetStream(),
                            true,
                            new RemoteCertificateValidationCallback(VerifyServerCertificate)
                            )
                        )
                        {
                            PayLLogger.WriteCommMsg("POS_IngenicoPAT.SendRequestToPOS: Authenticating SSL stream", GlobalParams.PAYLSetup.logTablePay);
                            // A client certificate is loaded from embedded resources on each call
                            // and offered during the handshake.
                            X509Certificate2 certificate = new X509Certificate2(Resources.ingenicopat, "CERTIFICATE_PASSWORD");
                            // Authenticates against the host name "terminal" with revocation
                            // checking off. The callback passed above accepts the server's
                            // certificate whatever the policy errors.
                            sslStream.AuthenticateAsClient(
                                "terminal",
                                new X509Certificate2Collection(certificate),
                                SslProtocols.Tls | SslProtocols.Tls11 | SslProtocols.Tls12 | SslProtocols.Default,
                                false
                            );

                            PayLLogger.WriteCommMsg("POS_IngenicoPAT.SendRequestToPOS: Authentication complete", GlobalParams.PAYLSetup.logTablePay);

                            PayLLogger.WriteCommMsg("POS_IngenicoPAT.SendRequestToPOS: Sending request...", GlobalParams.PAYLSetup.logTablePay);
                            // The writer is flushed but not disposed, so sslStream is not closed
                            // before the reply is read.
                            StreamWriter writer = new StreamWriter(sslStream);
                            writer.Write(requestMessage);
                            writer.Flush();

                            PayLLogger.WriteCommMsg("POS_IngenicoPAT.SendRequestToPOS: Request sent successfully", GlobalParams.PAYLSetup.logTablePay);

                            if (request.ResponseRequired == true)
                            {
                                MemoryStream ms = new MemoryStream();
                                byte[] responseLength = new byte[5];
                                // Reads the five-digit ASCII length, then exactly that many body
                                // bytes. A header that does not parse gives length 0 and an empty
                                // body.
                                ReadExactly(sslStream, responseLength, 5);
                                int length = 0;
                                int.TryParse(Encoding.ASCII.GetString(responseLength), out length);

                                responseLength = new byte[length];
                                ReadExactly(sslStream, responseLength, length);

                                string x = Encoding.ASCII.GetString(responseLength).Trim();
                                PayLLogger.WriteCommMsg("Native response from POS: " + x, GlobalParams.PAYLSetup.logTablePay);
                                // The body goes to ParseResponse as bytes without the header;
                                // type-1 parsing needs a byte[] here.
                                response = ParseResponse(request, responseLength);
                            }
                            else
                            {
                                // Without a reply, success is reported as soon as the write has
                                // been flushed.
                                response = POSResponse.SUCCESS;
                            }
                        }
                    }
                    else
                    {
                        // On the plain socket path the ASCII bytes are sent with a blocking Send.
                        client.Client.Send(msg);
                        PayLLogger.WriteCommMsg("POS_IngenicoPAT.SendRequestToPOS: Request sent successfully", GlobalParams.PAYLSetup.logTablePay);

                        if (request.ResponseRequired == true)
                        {
                            MemoryStream ms = new MemoryStream();
                            int recv = 0;
                            int expected = 5;
                            bool lengthRead = false;
                            // Reads in 1 KB chunks until the peer closes, or until the bytes in
                            // hand reach 5 plus the header length and nothing more is waiting. A
                            // receive timeout throws SocketException and is handled below.
                            do
                            {
                                byte[] readbuf = new byte[1024];
                                recv = client.Client.Receive(readbuf);
                                ms.Write(readbuf, 0, recv);
                                if (!lengthRead && ms.Length >= 5)
                                {
                                    int length = 0;
                                    int.TryParse(Encoding.ASCII.GetString(ms.ToArray(), 0, 5), out length);
                                    // For header "00230", expected becomes 235, header included.
                                    expected = 5 + length;
                                    lengthRead = true;
                                }
                            }
                            while (recv != 0 && (ms.Length < expected || client.Available > 0));

                            string x = Encoding.ASCII.GetString(ms.ToArray()).Trim();
                            PayLLogger.WriteCommMsg("Native response from POS: " + x, GlobalParams.PAYLSetup.logTablePay);
                            // The first five bytes, the length header, are skipped before parsing;
                            // any bytes past the declared length are passed on with the body.
                            response = ParseResponse(request, ms.ToArray().Skip(5).ToArray());
                        }
                        else
                        {
                            response = POSResponse.SUCCESS;
                        }    
                        
                    }
                }
            }
            catch (IOException ex)
            {
                PayLLogger.WriteCommMsg("POS_IngenicoPAT.SendRequestToPOS: Connection Exception " + ex.Message);
                response = new POSResponse();
                response.ErrorCode = ResultCodes.ERROR_COMMUNICATION;
                response.ErrorMessage = "Unable to communicate with POS";
                return response;
            }
            catch (SocketException ex)
            {
                PayLLogger.WriteCommMsg("POS_IngenicoPAT.SendRequestToPOS: Connection Exception " + ex.Message);
                response = new POSResponse();
                response.ErrorCode = ResultCodes.ERROR_COMMUNICATION;
                response.ErrorMessage = "Unable to communicate with POS";
                return response;
            }
            catch (Exception ex)
            {
                PayLLogger.WriteCommMsg("POS_IngenicoPAT.SendRequestToPOS: Exception " + ex.Message);
                response = new POSResponse();
                response.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
                response.ErrorMessage = "Unknown error encountered";
                return response;
            }

            return response;    
        }

        /// <summary>
        /// Passed as the server-certificate callback; it returns true for any certificate, chain or
        /// error set.
        /// </summary>
        private static bool VerifyServerCertificate(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            return true;
        }

        /// <summary>
        /// Fills buffer from offset 0 until count bytes are read or the stream ends. On early end
        /// it returns quietly, leaving the rest of the buffer as zero bytes and giving the caller
        /// no sign.
        /// </summary>
        private static void ReadExactly(Stream stream, byte[] buffer, int count)
        {
            int offset = 0;
            while (offset < count)
            {
                int read = stream.Read(buffer, offset, count - offset);
                if (read == 0)
                {
                    break;
                }
                offset += read;
            }
        }
    }
}
