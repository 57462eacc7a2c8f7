/*
 * Talks to a Maitre'D POS by file exchange. Each request is turned into XML and written as a
 * numbered RPTT drop file, plus a BACKUP copy, in the configured interface folder. If a reply is
 * needed, the matching APTT answer file is polled until it appears or the receive timeout passes.
 * ProcessRequest goes straight to SendRequestToPOS, which calls POSRequestToNativeFormat to build
 * the XML and ParseResponse to map the reply into a POSResponse. A successful payment sets
 * _sendRelease, and SendRequestToPOS then sends an invoice release before returning.
 */
using BeldeTra.POS.ThirdPartyPOS;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ca.renvolia.POS.ThirdPartyPOS
{
    class POS_MaitreD : AbstractPOS, IPOS
    {
        /// <summary>
        /// Holds the most recently built native request; it is overwritten on every call to
        /// POSRequestToNativeFormat and read only there to produce the XML.
        /// </summary>
        private MaitreD_Request _maitreDRequest;

        /// <summary>
        /// IPOS entry point. Send failures come back as a POSResponse with an error code, and any
        /// exception that escapes the send path comes back as null.
        /// </summary>
        public POSResponse ProcessRequest(POSRequest request)
        {
            return SendRequestToPOS(request);
        }

        /// <summary>
        /// Builds a new request carrying the original's XML and the CheckCancel code, which
        /// POSRequestToNativeFormat turns into an InvoiceRelease message; the reply to the release
        /// is not used.
        /// </summary>
        private void InvoiceRelease(POSRequest request)
        {
            POSRequest cancelReq = new POSRequest() { 
                XML = request.XML
            };

            cancelReq.TransactionCode = POSRequest.TransactionCodes.CheckCancel;
            SendRequestToPOS(cancelReq);
        }

        /// <summary>
        /// Set by ParseResponse after an accepted payment and read in SendRequestToPOS's finally
        /// block. That block clears it before releasing the invoice, so the nested send for the
        /// release does not trigger another release.
        /// </summary>
        private bool _sendRelease = false;

        /// <summary>
        /// posResponseData must be the answer file's text; any other type fails the cast and lands
        /// in the catch. Transaction codes other than InvoiceByTable and Payment leave a new empty
        /// POSResponse with only device, server and table filled in.
        /// </summary>
        protected override POSResponse ParseResponse(POSRequest request, object posResponseData)
        {
            POSResponse _posResponse = new POSResponse();
            try
            {
                MaitreD_Response _maitreDResponse = new MaitreD_Response();
                _maitreDResponse.Xml = (string)posResponseData;
                PayLTool.PayLLogger.WriteCommMsg("Received response from Maitre'D => " + (string)posResponseData, BeldeTra.GlobalParams.PAYLSetup.logTablePay, 1);
                PayLTool.PayLLogger.WriteCommMsg("Contains invoices => " + _maitreDResponse.Invoices.Count, BeldeTra.GlobalParams.PAYLSetup.logTablePay, 1);
                switch (_maitreDResponse.TransactionCode)
                {
                    case MaitreD_Request.REQUESTTYPES.InvoiceByTable:
                        if (_maitreDResponse.ErrorCode == 0)
                        {
                            PayLTool.PayLLogger.WriteCommMsg("POS RESPONSE SUCCESS", BeldeTra.GlobalParams.PAYLSetup.logTablePay, 1);
                            _posResponse = POSResponse.SUCCESS;
                            // Invoices are grouped by table: the first invoice for a table number
                            // creates its POSTable, and later invoices on the same table add
                            // checks to it.
                            foreach (MaitreD_Invoice posInvoice in _maitreDResponse.Invoices)
                            {
                                // Matches on the string form of the table number, the same form
                                // stored in tableNumber below, so two invoices on table 12 land in
                                // one table.
                                POSTable _posTable = _posResponse.Tables.FirstOrDefault(x => x.tableNumber.Equals(posInvoice.TableNumber.ToString()));
                                if (_posTable == null)
                                {
                                    PayLTool.PayLLogger.WriteCommMsg("ADDING TABLE => " + posInvoice.TableNumber, BeldeTra.GlobalParams.PAYLSetup.logTablePay, 1);
                                    _posTable = new POSTable()
                                    {
                                        server = request.Server,
                                        tableNumber = posInvoice.TableNumber.ToString(),
                                        tableName = posInvoice.TableNumber.ToString()
                                    };
                                    _posResponse.Tables.Add(_posTable);
                                }
                                // Amounts go from currency units to integer cents, e.g. an
                                // InvoiceAmount of 12.50 becomes 1250 and taxes of 1.63 become
                                // 163; payments are divided by 100 in the opposite direction when
                                // sent.
                                POSCheck _posCheck = new POSCheck()
                                {
                                    amount = Convert.ToInt32(posInvoice.InvoiceAmount * 100),
                                    number = posInvoice.InvoiceNumber.ToString(),
                                    server = request.Server,
                                    tableNumber = posInvoice.TableNumber.ToString(),
                                    taxAmount = Convert.ToInt32(posInvoice.InvoiceTaxesAmount * 100),
                                };
                                _posTable.checks.Add(_posCheck);
                            }
                        }
                        else
                        {
                            _posResponse = POSResponse.FAIL;
                            _posResponse.ErrorMessage = _maitreDResponse.Error;
                            _posResponse.NativeErrorCode = _maitreDResponse.ErrorCode.ToString();
                            // Table lookups have specific mappings only for codes 1 and 4; the raw
                            // number is still kept in NativeErrorCode.
                            switch (_maitreDResponse.ErrorCode)
                            {
                                case 1:
                                    _posResponse.ErrorCode = ResultCodes.ERROR_CHECKNOTFOUND;
                                    break;
                                case 4:
                                    _posResponse.ErrorCode = ResultCodes.ERROR_CHECKLOCKED;
                                    break;
                                default:
                                    _posResponse.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
                                    break;
                            }
                        }
                        break;
                    case MaitreD_Request.REQUESTTYPES.Payment:
                        if (_maitreDResponse.ErrorCode == 0)
                        {
                            PayLTool.PayLLogger.WriteCommMsg("POS PAYMENT RESPONSE SUCESS", BeldeTra.GlobalParams.PAYLSetup.logTablePay, 1);
                            _posResponse = POSResponse.SUCCESS;
                            // Causes an invoice release once this send returns; see the finally
                            // block in SendRequestToPOS.
                            _sendRelease = true;
                        }
                        else
                        {
                            _posResponse = POSResponse.FAIL;
                            _posResponse.ErrorMessage = _maitreDResponse.Error;
                            _posResponse.NativeErrorCode = _maitreDResponse.ErrorCode.ToString();
                            // Several native codes share one result: 5 and 6 both mean server not
                            // found, while 9, 10, 11 and any unlisted code become unspecified.
                            switch (_maitreDResponse.ErrorCode)
                            {
                                case 1:
                                    _posResponse.ErrorCode = ResultCodes.ERROR_CHECKNOTFOUND;
                                    break;
                                case 2:
                                    _posResponse.ErrorCode = ResultCodes.ERROR_CHECKSETTLED;
                                    break;
                                case 3:
                                    _posResponse.ErrorCode = ResultCodes.ERROR_NOCHECKSFORSERVER;
                                    break;
                                case 4:
                                    _posResponse.ErrorCode = ResultCodes.ERROR_CHECKLOCKED;
                                    break;
                                case 5:
                                    _posResponse.ErrorCode = ResultCodes.ERROR_SERVERNOTFOUND;
                                    break;
                                case 6:
                                    _posResponse.ErrorCode = ResultCodes.ERROR_SERVERNOTFOUND;
                                    break;
                                case 7:
                                    _posResponse.ErrorCode = ResultCodes.ERROR_CHECKNOTASSIGNEDTOSERVER;
                                    break;
                                case 8:
                                    _posResponse.ErrorCode = ResultCodes.ERROR_TABLEINUSE;
                                    break;
                                case 9:
                                    _posResponse.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
                                    break;
                                case 10:
                                    _posResponse.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
                                    break;
                                case 11:
                                    _posResponse.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
                                    break;
                                case 12:
                                    _posResponse.ErrorCode = ResultCodes.ERROR_TABLENOTFOUND;
                                    break;
                                default:
                                    _posResponse.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
                                    break;
                            }
                        }
                        break;
                }
                // Echoed from the request rather than read from the POS reply, so every parsed
                // reply, success or failure, carries the ids the caller sent.
                _posResponse.DeviceId = request.TerminalSerialNumber;
                _posResponse.ServerNumber = request.Server;
                _posResponse.TableNumber = request.Table;
            }
            catch (Exception ex) 
            {
                // Any parse or cast error becomes a FAIL with an unspecified code instead of
                // propagating to the caller.
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ErrorLog, "Maitre'D Response Exception => " + ex.ToString());
                _posResponse = POSResponse.FAIL;
                _posResponse.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
                _posResponse.NativeErrorCode = "Internal System Error";
            }

            return _posResponse;
        }

        /// <summary>
        /// Returns the request as an XML string. PostPaymentToPOS becomes a Payment message,
        /// CheckCancel becomes InvoiceRelease, and every other code falls to the default
        /// InvoiceByTable lookup.
        /// </summary>
        protected override object POSRequestToNativeFormat(POSRequest request)
        {
            var xmlToReturn = String.Empty;
            switch (request.TransactionCode)
            {
                case POSRequest.TransactionCodes.PostPaymentToPOS:
                    #region Payment29 Combination
                    // The counter is static and keyed by check number, so it spans all instances:
                    // the first payment posted for check "105" is sent as PaymentNumber 1, the
                    // next as 2, and so on.
                    if (_checkPaymentIndex.ContainsKey(request.Check) == false)
                    {
                        _checkPaymentIndex.Add(request.Check, 0);
                    }
                    _checkPaymentIndex[request.Check] = _checkPaymentIndex[request.Check] + 1;
                    Int32 _paymentIndex = _checkPaymentIndex[request.Check];

                    _maitreDRequest = new MaitreD_Request() { TransactionCode = MaitreD_Request.REQUESTTYPES.Payment };
                    _maitreDRequest.DeviceID = request.TerminalSerialNumber;
                    _maitreDRequest.InvoiceNumber = request.Check;
                    _maitreDRequest.TableNumber = request.Table;
                    _maitreDRequest.WaiterNumber = request.Server;

                    _maitreDRequest.Payment.CardLanguage = request.PaymentResponse.Language;
                    _maitreDRequest.Payment.CardType = request.PaymentResponse.CardType;
                    // Approved amount and tip arrive in cents and are sent in currency units, e.g.
                    // 2575 becomes 25.75.
                    _maitreDRequest.Payment.PaymentAmount = Convert.ToDecimal(request.PaymentResponse.ApprovedAmount) / 100;
                    _maitreDRequest.Payment.PaymentNumber = _paymentIndex;
                    _maitreDRequest.Payment.TipsAmount = Convert.ToDecimal(request.PaymentResponse.Tip) / 100;
                    #endregion
                    break;
                case POSRequest.TransactionCodes.CheckCancel:
                    #region check release
                    // A release carries no table number; only device, invoice and waiter are set.
                    _maitreDRequest = new MaitreD_Request() { TransactionCode = MaitreD_Request.REQUESTTYPES.InvoiceRelease };
                    _maitreDRequest.DeviceID = request.TerminalSerialNumber;
                    _maitreDRequest.InvoiceNumber = request.Check;
                    _maitreDRequest.WaiterNumber = request.Server;
                    #endregion
                    break;
                default:
                    _maitreDRequest = new MaitreD_Request() { TransactionCode = MaitreD_Request.REQUESTTYPES.InvoiceByTable };
                    _maitreDRequest.DeviceID = request.TerminalSerialNumber;
                    _maitreDRequest.InvoiceNumber = request.Check;
                    _maitreDRequest.TableNumber = request.Table;
                    _maitreDRequest.WaiterNumber = request.Server;
                    break;
            }
            xmlToReturn = _maitreDRequest.Xml;
            return xmlToReturn;
        }

        /// <summary>
        /// Returns an error POSResponse when a drop file cannot be written, the answer cannot be
        /// read, or no answer arrives. With no answer required it returns POSResponse.SUCCESS;
        /// otherwise it returns the parsed reply, or null if an exception escapes.
        /// </summary>
        protected override POSResponse SendRequestToPOS(POSRequest request)
        {
            try
            {
                String requestString = (String)POSRequestToNativeFormat(request);

                var dropFilename = String.Empty;
                var byteAnswerFilename = String.Empty;
                try
                {
                    BeldeTra.Logger.WriteDebugLog("POS Standard File Drop");
                    // The file counter is zero-padded to six digits, so InterfaceFileNum "42"
                    // gives RPTT000042.xml here and APTT000042.xml for the answer.
                    dropFilename = String.Format("RPTT{0}.xml", BeldeTra.GlobalParams.TABLEPAYSetup.InterfaceFileNum.PadLeft(6, '0'));
                    byteAnswerFilename = String.Format("APTT{0}.xml", BeldeTra.GlobalParams.TABLEPAYSetup.InterfaceFileNum.PadLeft(6, '0'));
                    // Advanced only after both names are built, so this request still matches its
                    // own answer file and the next request gets a new pair.
                    BeldeTra.GlobalParams.TABLEPAYSetup.IncrementFile();
                    PayLTool.PayLLogger.WriteCommMsg("BeldeTra.POS_MaitreD.ParseResponse: Request to POS => " + requestString, BeldeTra.GlobalParams.PAYLSetup.logTablePay, 1);
                    var dropFilepath = String.Empty;
                    try
                    {
                        dropFilepath = System.IO.Path.Combine(BeldeTra.GlobalParams.TABLEPAYSetup.InterfaceFolder, dropFilename);
                        if (!System.IO.Directory.Exists(BeldeTra.GlobalParams.TABLEPAYSetup.InterfaceFolder))
                            System.IO.Directory.CreateDirectory(BeldeTra.GlobalParams.TABLEPAYSetup.InterfaceFolder);
                        // Writing the drop file is what hands the request to the POS; the folder
                        // is created first if it is missing.
                        System.IO.File.WriteAllText(dropFilepath, requestString);
                    }
                    catch (Exception)
                    {
                        var returnResponse = new POSResponse();
                        returnResponse.ErrorCode = ResultCodes.ERROR_POSREQUESTDROPFAIL;
                        returnResponse.ErrorMessage = String.Format("Could not save drop file ({0})", dropFilepath);
                        return returnResponse;
                    }
                    var dropFileBackupFilepath = String.Empty;
                    try
                    {
                        // A copy of the same request goes under InterfaceFolder\BACKUP with the
                        // same file name; if this fails, the request has already been dropped.
                        dropFileBackupFilepath = System.IO.Path.Combine(BeldeTra.GlobalParams.TABLEPAYSetup.InterfaceFolder, "BACKUP", dropFilename);
                        if (!System.IO.Directory.Exists(System.IO.Path.Combine(BeldeTra.GlobalParams.TABLEPAYSetup.InterfaceFolder, "BACKUP")))
                            System.IO.Directory.CreateDirectory(System.IO.Path.Combine(BeldeTra.GlobalParams.TABLEPAYSetup.InterfaceFolder, "BACKUP"));
                        System.IO.File.WriteAllText(dropFileBackupFilepath, requestString);
                    }
                    catch (Exception)
                    {
                        var returnResponse = new POSResponse();
                        returnResponse.ErrorCode = ResultCodes.ERROR_POSREQUESTDROPBACKUPFAIL;
                        returnResponse.ErrorMessage = String.Format("Could not save drop file backup ({0})", dropFileBackupFilepath);
                        return returnResponse;
                    }


                    // Wait for answer
                    var finalTimeoutTimestamp = DateTime.Now.AddMilliseconds(_receiveTimeout);
                    var byteAnswerFilePath = System.IO.Path.Combine(BeldeTra.GlobalParams.TABLEPAYSetup.InterfaceFolder, byteAnswerFilename);

                    // The deadline was fixed just above, after both drop files were written. When
                    // no reply is required, the method returns success without waiting.
                    if (request.ResponseRequired)
                    {
                        var exceptionCount = 0;
                        var answerText = String.Empty;
                        // Spins without sleeping while the answer file is absent. It stops on a
                        // successful read, at the deadline, or after three failed reads, pausing
                        // 50 ms after each failed read so the POS can finish writing.
                        do
                        {
                            if (System.IO.File.Exists(byteAnswerFilePath))
                            {
                                try
                                {
                                    answerText = System.IO.File.ReadAllText(byteAnswerFilePath);
                                    // Deleted once read; if the delete throws, it counts as a
                                    // failed read and the whole read is retried.
                                    System.IO.File.Delete(byteAnswerFilePath);
                                    break;
                                }
                                catch (Exception)
                                {
                                    exceptionCount++;
                                    System.Threading.Thread.Sleep(50);
                                }
                            }
                        } while (DateTime.Now < finalTimeoutTimestamp && exceptionCount < 3);

                        // Three failed reads take precedence over anything already read. An answer
                        // that never arrived, or was blank, ends in "No Response from POS".
                        if (exceptionCount >= 3)
                        {
                            var returnResponse = new POSResponse();
                            returnResponse.ErrorCode = ResultCodes.ERROR_POSRESPONSENOTREADABLE;
                            returnResponse.ErrorMessage = String.Format("Unable to read answer file from POS ({0})", byteAnswerFilename);
                            return returnResponse;
                        }
                        else if (!String.IsNullOrWhiteSpace(answerText))
                        {
                            PayLTool.PayLLogger.WriteCommMsg("BeldeTra.POS_MaitreD.SendRequestToPOS: Response from POS => " + answerText, BeldeTra.GlobalParams.PAYLSetup.logTablePay, 1);
                            return ParseResponse(request, answerText);
                        }
                        else
                        {
                            var returnResponse = new POSResponse();
                            returnResponse.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
                            returnResponse.ErrorMessage = "No Response from POS";
                            return returnResponse;
                        }
                    }
                    else
                    {
                        return POSResponse.SUCCESS;
                    }
                }
                catch (Exception ex)
                {
                    BeldeTra.Logger.WriteDebugLog(ex.Message);
                    // Rethrown to the outer catch, which turns it into a null return.
                    throw ex;
                }
                finally
                {
                    // Runs on every exit from the inner try, including early error returns. The
                    // flag is cleared before InvoiceRelease because that call re-enters this
                    // method.
                    if (_sendRelease)
                    {
                        _sendRelease = false;
                        InvoiceRelease(request);
                    }
                }
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Counts the payments posted per check number across all instances; see
        /// POSRequestToNativeFormat for how the count becomes PaymentNumber.
        /// </summary>
        private static Dictionary<String, Int32> _checkPaymentIndex = new Dictionary<string, int>();
    }
}
