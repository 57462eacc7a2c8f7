/*
 * Runs a local message listener that answers gift-card requests. Main reads one pipe-delimited
 * launch argument into a port, an optional card-number prefix and key=value settings, and stores
 * the client id and language in static properties that WebAPIClient reads later. Each incoming
 * request then goes through MsgListener_MessageProcessor to ProcessMessage, which builds a new
 * RequestProcessing for that message. The static constructor hooks assembly resolution before Main
 * runs, so dependent DLLs can load from two folders above the executable.
 */
using ZenbeVia;
using PayLTool;
using System;
using System.IO;
using System.Linq;
using System.Reflection;

namespace GiftCardUniversal
{
	internal static class Program
	{
		/// <summary>
		/// Set only by Main, from a clientid= segment, and left empty otherwise;
		/// WebAPIClient.GetApiClient puts it into the Basic auth header.
		/// </summary>
		internal static string ClientId { get; set; } = string.Empty;
		internal static string DefaultLanguage { get; set; } = "en";
		internal static WebAPIClient WebAPIClient;
		/// <summary>
		/// Taken by position from the fifth launch segment and passed to every RequestProcessing
		/// that ProcessMessage creates.
		/// </summary>
		private static string _renvoliaCardNumberConversionPrefix = string.Empty;

		static Program()
		{
			WebAPIClient = new WebAPIClient();
			AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(ResolveAssemblyPath);
		}

		private static void Main(string[] args)
		{
			try
			{
				if (args.Length != 1)
				{
					PayLLogger.WriteLog(PayLLogger.LogType.ErrorLog, "Invalid launch parameter(1)");
					Environment.ExitCode = -1;
					return;
				}

				// For example, "9000|a|clientid=42|defaultlanguage=fr" has four segments. The port
				// always comes from index 0, but key=value settings are found at any index,
				// case-insensitively, and the first match wins.
				var paramList = args[0].Split('|');
				int localPort;
				if (paramList.Length >= 3)
				{
					if (!int.TryParse(paramList[0], out localPort))
					{
						PayLLogger.WriteLog(PayLLogger.LogType.ErrorLog, "Invalid local port value");
						Environment.ExitCode = -1;
						return;
					}

					// The prefix is read by position, not by key, so "9000|a|b|c|X" gives "X".
					// With four or fewer segments the prefix stays empty.
					if (paramList.Length > 4)
					{
						_renvoliaCardNumberConversionPrefix = paramList[4];
					}

					// Returns the text after the first '=', so "clientid=a=b" gives "a=b". A null
					// from FirstOrDefault, when no segment matches, gives an empty string.
					Func<string, string> getValue = (param) => (!string.IsNullOrWhiteSpace(param) && param.Contains('=')) ? param.Substring(param.IndexOf('=') + 1) : string.Empty;

					string clientIdValue = getValue(paramList.FirstOrDefault(x => x.ToLower().StartsWith("clientid=")));
					string defaultLanguageValue = getValue(paramList.FirstOrDefault(x => x.ToLower().StartsWith("defaultlanguage=")));

					// Blank values leave the defaults in place: an empty client id and "en".
					if (!string.IsNullOrWhiteSpace(clientIdValue))
						ClientId = clientIdValue;
					if (!string.IsNullOrWhiteSpace(defaultLanguageValue))
						DefaultLanguage = defaultLanguageValue;
				}
				else
				{
					PayLLogger.WriteLog(PayLLogger.LogType.ErrorLog, "Invalid launch parameter(2)");
					Environment.ExitCode = -1;
					return;
				}

				MsgSvr MsgListener = new MsgSvr
				{
					PortToListen = localPort
				};
				MsgListener.MessageProcessor += new EventHandler<MsgDataEvent>(MsgListener_MessageProcessor);
				MsgListener.Listen4Request(false);

				Environment.ExitCode = 0;
			}
			catch (Exception ex)
			{
				PayLLogger.WriteLog(PayLLogger.LogType.ErrorLog, ex);
				Environment.ExitCode = -1;
			}
		}

		internal static void MsgListener_MessageProcessor(object sender, MsgDataEvent e)
		{
			switch (e.EventType)
			{
				case MsgDataEvent.MsgType.ExceptionMsg:
					PayLLogger.WriteLog(PayLLogger.LogType.ErrorLog, e.MsgValue);
					break;
				case MsgDataEvent.MsgType.RequestMsg:
					// The response is an empty string whenever processing throws, because
					// ProcessMessage catches the exception.
					e.ResponseValue = ProcessMessage(e.MsgValue);
					break;
				default:
					PayLLogger.WriteDebugMsg(e.MsgValue);
					break;
			}
		}

		internal static string ProcessMessage(string MsgReq)
		{
			RequestProcessing rp = new RequestProcessing(_renvoliaCardNumberConversionPrefix);
			try
			{
				return rp.ProcessMessage(MsgReq);
			}
			catch (Exception ex)
			{
				PayLLogger.WriteLog(PayLLogger.LogType.ErrorLog, ex);
				return "";
			}
			finally
			{
				rp = null;
			}
		}

		#region ResolveAssemblyPath
		/// <summary>
		/// Looks two levels above the executable's folder. An exe in root\bin\x86 resolves "Foo,
		/// Version=..." to root\Foo.dll, using only the simple assembly name.
		/// </summary>
		internal static Assembly ResolveAssemblyPath(Object sender, ResolveEventArgs args)
		{
			/// For GiftCard.Universal to load dlls from relative path
			string assemblyPath = Path.Combine(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName,
				 (new AssemblyName(args.Name)).Name + ".dll");

			// Returning null lets the runtime report the load failure as usual.
			if (!File.Exists(assemblyPath)) return null;

			return Assembly.LoadFrom(assemblyPath);
		}
		#endregion
	}
}
