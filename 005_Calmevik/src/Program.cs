/*
 * Runs a console host that takes one pipe-separated launch argument, reads a port, log level,
 * flags and country code from it, and then serves requests through a MsgSvr listener. Each
 * incoming request creates a RequestProcessing session tagged with the client token and stores it
 * in a shared static list. Sessions leave that list when a client-cleanup event arrives, when
 * their token reads "-1" after processing, or all together once listening ends. A static
 * constructor hooks assembly resolution so that referenced DLLs can be found in parent folders.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Collections;
using ZenbeVia;
using PayLTool;

namespace Calmevik
{
	static class Program
	{
		/// <summary>
		/// Log setting copied into every new session, taken from the tenth launch field.
		/// </summary>
		public static int intLogProc = 0;
		/// <summary>
		/// Starts at 3, but a present yet unparsable fourteenth field resets it to 0, because
		/// int.TryParse writes 0 on failure.
		/// </summary>
		public static int intFutureFlags = 3;
        public static string m_strCountryCode = "USA";

        /// <summary>
        /// Shared list of live RequestProcessing sessions, added to by ProcessMessage and pruned by
        /// RemoveClientToken.
        /// </summary>
        static ArrayList m_oClientTokensInstance = new ArrayList();

		/// <summary>
		/// The static constructor runs before Main, so the resolver is in place before any types
		/// from ZenbeVia or PayLTool have to load.
		/// </summary>
		static Program()
		{
			AppDomain.CurrentDomain.AssemblyResolve += ResolveAssemblyPath;
		}

		static void Main(string[] args)
		{
			try
			{
				if (args.Length != 1)
				{
					throw new Exception("Invalid launch parameter(1).");
				}

                // For example, "9000|x|…|countrycode=CAN" splits into fields whose first entry,
                // "9000", becomes the port.
                string[] arrLaunchParams = args[0].Split('|');
				int intPortNumber;

				if (arrLaunchParams.Length >= 2)
				{
					if (!int.TryParse(arrLaunchParams[0], out intPortNumber))
					{
                        Environment.ExitCode = -1;
						return;
					}

					// Optional fields are read by position, and only when the argument has enough
					// entries.
					if (10 <= arrLaunchParams.Length)
					{
						int.TryParse(arrLaunchParams[9], out intLogProc);
					}

					if (14 <= arrLaunchParams.Length)
					{
						int.TryParse(arrLaunchParams[13], out intFutureFlags);
					}
				}
				else
				{
					Environment.ExitCode = -1;
					return;
				}

                // Check country code information.
                string strCountryCode = new Func<string, string>(param => !string.IsNullOrWhiteSpace(param) && param.Contains('=') ? param.Substring(param.LastIndexOf('=')+1) : string.Empty)
                    .Invoke(arrLaunchParams.FirstOrDefault(x => x.ToLower().StartsWith("countrycode=")));
                
                // An empty value, such as one from "countrycode=" or from a missing field, keeps
                // the "USA" default.
                if (!string.IsNullOrEmpty(strCountryCode))
                {
                    m_strCountryCode = strCountryCode;
                }
                MsgSvr cMsgListener = new MsgSvr()
				{
					PortToListen = intPortNumber
				};
				cMsgListener.MessageProcessor += cMsgListener_MessageProcessor;
				// Once Listen4Request returns, the exit code is set and every remaining session is
				// disposed.
				cMsgListener.Listen4Request(false);

                Environment.ExitCode = 0;
                RemoveClientToken(string.Empty);

            }
			catch (Exception expErr)
			{
				PayLLogger.WriteLog(PayLLogger.LogType.FILE, expErr);
                Environment.ExitCode = -1;
			}
		}

		static System.Reflection.Assembly ResolveAssemblyPath(object sender, ResolveEventArgs args)
		{
			string appPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

			// Looks two folders above the executable's folder first, then three. For example, from
			// /r/a/b/app it tries /r/a/Name.dll and then /r/Name.dll.
			var path = Path.Combine(Directory.GetParent(Directory.GetParent(appPath).FullName).FullName,
						new AssemblyName(args.Name).Name + ".dll");
			if (!File.Exists(path))
				path = Path.Combine(Directory.GetParent(Directory.GetParent(Directory.GetParent(appPath).FullName).FullName).FullName,
						new AssemblyName(args.Name).Name + ".dll");
			// Returning null leaves the runtime to report its normal load failure.
			if (!File.Exists(path))
				return null;
			return Assembly.LoadFrom(path);
		}

		static void cMsgListener_MessageProcessor(object sender, MsgDataEvent e)
		{
			switch (e.EventType)
			{
				case MsgDataEvent.MsgType.REQ_CB:
                    // Only request events produce a reply, and an exception during processing
                    // turns it into an empty string.
                    e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken); 
					break;
				case MsgDataEvent.MsgType.ERR_CB:
					PayLLogger.WriteLog(PayLLogger.LogType.FILE, e.MsgValue);
					break;
                case MsgDataEvent.MsgType.CLN_CB:
                    {
                        // Cleanup events dispose and drop every session with this client's token.
                        RemoveClientToken(e.ClientToken);
                        break;
                    }
                   
				default:
					PayLLogger.WriteDebugMsg(e.MsgValue);
					break;
			}
		}

        /// <summary>
        /// An empty or null token disposes every session and clears the whole list. Any other
        /// token disposes and removes only the matching sessions. Disposal errors are
        /// swallowed.
        /// </summary>
        static void RemoveClientToken(string TokenID)
        {
            try
            {
                if (m_oClientTokensInstance.Count > 0)
                {
                    if (string.IsNullOrEmpty(TokenID))
                    {
                        try
                        {
                            // Disposal and Clear share one try block, so if any Dispose throws,
                            // the list is not cleared.
                            for (int index = 0; index < m_oClientTokensInstance.Count; index++)
                            {
                                ((RequestProcessing)m_oClientTokensInstance[index]).Dispose();
                            }
                            m_oClientTokensInstance.Clear();
                        }
                        catch
                        {
                        }
                    }
                    else
                    {
                        try
                        {
                            // Walks backward so that RemoveAt does not shift the next unchecked
                            // entry into an index already visited.
                            for (int index = m_oClientTokensInstance.Count - 1; index >= 0; index--)
                            {
                                if (((RequestProcessing)m_oClientTokensInstance[index]).TokenID == TokenID)
                                {
                                    ((RequestProcessing)m_oClientTokensInstance[index]).Dispose();
                                    m_oClientTokensInstance.RemoveAt(index);
                                }
                            }
                        }
                        catch
                        {
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, ex.Message);              
            }
        }

       static string  ProcessMessage(string MsgReq, string ClientTokenID)
        {
            RequestProcessing objRequestProcessing = null;
            // The request is deserialized into a separate parameter object before the session
            // handles the raw XML itself.
            ProcessorRequestParamCrDB objProcessorRequestParamCrDB = new ProcessorRequestParamCrDB();
            objProcessorRequestParamCrDB.DeSerializeXMLRequest(MsgReq);
            string responseXml = string.Empty;
            try
            {                
                if (objRequestProcessing == null)
                {
                    // Every call creates a fresh session, so the list can hold several entries for
                    // one token until cleanup.
                    objRequestProcessing = new RequestProcessing();
                    objRequestProcessing.TokenID = ClientTokenID;
                    
                    m_oClientTokensInstance.Add(objRequestProcessing);
                }

                // Process-wide launch settings are pushed into the session before each call.
                objRequestProcessing._logProcessing = intLogProc;
                objRequestProcessing._futureFlags = intFutureFlags;
                objRequestProcessing._countryCode = m_strCountryCode;
                responseXml = objRequestProcessing.ProcessMessage(MsgReq);
                // A token of "-1" after processing marks a one-shot session, which is disposed and
                // removed immediately.
                if (objRequestProcessing.TokenID == "-1")
                {
                    objRequestProcessing.Dispose();
                    m_oClientTokensInstance.Remove(objRequestProcessing);
                }
                return responseXml;
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, ex);
                
                // Failures are logged and answered with an empty response, and the created session
                // stays in the list.
                return "";
            }
            finally
            {
                objRequestProcessing = null;
            }
        }

	}
}
