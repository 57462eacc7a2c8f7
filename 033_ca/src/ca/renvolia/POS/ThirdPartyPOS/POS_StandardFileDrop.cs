/*
 * Talks to a POS through files in a shared interface folder. SendRequestToPOS names a request file
 * RPTT and a reply file APTT from the same padded counter, then writes the request XML to the
 * folder and a copy to its BACKUP subfolder. When a response is required, it polls for the reply
 * file until _receiveTimeout passes, reads and deletes it, and passes the text to ParseResponse,
 * which produces at most one check. Each known failure becomes a POSResponse error code, while any
 * other exception ends with a null return.
 */
using System;
using System.IO;
using PayLTool;
using BeldeTra;

namespace ca.renvolia.POS.ThirdPartyPOS
{
    /// <summary>
    /// File-drop transport; ProcessRequest is the public entry point.
    /// </summary>
    class POS_StandardFileDrop : AbstractPOS, IPOS
    {
        /// <summary>
        /// Every request is handed straight to the file exchange.
        /// </summary>
        public POSResponse ProcessRequest(POSRequest request) 
        {
            return SendRequestToPOS(request); 
        }

        /// <summary>
        /// Reads only the top-level check fields of the parsed reply, so the result holds one
        /// check, or none when the check number is blank. Any exception leaves the response with
        /// ERROR_UNSPECIFIED.
        /// </summary>
        protected override POSResponse ParseResponse(POSRequest request, object posResponseData)
        {
            POSResponse retVal = new POSResponse();

            try
            {
                        PayLLogger.WriteCommMsg("BeldeTra.POS_StandardFileDrop.ParseResponse: Response: " + System.Text.Encoding.ASCII.GetString((byte[])posResponseData), GlobalParams.PAYLSetup.LogRalnefen, 1);
                        
                        POSExternalRequestResponse externalResponse = new POSExternalRequestResponse(System.Text.Encoding.ASCII.GetString((byte[])posResponseData));
                        
                        if (!string.IsNullOrWhiteSpace(externalResponse.CheckNumber))
                        {
                            POSCheck check = new POSCheck();

                            if (!string.IsNullOrWhiteSpace(externalResponse.CheckAmount))
                            {
                                // Amounts become whole cents. "12.34" is multiplied by 100 and
                                // rounded by Convert.ToInt32 to 1234, while "1234" without a point
                                // is taken as cents already.
                                if (externalResponse.CheckAmount.Contains("."))
                                {
                                    check.amount = Convert.ToInt32((Convert.ToDouble(externalResponse.CheckAmount) * 100));
                                }
                                else
                                {
                                    check.amount = Convert.ToInt32(externalResponse.CheckAmount);
                                }

                            }

                            // Server and table come from the top-level fields of the parsed reply.
                            check.number = externalResponse.CheckNumber;
                            check.server = externalResponse.ServerNumber;
                            check.tableNumber = externalResponse.TableNumber;

                            retVal.Checks.Add(check);
                        }
                

            }
            catch (Exception ex)
            {
                // Only the code is set; ErrorMessage stays empty.
                retVal.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
            }

            return retVal;
        }

        protected override Object POSRequestToNativeFormat(POSRequest request)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Writes the request, makes its backup copy, and optionally waits for the POS reply file.
        /// </summary>
        protected override POSResponse SendRequestToPOS(POSRequest request)
        {
            try
            {
                string sLogItemId, sTipReqNum, sSendData;
                try
                {
                    Logger.WriteDebugLog("POS Standard File Drop");
                    
                    // Both names come from the counter before it is incremented, so the pair
                    // match: a counter of "42" gives RPTT000042.xml and APTT000042.xml.
                    sLogItemId = string.Format("RPTT{0}.xml", GlobalParams.TABLEPAYSetup.InterfaceFileNum.PadLeft(6, '0'));
                    sTipReqNum = string.Format("APTT{0}.xml", GlobalParams.TABLEPAYSetup.InterfaceFileNum.PadLeft(6, '0'));
                    // The counter advances before anything is written, so a failed write still
                    // uses up that number.
                    GlobalParams.TABLEPAYSetup.IncrementFile();
                    sSendData = request.XML;
                    string FileDrop = String.Empty;
                    try
                    {
                        FileDrop = Path.Combine(GlobalParams.TABLEPAYSetup.InterfaceFolder, sLogItemId);
                        // The interface folder is created on demand, so the first request works on
                        // a fresh install.
                        if (!Directory.Exists(GlobalParams.TABLEPAYSetup.InterfaceFolder))
                        {
                            Directory.CreateDirectory(GlobalParams.TABLEPAYSetup.InterfaceFolder);
                        }
                        File.WriteAllText(FileDrop, sSendData);
                    }
                    catch (Exception ex)
                    {
                        // If the main drop fails, the method returns at once and makes no backup
                        // copy.
                        POSResponse ret = new POSResponse();
                        ret.ErrorCode = ResultCodes.ERROR_POSREQUESTDROPFAIL;
                        ret.ErrorMessage = String.Format("Could not save drop file ({0})", FileDrop);
                        return ret;
                    }

                    string FileDropBackup = string.Empty;
                    try
                    {
                        // The backup is written after the main drop, so a failure here is reported
                        // even though the request file already sits in the interface folder.
                        FileDropBackup = Path.Combine(GlobalParams.TABLEPAYSetup.InterfaceFolder, "BACKUP", sLogItemId);
                        if (!Directory.Exists(Path.Combine(GlobalParams.TABLEPAYSetup.InterfaceFolder, "BACKUP")))
                        {
                            Directory.CreateDirectory(Path.Combine(GlobalParams.TABLEPAYSetup.InterfaceFolder, "BACKUP"));
                        }
                        File.WriteAllText(FileDropBackup, sSendData);
                    }
                    catch (Exception ex)
                    {
                        POSResponse ret = new POSResponse();
                        ret.ErrorCode = ResultCodes.ERROR_POSREQUESTDROPBACKUPFAIL;
                        ret.ErrorMessage = String.Format("Could not save drop file backup ({0})", FileDropBackup);
                        return ret;
                    }

                    //Start timeout time inserting into drop file
                    DateTime timestart = DateTime.Now.AddMilliseconds(_receiveTimeout);

                    //Read back response
                    string response = Path.Combine(GlobalParams.TABLEPAYSetup.InterfaceFolder, sTipReqNum);
                    // When no reply is wanted, the method reports success as soon as both files
                    // are written.
                    if (request.ResponseRequired)
                    {
                        //Check for answer file
                        int trys = 0;
                        string sData = String.Empty;
                        
                        // The loop runs until the deadline passes or three reads have failed.
                        // While the reply file is absent, it checks again at once; only a failed
                        // read waits 500 ms.
                        do
                        {
                            if (File.Exists(response))
                            {
                                try
                                {
                                    // A read that throws counts as one try. After three such
                                    // failures the loop stops, even if time remains.
                                    sData = File.ReadAllText(response);
                                    // The answer file is deleted once read where possible, so a
                                    // later request cannot pick up a stale answer with the same number.
                                    try
                                    {
                                        File.Delete(response);
                                    }
                                    catch (Exception delEx)
                                    {
                                        Logger.WriteDebugLog(delEx.Message);
                                    }
                                    break;
                                }
                                catch(Exception ex)
                                {
                                    trys += 1;
                                    System.Threading.Thread.Sleep(500);
                                }
                            }
                        }
                        while (DateTime.Now < timestart && trys < 3);
                        
                        // Failed reads are checked before the data, so three failures report the
                        // file as unreadable rather than as missing.
                        if (trys >= 3)
                        {
                            POSResponse ret = new POSResponse();
                            ret.ErrorCode = ResultCodes.ERROR_POSRESPONSENOTREADABLE;
                            ret.ErrorMessage = String.Format("Unable to read answer file from POS ({0})", sTipReqNum);
                            return ret;
                        }
                        else if (!string.IsNullOrWhiteSpace(sData))
                        {
                            // The text is turned back into ASCII bytes because ParseResponse
                            // expects a byte array.
                            return ParseResponse(request, System.Text.Encoding.ASCII.GetBytes(sData));
                        }
                        else
                        {
                            // This case covers a deadline reached with no reply file, and a reply
                            // file that was empty or blank.
                            POSResponse ret = new POSResponse();
                            ret.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
                            ret.ErrorMessage = "No Response from POS";
                            return ret;
                        }
                    }
                    else
                    {
                        // This is the shared success response from POSResponse, not a newly built
                        // object.
                        return POSResponse.SUCCESS;
                    }
                }
                catch (Exception ex2)
                {
                    // The exception is logged here and passed to the outer handler, which returns
                    // null.
                    Logger.WriteDebugLog(ex2.Message);
                    throw ex2;
                }
                finally
                {
                    
                }

            }
            catch (Exception ex)
            {
                // Any exception that is not already mapped to an error code reaches the caller as
                // null, not as a POSResponse.
                return null;
            }

        }
    }
}
