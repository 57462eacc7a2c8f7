/*
 * Runs as a background bridge process. It reads all settings from one pipe-delimited launch
 * argument, then serves requests from a local socket listener until the listener returns. Main
 * stores the endpoint host, log level and credentials in shared statics, then attaches the event
 * handler before it starts listening. Each REQUEST event creates a RequestProcessing for the
 * client token, adds it to a shared list, and sends back its reply. CLOSECLIENT events dispose
 * that client's handlers. At shutdown, Main disposes every handler still in the list.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.IO;

using ZenbeVia;



namespace ca.renvolia.paymentprocessors.CT.PAX
{
	static class Program
	{
		#region Variables

		internal const string __APP_ID = "Renvolia, Inc.";

		/// <summary>
		/// These three are filled from "apiAuthKey=", "companyId=" and "merchantId=" launch fields
		/// and stay empty when a field is absent.
		/// </summary>
		internal static string __API_AUTH_KEY = string.Empty;
		internal static string __COMPANY_NUMBER = string.Empty;
		internal static string __MERCHANT_ID = string.Empty;
		/// <summary>
		/// Log level from the tenth launch field; it is copied into each new RequestProcessing
		/// before it handles a message.
		/// </summary>
		internal static int intLogProc = 0;

		#endregion

		internal static bool m_PrintBatchClose = false;
		internal static int m_intServiceRequestNumber = 0;
		/// <summary>
		/// Untyped list of RequestProcessing objects, cast back on every read; entries stay in it
		/// until their client closes, their token is "-1", or the process exits.
		/// </summary>
		private static ArrayList m_oClientTokensInstance = new ArrayList();

		internal static string __IP_ADDRESS = string.Empty;
		internal static int __IP_PORT = 0;

		// process status
		internal static bool _isOnline = true;
		internal static bool _manualTransaction = false;
		internal static string _manualTransactionForRegisister = string.Empty;
		internal static bool _promptForTip = false;

		#region Initialization

		/// <summary>
		/// The resolver is hooked in the static constructor so it is in place before Main touches
		/// ZenbeVia or PayLTool types; otherwise those assemblies could fail to load.
		/// </summary>
		static Program()
		{
			AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(ResolveAssemblyPath);
		}

		#endregion

		/// <summary>
		/// The main entry point for the application.
		/// </summary>
		static void Main(string[] args)
		{
			try
			{
				// All settings travel in one argument, so anything other than exactly one exits
				// with code -1 before the listener starts.
				if (args.Length != 1)
				{
					PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, "Invalid launch parameter(1).");
					System.Environment.ExitCode = -1;
					return;
				}


				// Field 0 is the local port and field 1 the gateway host. For example, "9000|h"
				// listens on port 9000 and calls host h.
				string[] sLaunchParams = args[0].Split('|');
				int iPort;
				if (sLaunchParams.Length >= 2)
				{
					if (!int.TryParse(sLaunchParams[0], out iPort))
					{
						PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, "Invalid local port value");
						System.Environment.ExitCode = -1;
						return;
					}

					EndPoints.EndPointHostName = sLaunchParams[1];

					if (sLaunchParams.Length >= 10)
					{
						// A non-numeric tenth field leaves intLogProc at 0, because TryParse
						// writes 0 on failure.
						int.TryParse(sLaunchParams[9], out intLogProc);
					}

					// The key fields are found by prefix at any position. Replace removes every
					// occurrence of the prefix in that field, not just the leading one.
					if (sLaunchParams.FirstOrDefault(x => x.StartsWith("apiAuthKey=")) != null)
					{
						__API_AUTH_KEY = sLaunchParams.FirstOrDefault(x => x.StartsWith("apiAuthKey=")).Replace("apiAuthKey=", string.Empty);
					}

					if (sLaunchParams.FirstOrDefault(x => x.StartsWith("companyId=")) != null)
					{
						__COMPANY_NUMBER = sLaunchParams.FirstOrDefault(x => x.StartsWith("companyId=")).Replace("companyId=", string.Empty);
					}

					if (sLaunchParams.FirstOrDefault(x => x.StartsWith("merchantId=")) != null)
					{
						__MERCHANT_ID = sLaunchParams.FirstOrDefault(x => x.StartsWith("merchantId=")).Replace("merchantId=", string.Empty);
					}
				}
				else
				{
					PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, "Invalid launch parameter(2)");
					System.Environment.ExitCode = -1;
					return;
				}


				MsgSvr cMsgListener = new MsgSvr();

				cMsgListener.PortToListen = iPort;
				// The handler is attached before Listen4Request, so no event arrives before it is
				// in place.
				cMsgListener.MessageProcessor += new EventHandler<MsgDataEvent>(cMsgListener_MessageProcessor);
				cMsgListener.Listen4Request(false);


				// Reached once Listen4Request returns; the empty token makes RemoveClientToken
				// dispose every remaining handler.
				System.Environment.ExitCode = 0;
				RemoveClientToken(string.Empty);
			}
			catch (Exception exp)
			{
				PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, exp);
				System.Environment.ExitCode = -1;
			}
		}

		private static void cMsgListener_MessageProcessor(object sender, MsgDataEvent e)
		{
			switch (e.EventType)
			{
				case MsgDataEvent.MsgType.REQUEST:
					// The reply is placed on the event object for the listener to send back; an
					// empty string means processing threw.
					e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken);
					break;
				case MsgDataEvent.MsgType.ERRORMSG:
					PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, e.MsgValue);
					break;
				case MsgDataEvent.MsgType.CLOSECLIENT:
					RemoveClientToken(e.ClientToken);
					break;
				case MsgDataEvent.MsgType.SERVERCLOSED:
					break;
				default:
					PayLTool.PayLLogger.WriteDebugMsg(e.MsgValue);
					break;
			}
		}

		/// <summary>
		/// An empty token disposes every handler and clears the list. A specific token disposes and
		/// removes only the matching ones.
		/// </summary>
		private static void RemoveClientToken(string TokenID)
		{
			try
			{
				if (m_oClientTokensInstance.Count > 0)
				{
					if (string.IsNullOrEmpty(TokenID))
					{
						try
						{
							for (int intCnt = 0; intCnt < m_oClientTokensInstance.Count; intCnt++)
							{
								((RequestProcessing)m_oClientTokensInstance[intCnt]).Dispose();
							}
							m_oClientTokensInstance.Clear();
						}
						catch
						{ }
					}
					else
					{
						try
						{
							// The loop runs backwards, so RemoveAt does not shift entries that
							// have not been checked yet.
							for (int intCnt = m_oClientTokensInstance.Count - 1; intCnt >= 0; intCnt--)
							{
								if (((RequestProcessing)m_oClientTokensInstance[intCnt]).TokenID == TokenID)
								{
									((RequestProcessing)m_oClientTokensInstance[intCnt]).Dispose();
									m_oClientTokensInstance.RemoveAt(intCnt);
								}
							}
						}
						catch
						{ }
					}
				}
			}
			catch (Exception exp)
			{
				PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, exp.Message);
			}
		}

		private static Assembly ResolveAssemblyPath(object sender, ResolveEventArgs args)
		{
			// Looks for "<name>.dll" two directory levels above the executable's folder, then
			// three levels above. For an executable in X\A\B\C, it tries X\A first, then X.
			string assemblyPath = Path.Combine(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");
			if (!File.Exists(assemblyPath))
			{ assemblyPath = Path.Combine(Directory.GetParent(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName).FullName, new AssemblyName(args.Name).Name + ".dll"); }

			// Returning null lets the runtime report its usual load failure for that assembly.
			if (!File.Exists(assemblyPath)) { return null; }

			return Assembly.LoadFrom(assemblyPath);
		}


		private static string ProcessMessage(string MsgReq, string ClientTokenID)
		{
			ProcessorRequestParamCrDB oMsg = new ProcessorRequestParamCrDB();
			oMsg.DeSerializeXMLRequest(MsgReq);

			string ServerResponse = string.Empty;

			RequestProcessing oRequestProcess = null;

			try
			{
				if (oRequestProcess == null)
				{
					// A fresh handler is built for every request, tagged with the client's token
					// and recorded so later CLOSECLIENT or shutdown can dispose it.
					oRequestProcess = new RequestProcessing();
					oRequestProcess.TokenID = ClientTokenID;
					m_oClientTokensInstance.Add(oRequestProcess);
				}


				oRequestProcess.m_intLogProc = intLogProc;
				ServerResponse = oRequestProcess.ProcessMessage(MsgReq);

				// A TokenID of "-1" after processing means the handler is disposed and dropped at
				// once instead of waiting for the client to close.
				if (oRequestProcess.TokenID == "-1")
				{
					oRequestProcess.Dispose();
					m_oClientTokensInstance.Remove(oRequestProcess);
				}
			}
			catch (Exception exp)
			{
				PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, exp);
				// The error is logged and an empty reply returned; the handler added above stays
				// in the list until its token is removed.
				return "";
			}
			finally
			{
				oRequestProcess = null;
			}

			return ServerResponse;
		}

		private static void ProcessConfigurationUpdate(string configurationXml)
		{
		}
	}
}
