/*
 * Handles one payment-terminal request end to end. ProcessMessage deserializes an XML request,
 * opens or borrows a TCP connection, and picks a builder by the action code. Each builder fills a
 * ProcessorMessage with data elements and passes it to ProcessTransactionRequest, which reads
 * length-prefixed replies and answers P01–P03 codes until a final reply comes.
 * ParseProcessorResponse then copies the reply's fields into m_strctResp. Request, response and
 * connection live in instance fields, and the service request counter is a static on FenriVio.
 * Failures become response codes, and the serialized m_strctResp string is returned.
 */
using System;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using ca.renvolia.TablePay;
using ZenbeVia;
using PayLTool;
using ca.renvolia.paymentprocessors.Quanedor.Properties;
using static PayLTool.PayLLogger;

namespace ca.renvolia.paymentprocessors.Quanedor
{
	/// <summary>
	/// One instance serves one request: the request, the response and the connection are instance
	/// fields, and only CardType is reset before processing, so reusing an instance carries earlier
	/// response values forward.
	/// </summary>
	internal class RequestProcessing : IDisposable
	{
		int intACKTTOMilliSec = 5000;     // wait time between one message being sent and validated by ack messaging
		int intKeepAliveInterval = 1000; // interval between keep alive messages to keep session alive while we wait for response
		/// <summary>
		/// ProcessMessage replaces this with the request's TransTO, and ProcessTransactionRequest
		/// uses it as the socket ReceiveTimeout for each reply.
		/// </summary>
		int intTransTOMilliSec = 120000;       // wait time between one message sent and receiving a response
		internal const char __MSG_FS = (char)28;
		internal const char __MSG_GS = (char)29;
		/// <summary>
		/// RS followed by GS is the line separator ParseReceipt splits receipts on.
		/// </summary>
		internal const char __MSG_RS = (char)30;

		private const string RESPONSE_CODE_REFIX = "SPSI_RC_";
		/// <summary>
		/// Size of the buffer for each Receive call. A longer reply is put together from several
		/// reads in ProcessTransactionRequest.
		/// </summary>
		internal static int SPSI_MAX_PACKET_LEN = 1024;


		char? MSG_STX = (char)2;
		char? MSG_ETX = (char)3;

		internal int m_intLogProc;
		/// <summary>
		/// Filled by DeSerializeXMLRequest in ProcessMessage and read by every builder and by
		/// ParseProcessorResponse, so it must be loaded before any Process* method runs.
		/// </summary>
		internal ProcessorRequestParamCrDB m_strctReq = new ProcessorRequestParamCrDB();
		internal ProcessorResponseParam m_strctResp = new ProcessorResponseParam();

		/// <summary>
		/// Owned by this instance when InitComComponent opens it, and closed by
		/// ProcessTransactionRequest. When it comes from the TablePay pool it is only released, not
		/// closed.
		/// </summary>
		internal TcpClient m_tcpClient;

		public string TokenID { get; set; }

		/// <summary>
		/// Closes whatever connection the field still holds. After ProcessTransactionRequest
		/// finishes without error the field is already null, so nothing is closed here.
		/// </summary>
		public void Dispose()
		{
			if (m_tcpClient != null)
			{
				m_tcpClient.Close();
				m_tcpClient = null;
			}
		}

		/// <summary>
		/// Entry point: the returned string is always the serialized m_strctResp, whether the
		/// action ran, was unsupported or threw.
		/// </summary>
		public string ProcessMessage(string Parameters)
		{
			try
			{
				//Deserialize XML request stream into class
				m_strctReq.DeSerializeXMLRequest(Parameters);

				m_strctResp.CardType = string.Empty;

				// TryParse writes 0 on failure, so the default must be restored here. For example,
				// TransTO "30000" gives a 30-second receive timeout, while an empty or non-numeric
				// value gives 120000.
				if (!int.TryParse(m_strctReq.TransTO, out intTransTOMilliSec))
				{
					intTransTOMilliSec = 120000;
				}

				//Start connection
				try
				{
					InitComComponent();
				}
				catch (SocketException ex)
				{
					// Only a connect timeout returns 200 at this point. Other socket errors from
					// connecting go to the outer handler.
					if (ex.ErrorCode == 10060        // (WSAETIMEDOUT) could not connect within timeout
						   && ex.SocketErrorCode == SocketError.TimedOut)
					{
						m_strctResp.ResponseCode = "200";
						m_strctResp.Verbiage = "The payment terminal is not responding";
						return WriteTransResult();
					}
					throw;
				}

				// Seeds the static counter that GetNextServiceRequestNumber reads. A non-numeric
				// value makes Convert.ToInt32 throw, which the outer catch turns into "-1".
				if (!string.IsNullOrWhiteSpace(m_strctReq.CustomValue.TerminalTransCounter))
				{
					FenriVio.m_intServiceRequestNumber = Convert.ToInt32(m_strctReq.CustomValue.TerminalTransCounter);
				}

				// Action "00" picks one purchase builder: telephone/mail order comes first, then
				// tip prompting, then a plain purchase. Each builder sets m_strctResp through
				// ParseProcessorResponse.
				switch (m_strctReq.Action)
				{
					case "00":
						if (FenriVio._telephoneMailOrder)
							ProcessTelephoneMailOrderPurchase(m_strctReq.IsOnline);
						else if (FenriVio._promptForTip)
							ProcessPurchaseWithTip(m_strctReq.IsOnline);
						else
							ProcessPurchase(m_strctReq.IsOnline);
						break;
					case "10":
						ProcessRefund(m_strctReq.IsOnline);
						break;
					case "30":
						ProcessVoid(m_strctReq.IsOnline);
						break;
					case "29":
						
						bool result = ProcessPing();
						// This replaces the code ParseProcessorResponse set: "0" when a reply came
						// back marked Success, otherwise "11".
						if (result)
							m_strctResp.ResponseCode = "0";
						else
							m_strctResp.ResponseCode = "11";

						break;
					// Both action codes run the same batch close request.
					case "51":
					case "53":
						ProcessBatchClose();
						break;
					case "55":
						ProcessGetBatchTotals();
						break;
					default:
						m_strctResp.ResponseCode = "-1";
						m_strctResp.Verbiage = "Unsupported functionality: " + m_strctReq.Action;
						break;
				}
			}
			catch (SocketException ex)
			{
				// 10060 (timed out) and 10061 (connection refused) give "200". The timeout from
				// the first connect is already answered inside the try, so it never reaches this
				// branch.
				if (ex.ErrorCode == 10060 || ex.ErrorCode == 10061)
				{
					m_strctResp.ResponseCode = "200";
					m_strctResp.Verbiage = ex.Message;
				}
				else
				{
					m_strctResp.ResponseCode = "-1";
					m_strctResp.Verbiage = ex.Message;
				}
			}
			catch (Exception ex)
			{
				m_strctResp.ResponseCode = "-1";
				m_strctResp.Verbiage = ex.Message;
			}
			return WriteTransResult();
		}

		/// <summary>
		/// CompType is used as the host name and SerialPort as the TCP port. The TcpClient
		/// constructor connects at once, so a socket failure surfaces here, and a non-numeric port
		/// makes int.Parse throw a FormatException.
		/// </summary>
		private void InitComComponent()
		{
			if (m_strctReq.CompType == "SERIAL")
			{
				throw new NotImplementedException();
			}
			else
			{
				// An empty token means a fresh connection owned by this call. Any other token must
				// match a live, connected entry in the TablePay connection pool, or the request
				// fails with a general exception that the outer catch turns into "-1".
				if (m_strctReq.TablePayTransactionToken == Guid.Empty)
				{
					m_tcpClient = new TcpClient(m_strctReq.CompType, int.Parse(m_strctReq.SerialPort));
				}
				else
				{
					if (TablePayProcessorListener._terminalConnectionPool.ContainsKey(m_strctReq.TablePayTransactionToken))
					{
						m_tcpClient = TablePayProcessorListener._terminalConnectionPool[m_strctReq.TablePayTransactionToken].TcpClient;
					}
					if (m_tcpClient == null || !m_tcpClient.Connected)
					{
						throw new Exception("TablePay transaction token supplied, but connection not found or is closed");
					}		
				}
			}

		}

		/// <summary>
		/// Pads to at least two digits: 7 becomes "07", while 123 stays "123".
		/// </summary>
		internal string GetNextServiceRequestNumber()
		{
			//Service request is formatted as a number prefixed by 0
			return FenriVio.m_intServiceRequestNumber.ToString().PadLeft(2, '0');
		}

		/// <summary>
		/// Builds resource keys by padding the code to three characters: "5" becomes "SPSI_RC_005",
		/// while "P01" and "1234" stay unpadded after the prefix.
		/// </summary>
		internal string GetResponseCodeResourceName(string responseCode)
		{
			return string.Format("{0}{1}", RESPONSE_CODE_REFIX, responseCode.PadLeft(3, '0'));
		}

		/// <summary>
		/// Prefixes the ASCII bytes with a two-byte big-endian length and keeps only the low 16
		/// bits of the count. For a 300-byte message the count is 0x012C. On a little-endian
		/// machine byte [0] (0x2C) is inserted first and byte [1] (0x01) in front of it, giving
		/// 0x01 0x2C.
		/// </summary>
		internal byte[] MessageToByteArray(string message)
		{
			var responseBytes = Encoding.ASCII.GetBytes(message).ToList();
			var responseLength = responseBytes.Count;
			byte[] responseLengthBytes = BitConverter.GetBytes(responseLength);
			if (BitConverter.IsLittleEndian)
			{
				responseBytes.Insert(0, responseLengthBytes[0]);
				responseBytes.Insert(0, responseLengthBytes[1]);
			}
			else
			{
				// Here the low-order bytes sit at indexes 3 and 2, and inserting them in this
				// order gives the same big-endian prefix.
				responseBytes.Insert(0, responseLengthBytes[3]);
				responseBytes.Insert(0, responseLengthBytes[2]);
			}
			return responseBytes.ToArray();
		}

		/// <summary>
		/// A null reply, which is what ProcessTransactionRequest returns after any exception,
		/// becomes response code "2" with a generic message.
		/// </summary>
		private void ParseProcessorResponse(ProcessorMessage responseMessage)
		{
			//Parse response in PayLTool.ProcessorMessage - save in ProcessorResponseParam
			if (responseMessage == null)
			{
				m_strctResp.ResponseCode = "2";
				m_strctResp.Verbiage = "Processing Error";
				return;
			}



			if (!string.IsNullOrWhiteSpace(responseMessage["82"]))
			{
				DateTime rd;
				DateTime.TryParse(responseMessage["82"], out rd);
			}

			// For the three operation codes marked as tip purchases, the approved amount is the
			// sum of fields 01 and 02. For example, "1000" and "150" give "1150". A non-numeric
			// value makes Convert.ToInt32 throw into ProcessMessage's catch.
			if (responseMessage["13"] == "03" || responseMessage["13"] == "11" || responseMessage["13"] == "24") // Purchase with Tip
			{
				int amount = 0;
				int tip = 0;
				if (!string.IsNullOrWhiteSpace(responseMessage["01"]))
					amount = Convert.ToInt32(responseMessage["01"]);
				if (!string.IsNullOrWhiteSpace(responseMessage["02"]))
					tip = Convert.ToInt32(responseMessage["02"]);
				m_strctResp.ApprovedAmount = (amount + tip).ToString();
			}
			else if (m_strctReq.Action == "29")
			{
				m_strctResp.HostRespText = string.Format("(POS # {0} / App Ver: {1})", responseMessage["37"], responseMessage["81"]);

			}
			else  // Normal response on approval
			{
				m_strctResp.ApprovedAmount = responseMessage["01"];
			}
			
		

			m_strctResp.Tip = responseMessage["02"];	// Tip
			m_strctResp.TransStatus = responseMessage["11"];	// Transaction Status
			m_strctResp.TransDate = responseMessage["41"];	// Transaction Date
			m_strctResp.TransTime = responseMessage["42"];	// Transaction Time
			m_strctResp.InvoiceNo = responseMessage["72"];	// Invoice number
			m_strctResp.TermRefNo = responseMessage["75"];	// Terminal Reference Number
			m_strctResp.CustomerCardDescription = responseMessage["60"];
			m_strctResp.CardNumber = responseMessage["06"]; // Card Number
			m_strctResp.Language = this.ParseLanguage(responseMessage["61"]);	// Language
			m_strctResp.CustomerName = responseMessage["29"];

			// Gives "True" for any value other than exactly "0", a missing field included.
			m_strctResp.SignatureReq = (responseMessage["46"] != "0").ToString();

			m_strctResp.AuthCode = responseMessage["03"];	// Authorization Code
			m_strctResp.ResponseCode = responseMessage["11"];	// Response Code
			m_strctResp.HostRespText = responseMessage["31"];	// Host response
			m_strctResp.BatchNo = responseMessage["43"];	// Batch No
			m_strctResp.TerminalID = responseMessage["38"];
			m_strctResp.SequenceNumber = responseMessage["12"];	// Sequence Number
			m_strctResp.TransactionReferenceNumber = responseMessage["75"];

			// Only actions 51 and 55 take both receipts from field 65. Every other action takes
			// the terminal receipt from 39 and the merchant receipt from 64.
			if (m_strctReq.Action == "51"
				 || m_strctReq.Action == "55")
			{
				m_strctResp.TerminalReceipt = ParseReceipt(responseMessage["65"]);
				m_strctResp.MerchantReceipt = ParseReceipt(responseMessage["65"]);
			}
			else
			{
				m_strctResp.TerminalReceipt = ParseReceipt(responseMessage["39"]);     // Terminal Receipt
				m_strctResp.MerchantReceipt = ParseReceipt(responseMessage["64"]);     // Merchant Receipt
			}


			m_strctResp.CardEntryMode = responseMessage["66"];

			string strCardType = responseMessage["07"];

			m_strctResp.EmvAid = responseMessage["26"];
			m_strctResp.EmvTsi = responseMessage["69"];
			m_strctResp.EmvName = responseMessage["27"];
			m_strctResp.Account = responseMessage["25"];

			// ResponseCode was first copied from field 11 and is now replaced: "0" on the success
			// code, otherwise "2". ParseError can then overwrite "2" with a mapped resource value.
			if (responseMessage["11"] == ProcessorMessage.ResponseCodes.SPSI_RESPONSECODE_SUCCESS)
			{

				//Transaction Approved
				m_strctResp.ResponseCode = "0";
				m_strctResp.CardType = ParseCardType(strCardType, m_strctResp.CardNumber);
			}
			else if (responseMessage["11"] == "2")
			{
				//Declined
				m_strctResp.ResponseCode = "2";
				m_strctResp.Verbiage = ParseError(responseMessage["11"]);
			}
			else
			{
				//Error
				m_strctResp.ResponseCode = "2";
				m_strctResp.Verbiage = ParseError(responseMessage["11"]);
			}

		}

		/// <summary>
		/// Trims the terminal code before matching, so " V " gives "VISA". Codes not listed, and
		/// those mapped explicitly to it, give "UNKNOWN". A null code throws on Trim.
		/// </summary>
		private string ParseCardType(string strTransCardType, string strCardNo)
		{
			switch (strTransCardType.Trim())
			{
				case "V":
					return "VISA";
				case "M":
					return "M/C";
				case "AX":
					return "AMEX";
				case "AD":
					return "ACCORDD";
				case "MP":
					return "VISA";
				case "P":
				case "PI":
					return "DEBIT";
				case "JS":
					return "SEARS";
				case "DI":
					return "DISCOVER";
				case "CP":
					return "UNKNOWN";
				case "CA":
					return "CASH";
				case "FP":
					return "UNKNOWN";
				default:
					return "UNKNOWN";

			}
		}

		/// <summary>
		/// The first character of the code picks the wording. The default branch and codes starting
		/// with "C" also replace m_strctResp.ResponseCode with the mapped value from the RENVOLIA
		/// resource table. That value becomes null when no resource matches.
		/// </summary>
		private string ParseError(string errorCode)
		{

			if (errorCode == null)
				return "No error code returned";

			// This first lookup stays as the message for "G" codes. The branches below replace it
			// for other prefixes.
			string strError = __PROCESSORMESSAGES.ResourceManager.GetString(GetResponseCodeResourceName(errorCode));

			// An empty code makes Substring throw here, outside the try, so the exception reaches
			// the caller.
			string firstErrorChar = errorCode.Substring(0, 1);
			try
			{
				switch (firstErrorChar)
				{
					default:
						m_strctResp.ResponseCode = __PROCESSORMESSAGES_RENVOLIA.ResourceManager.GetString(GetResponseCodeResourceName(errorCode));
						strError = __PROCESSORMESSAGES.ResourceManager.GetString(GetResponseCodeResourceName(errorCode));
						PayLTool.PayLLogger.WriteLog(LogType.ERROR, strError);
						break;
					case "A":
						strError = "Unsupported Function: FANBOX";
						break;
					case "C":
						m_strctResp.ResponseCode = __PROCESSORMESSAGES_RENVOLIA.ResourceManager.GetString(GetResponseCodeResourceName(errorCode));
						strError = __PROCESSORMESSAGES.ResourceManager.GetString(GetResponseCodeResourceName(errorCode));
						PayLTool.PayLLogger.WriteLog(LogType.ERROR, strError);
						break;
					case "F":
						strError = "Invalid Format: " + __PROCESSORMESSAGES.ResourceManager.GetString(GetResponseCodeResourceName(errorCode));
						PayLTool.PayLLogger.WriteLog(LogType.ERROR, strError);
						break;
					case "L":
						strError = "Terminal Error: " + __PROCESSORMESSAGES.ResourceManager.GetString(GetResponseCodeResourceName(errorCode));
						PayLTool.PayLLogger.WriteLog(LogType.ERROR, strError);
						break;
					// The rest of the code after "M" is treated as a field id. For example, "M72"
					// looks up the data element name for "72".
					case "M":
						string strFieldId = errorCode.Substring(1);
						strError = "Mantory Field missing: " + ProcessorMessage.DataElementTypes.GetDataElementNameByValue(strFieldId);
						PayLTool.PayLLogger.WriteLog(LogType.ERROR, strError);
						break;
					case "V":
						strError = "Field out of range: " + __PROCESSORMESSAGES.ResourceManager.GetString(GetResponseCodeResourceName(errorCode));
						PayLTool.PayLLogger.WriteLog(LogType.ERROR, strError);
						break;
					case "G":
						break;
				}
			}
			catch (Exception ex)
			{
				//Did not find a custom exception message on errorCode
				PayLTool.PayLLogger.WriteLog(LogType.ERROR, strError);
			}
			// A null or empty message, such as a missing resource, becomes "Unknown error code "
			// plus the code.
			if (!string.IsNullOrEmpty(strError))
				return strError;
			else
				return "Unknown error code " + errorCode;

		}

		/// <summary>
		/// Only "0" and "1" are mapped. Anything else, null included, gives an empty string.
		/// </summary>
		private string ParseLanguage(string strLanguage)
		{
			switch (strLanguage)
			{
				case "0":
					return "FRA";
				case "1":
					return "ENG";
				default:
					return "";
			}
		}

		/// <summary>
		/// Splits on the two-character RS+GS sequence and joins the pieces with
		/// Environment.NewLine. A null receipt makes Split throw.
		/// </summary>
		private string ParseReceipt(string originalReceipt)
		{
			byte[] array = new byte[] { (byte)RequestProcessing.__MSG_RS, (byte)RequestProcessing.__MSG_GS };
			string separator = Encoding.ASCII.GetString(array);

			string[] lines = originalReceipt.Split(new string[] { separator }, StringSplitOptions.None);
			for (int i = 0; i < lines.Length; i++)
			{
				if (!string.IsNullOrWhiteSpace(lines[i]))
				{
					// Each non-blank line longer than six characters loses its first six. For
					// example, "ABCDEFTotal" becomes "Total". Shorter and blank lines are kept as
					// they are.
					if (lines[i].Length > 6)
					{
						lines[i] = lines[i].Substring(6);
					}
					else
					{
						lines[i] = lines[i];
					}

				}
			}
			return string.Join(Environment.NewLine, lines);
		}

		/// <summary>
		/// Batch close sends operation code "31" plus element 08 set to "0", with detail and a
		/// preformatted record requested. The reply's receipts come from field 65 because the
		/// action is 51 or 53.
		/// </summary>
		private void ProcessBatchClose()
		{
			ProcessorMessage batchCloseMessage = new ProcessorMessage();

			batchCloseMessage.AddDataElement("15", GetNextServiceRequestNumber());
			batchCloseMessage.AddDataElement("09", "02");
			batchCloseMessage.AddDataElement("13", "31");
			batchCloseMessage.AddDataElement("08", "0");

			ProcessorMessage.SPSI_PROCESSING_OPTIONS flags = new ProcessorMessage.SPSI_PROCESSING_OPTIONS()
			{
				PrintAtPaymentTerminal = FenriVio.TERMINALOPTION_PRINTATTERMINAL,
				ReturnDetail = true,
				ReturnPreformattedTransactionRecord = true

			};

			batchCloseMessage.AddDataElement("40", flags.ValueString);


			// Process Transaction Request
			ProcessorMessage responseMessage = ProcessTransactionRequest(batchCloseMessage);
			ParseProcessorResponse(responseMessage);
		}

		internal void ProcessTablePaySettlementResult(ProcessorMessage message)
		{
			ProcessTransactionRequest(message);
		}

		/// <summary>
		/// Same shape as ProcessBatchClose, but with operation code "30" and no element 08.
		/// </summary>
		private void ProcessGetBatchTotals()
		{
			ProcessorMessage batchCloseMessage = new ProcessorMessage();

			batchCloseMessage.AddDataElement("15", GetNextServiceRequestNumber());
			batchCloseMessage.AddDataElement("09", "02");
			batchCloseMessage.AddDataElement("13", "30");

			ProcessorMessage.SPSI_PROCESSING_OPTIONS flags = new ProcessorMessage.SPSI_PROCESSING_OPTIONS()
			{
				PrintAtPaymentTerminal = FenriVio.TERMINALOPTION_PRINTATTERMINAL,
				ReturnDetail = true,
				ReturnPreformattedTransactionRecord = true

			};

			batchCloseMessage.AddDataElement("40", flags.ValueString);


			// Process Transaction Request
			ProcessorMessage responseMessage = ProcessTransactionRequest(batchCloseMessage);
			ParseProcessorResponse(responseMessage);
		}

		private void ProcessTelephoneMailOrderPurchase()
		{
			ProcessTelephoneMailOrderPurchase(true);
		}

		/// <summary>
		/// Operation code "04" online or "12" offline. Offline requests also carry the
		/// authorization number in element 03, and manual card entry adds element 68.
		/// </summary>
		private void ProcessTelephoneMailOrderPurchase(bool isOnline)
		{
			ProcessorMessage mailOrderPurchaseMessage = new ProcessorMessage();

			mailOrderPurchaseMessage.AddDataElement("15", GetNextServiceRequestNumber());
			mailOrderPurchaseMessage.AddDataElement("09", "02");

			if (!isOnline)
				mailOrderPurchaseMessage.AddDataElement("13", "12");
			else
				mailOrderPurchaseMessage.AddDataElement("13", "04");

			mailOrderPurchaseMessage.AddDataElement("01", m_strctReq.Amount);
			mailOrderPurchaseMessage.AddDataElement("72", m_strctReq.InvoiceNumber);

			if (m_strctReq.UseManualCardEntry)
			{
				mailOrderPurchaseMessage.AddDataElement("68", "1");
			}

			if (!isOnline)
			{
				mailOrderPurchaseMessage.AddDataElement("03", m_strctReq.OfflineAuthorizationNumber);
			}

			ProcessorMessage.SPSI_PROCESSING_OPTIONS flags = new ProcessorMessage.SPSI_PROCESSING_OPTIONS()
			{
				PrintAtPaymentTerminal = FenriVio.TERMINALOPTION_PRINTATTERMINAL,
				ReturnDetail = true,
				ReturnPreformattedTransactionRecord = true

			};

			mailOrderPurchaseMessage.AddDataElement("40", flags.ValueString);



			// Process Transaction Request
			ProcessorMessage responseMessage = ProcessTransactionRequest(mailOrderPurchaseMessage);
			ParseProcessorResponse(responseMessage);
		}

		private void ProcessTelephoneMailOrderPurchaseOffline()
		{
			ProcessTelephoneMailOrderPurchase(false);
		}

		/// <summary>
		/// Sends operation code "99" without asking for a preformatted record.
		/// ParseProcessorResponse fills m_strctResp, and ProcessMessage then replaces its
		/// ResponseCode from the returned bool.
		/// </summary>
		private bool ProcessPing()
		{
			ProcessorMessage pingMessage = new ProcessorMessage();
			pingMessage.AddDataElement("15", GetNextServiceRequestNumber());
			pingMessage.AddDataElement("09", "02");
			pingMessage.AddDataElement("13", "99");

			ProcessorMessage.SPSI_PROCESSING_OPTIONS flags = new ProcessorMessage.SPSI_PROCESSING_OPTIONS()
			{
				PrintAtPaymentTerminal = FenriVio.TERMINALOPTION_PRINTATTERMINAL,
				ReturnDetail = true,
				ReturnPreformattedTransactionRecord = false

			};

			pingMessage.AddDataElement("40", flags.ValueString);
			// Process Transaction Request
			ProcessorMessage responseMessage = ProcessTransactionRequest(pingMessage);
			ParseProcessorResponse(responseMessage);

			return responseMessage != null && responseMessage.Success;
		}

		private void ProcessPurchase()
			 { ProcessPurchase(true); }

		/// <summary>
		/// Operation code "01" online or "10" offline. The amount and invoice number are passed as
		/// given in the request.
		/// </summary>
		private void ProcessPurchase(bool isOnline)
		{
			ProcessorMessage purchaseMessage = new ProcessorMessage();

			purchaseMessage.AddDataElement("15", GetNextServiceRequestNumber());
			purchaseMessage.AddDataElement("09", "02");

			if (!isOnline)
				purchaseMessage.AddDataElement("13", "10");
			else
				purchaseMessage.AddDataElement("13", "01");

			purchaseMessage.AddDataElement("01", m_strctReq.Amount);
			purchaseMessage.AddDataElement("72", m_strctReq.InvoiceNumber);

			if (m_strctReq.UseManualCardEntry)
			{
				purchaseMessage.AddDataElement("68", "1");
			}

			if (!isOnline)
			{
				purchaseMessage.AddDataElement("03", m_strctReq.OfflineAuthorizationNumber);
			}

			ProcessorMessage.SPSI_PROCESSING_OPTIONS flags = new ProcessorMessage.SPSI_PROCESSING_OPTIONS()
			{
				PrintAtPaymentTerminal = FenriVio.TERMINALOPTION_PRINTATTERMINAL,
				ReturnDetail = true,
				ReturnPreformattedTransactionRecord = true

			};

			purchaseMessage.AddDataElement("40", flags.ValueString);


			// Process Transaction Request
			ProcessorMessage responseMessage = ProcessTransactionRequest(purchaseMessage);
			ParseProcessorResponse(responseMessage);
		}

		private void ProcessPurchaseOffline()
		{
			ProcessPurchase(false);
		}

		private void ProcessPurchaseWithTip()
		{
			ProcessPurchaseWithTip(true);
		}

		/// <summary>
		/// Operation code "03" online or "11" offline. These codes are among those
		/// ParseProcessorResponse treats as tip purchases when summing amount and tip.
		/// </summary>
		private void ProcessPurchaseWithTip(bool isOnline)
		{
			ProcessorMessage purchaseMessage = new ProcessorMessage();

			purchaseMessage.AddDataElement("15", GetNextServiceRequestNumber());
			purchaseMessage.AddDataElement("09", "02");

			if (!isOnline)
				purchaseMessage.AddDataElement("13", "11");
			else
				purchaseMessage.AddDataElement("13", "03");
			
			purchaseMessage.AddDataElement("01", m_strctReq.Amount);
			purchaseMessage.AddDataElement("72", m_strctReq.InvoiceNumber);

			if (!isOnline)
			{
				decimal tipAmtCent = default(decimal);
				decimal.TryParse(m_strctReq.TipAmount, out tipAmtCent);
				// Turns the tip into a digit string with no separators using the current culture.
				// For example, "12.5" formats as "12.50" and becomes "1250", and "1234.5" becomes
				// "123450". An unparsable tip stays 0 and becomes "000".
				purchaseMessage.AddDataElement("02", tipAmtCent.ToString("N2").Replace(".", "").Replace(",", ""));
			}
			if (m_strctReq.UseManualCardEntry)
			{
				purchaseMessage.AddDataElement("68", "1");
			}

			if (!isOnline)
			{
				purchaseMessage.AddDataElement("03", m_strctReq.OfflineAuthorizationNumber);
			}

			ProcessorMessage.SPSI_PROCESSING_OPTIONS flags = new ProcessorMessage.SPSI_PROCESSING_OPTIONS()
			{
				PrintAtPaymentTerminal = FenriVio.TERMINALOPTION_PRINTATTERMINAL,
				ReturnDetail = true,
				ReturnPreformattedTransactionRecord = true

			};

			purchaseMessage.AddDataElement("40", flags.ValueString);




			// Process Transaction Request
			ProcessorMessage responseMessage = ProcessTransactionRequest(purchaseMessage);
			ParseProcessorResponse(responseMessage);
		}

		private void ProcessPurchaseWithTipOffline()
		{
			ProcessPurchaseWithTip(false);
		}

		private void ProcessPurchaseWithCashBack()
		{
			throw new NotImplementedException("Purchase with Cashback not implemented");
		}

		private void ProcessRefund()
		{
			ProcessRefund(true);
		}

		/// <summary>
		/// Operation code "05" online or "13" offline. The original authorization code goes in
		/// element 03, and the original invoice goes in element 72 only when it is not blank.
		/// </summary>
		private void ProcessRefund(bool isOnline)
		{
			ProcessorMessage refundMessage = new ProcessorMessage();

			refundMessage.AddDataElement("15", GetNextServiceRequestNumber());

			refundMessage.AddDataElement("09", "02");

			if (!isOnline)
				refundMessage.AddDataElement("13", "13");
			else
				refundMessage.AddDataElement("13", "05");
			refundMessage.AddDataElement("01", m_strctReq.Amount);
			refundMessage.AddDataElement("03", m_strctReq.VoidOrigAthCode);

			if (!string.IsNullOrWhiteSpace(m_strctReq.VoidOrigInvoiceNo))
			{
				refundMessage.AddDataElement("72", m_strctReq.VoidOrigInvoiceNo);
			}

			if (m_strctReq.UseManualCardEntry)
			{
				refundMessage.AddDataElement("68", "1");
			}

			if (!isOnline)
			{
				refundMessage.AddDataElement("03", m_strctReq.OfflineAuthorizationNumber);
			}

			ProcessorMessage.SPSI_PROCESSING_OPTIONS flags = new ProcessorMessage.SPSI_PROCESSING_OPTIONS()
			{
				PrintAtPaymentTerminal = FenriVio.TERMINALOPTION_PRINTATTERMINAL,
				ReturnDetail = true,
				ReturnPreformattedTransactionRecord = true

			};

			refundMessage.AddDataElement("40", flags.ValueString);




			// Process Transaction Request
			ProcessorMessage responseMessage = ProcessTransactionRequest(refundMessage);
			ParseProcessorResponse(responseMessage);
		}

		private void ProcessRefundOffline()
		{
			ProcessRefund(false);
		}

		/// <summary>
		/// Process a request against the Quanedor payment terminal.  This method is used by the interface @ProcessTablePaySettlementResult
		/// </summary>
		internal ProcessorMessage ProcessTransactionRequest(ProcessorMessage transactionMessage)
		{

			// Any exception, including a receive timeout or a null m_tcpClient, is logged and
			// turns into a null return, which ParseProcessorResponse reports as code "2".
			try
			{
				byte[] msgBytes = transactionMessage.ToByteArray(true);

				PayLLogger.WriteCommMsg("Quanedor.ProcessTransactionRequest: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Message sent: " + Encoding.UTF7.GetString(msgBytes), m_intLogProc, 1);

				ProcessorMessage responseMessage = new ProcessorMessage();

				// The request is sent once. Each later send in the loop is a continuation message
				// built from the same request.
				m_tcpClient.Client.Send(msgBytes);

				bool transactionComplete = false;
				while (!transactionComplete)
				{
					// Receive Transaction Response
					MemoryStream ms = new MemoryStream();
					byte[] rcvBuffer = new byte[SPSI_MAX_PACKET_LEN];
					int i = 0;
					// Set before each reply, so every reply gets the full timeout rather than one
					// timeout shared by the whole exchange.
					m_tcpClient.Client.ReceiveTimeout = intTransTOMilliSec;
					// A single read may hold only part of a reply. Reading continues until the
					// two-byte big-endian length prefix and the bytes it counts are in, and stops
					// early on a zero-byte read, which means the peer closed the connection.
					do
					{
						i = m_tcpClient.Client.Receive(rcvBuffer);
						ms.Write(rcvBuffer, 0, i);

					} while (i != 0 && (ms.Length < 2 || ms.Length < 2 + (ms.GetBuffer()[0] << 8 | ms.GetBuffer()[1])));

					PayLLogger.WriteCommMsg("Quanedor.ProcessTransactionRequest: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Message received: " + Encoding.UTF7.GetString(ms.ToArray()), m_intLogProc, 1);





					// Each reply is parsed on its own for its field 11 status and also appended to
					// responseMessage, which is what the caller parses.
					ProcessorMessage workingResponse = new ProcessorMessage(Encoding.UTF7.GetString(ms.ToArray()));


					// Append data to total response message
					responseMessage.Append(workingResponse);

					// P01, P02 and P03 each get a continuation message, and the loop reads again.
					// Any other status, success included, ends the exchange.
					if (workingResponse["11"] == "P01")
					{
						byte[] adviceResponseMsgBytes = transactionMessage.ToContinuationMessageByteArray (true);
						PayLLogger.WriteCommMsg("Quanedor.ProcessTransactionRequest: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Message sent: " + Encoding.UTF7.GetString(adviceResponseMsgBytes), m_intLogProc, 1);
						m_tcpClient.Client.Send(adviceResponseMsgBytes);
					}
					else if (workingResponse["11"] == "P02" || workingResponse["11"] == "P03")
					{
						// Continue listening because there are still messages to come
						byte[] adviceResponseMsgBytes = transactionMessage.ToContinuationMessageByteArray(true);
						PayLLogger.WriteCommMsg("Quanedor.ProcessTransactionRequest: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Message sent: " + Encoding.UTF7.GetString(adviceResponseMsgBytes), m_intLogProc, 1);
						m_tcpClient.Client.Send(adviceResponseMsgBytes);

					}
					else if (workingResponse["11"] == ProcessorMessage.ResponseCodes.SPSI_RESPONSECODE_SUCCESS)
					{
						// Transaction completed
						transactionComplete = true;
					}
					else
					{
						// Transaction complete - error
						transactionComplete = true;
					}
				}

				// Only a connection this instance opened is closed. A pooled TablePay connection
				// stays open for its owner.
				if (m_strctReq.TablePayTransactionToken == Guid.Empty)
				{
				
					m_tcpClient.Close();
				}
				// Clearing the field means every later call needs a new InitComComponent. Without
				// one the send throws, which the catch turns into a null return.
				m_tcpClient = null;

				// Return Transaction response
				return responseMessage;
			}
			catch (Exception ex2)
			{
				PayLLogger.WriteLog(LogType.ERROR, ex2);

				// error occurred
				return null;
			}
		}

		private void ProcessVoid()
		{
			ProcessVoid(true);
		}

		/// <summary>
		/// Operation code "06" online or "14" offline. The original transaction is identified by
		/// its reference number in element 75, not by invoice.
		/// </summary>
		private void ProcessVoid(bool isOnline)
		{
			ProcessorMessage refundMessage = new ProcessorMessage();

			refundMessage.AddDataElement("15", GetNextServiceRequestNumber());

			refundMessage.AddDataElement("09", "02");

			if (!isOnline)
				refundMessage.AddDataElement("13", "14");
			else
				refundMessage.AddDataElement("13", "06");
			refundMessage.AddDataElement("01", m_strctReq.Amount);
			refundMessage.AddDataElement("75", m_strctReq.VoidOrigTrxRefNumber);

			if (m_strctReq.UseManualCardEntry)
			{
				refundMessage.AddDataElement("68", "1");
			}

			if (!isOnline)
			{
				refundMessage.AddDataElement("03", m_strctReq.OfflineAuthorizationNumber);
			}

			ProcessorMessage.SPSI_PROCESSING_OPTIONS flags = new ProcessorMessage.SPSI_PROCESSING_OPTIONS()
			{
				PrintAtPaymentTerminal = FenriVio.TERMINALOPTION_PRINTATTERMINAL,
				ReturnDetail = true,
				ReturnPreformattedTransactionRecord = true
			};

			refundMessage.AddDataElement("40", flags.ValueString);


			// Process Transaction Request
			ProcessorMessage responseMessage = ProcessTransactionRequest(refundMessage);
			ParseProcessorResponse(responseMessage);
		}

		private void ProcessVoidOffline()
		{
			ProcessVoid(false);
		}

		/// <summary>
		/// Maps terminal digits to entry letters. "0" and "4" both give "S", "3" and "5" both give
		/// "M", and anything else, null included, gives "O".
		/// </summary>
		private string ResolveCardEntryMode(string strMsgData)
		{
			// Possible values
			//S = Swipe
			//I = Short Wave Proximity device
			//C = CTLSChip
			//M = Manual
			//N = No Card Band Read
			//O = Other

			switch (strMsgData)
			{
				case "0":
					return "S";
				case "1":
					return "I";
				case "2":
					return "C";
				case "3":
					return "M";
				case "4":
					return "S";
				case "5":
					return "M";
				case "6":
					return "N";
				default:
					return "O";
			}
		}

		/// <summary>
		/// Return a message to the TablePay Library to display to the payment user on the status of the transaction.
		/// </summary>
		private string ResolveProcessorToRenvoliaResponseCode(string responseCode)
		{

			// Looks up the padded key, for example "SPSI_RC_005", with the given culture, so
			// ResourceManager falls back to neutral resources when that culture has no entry.
			string responseCodeResourceKey = GetResponseCodeResourceName(responseCode);
			System.Globalization.CultureInfo culture = new System.Globalization.CultureInfo("pm-CA");
			return __PROCESSORMESSAGES.ResourceManager.GetString(responseCodeResourceKey, culture);
		}

		private bool TransStatusIsApproved(string strStatus)
		{
			// Only the exact string "000" counts. "0" or "00" do not.
			return strStatus == "000";
		}

		private bool TransStatusIsNotComplete(string strStatus)
		{
			// Exactly "1", "2" or "3" count as not complete.
			return (strStatus == "1" || strStatus == "2" || strStatus == "3");
		}

		/// <summary>
		/// Called on every return path of ProcessMessage, so whatever m_strctResp holds at that
		/// point is what the caller receives.
		/// </summary>
		private string WriteTransResult()
		{

			return m_strctResp.SerializeResponse();

		}
	}
}
