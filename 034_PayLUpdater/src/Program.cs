/*
 * Runs one update pass for a local installation, either unattended or interactive. It parses
 * switches, builds a SQL connection string to a local instance, and exits early unless the
 * database shows a configured installation. It then probes a fixed web-service host and, once a
 * WCF channel exists, sends and fetches version, profile, restriction, license, configuration,
 * software and location data, with each server step in its own try/catch so a failure is logged
 * and the later steps still run. The static fields carry state between steps: the channel factory
 * and channel, the connection string, the installation identity read from the database, and the
 * switch flags. After the server work it can stop and start the local Windows service, end and
 * rerun a scheduled task, and stamp the last update time, and the finally block releases the
 * shared connection, channel, logger and progress display.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.ServiceProcess;
using System.ServiceModel;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Serialization;

using ca.renvolia.SynoRex;
using ca.renvolia.webservices.contracts;

#endregion

namespace PayLUpdater
{
	static class Program
	{
		/// <summary>
		/// Main replaces this with a factory bound to the probed endpoint, and CreateSvrChannel
		/// builds from whatever factory is current, so the replacement must happen before the first
		/// CreateSvrChannel call.
		/// </summary>
		static private ChannelFactory<ITeldaRaChannel> m_objCFactory = new ChannelFactory<ITeldaRaChannel>();
		/// <summary>
		/// Shared by every server step; it stays null if the host probe fails, and CloseSvrChannel
		/// tolerates that.
		/// </summary>
		static private ITeldaRaChannel m_objSvrChannel;
		/// <summary>
		/// These are filled by LoadInstallationDetail and keep these defaults when that read fails
		/// or a column is DBNull; UpdateInstallationState later sends the id values to the server's
		/// active-installation check.
		/// </summary>
		static private string _clientId = "";
		static private bool _forceConfigurationUpdate = false;
		static private int _installationId = 0;
		/// <summary>
		/// Starting at NORMAL means a failed LoadInstallationDetail lets the run continue; only a
		/// stored INVALID stops it, and only NORMAL triggers the active check.
		/// </summary>
		static private GlobalProperties.INSTALLATION_CONFIGURATION_LEVELS _installationState = GlobalProperties.INSTALLATION_CONFIGURATION_LEVELS.NORMAL;
		/// <summary>
		/// Age in days used by PurgeLogs; GetLogPurgeDays overwrites it from the database, or with
		/// 365 when that read throws.
		/// </summary>
		static private int _purgeLogsDays = 30;

		// Parameters
		static private bool _minimumDelay = false;
		/// <summary>
		/// Defaults for the switches parsed in Main; in each if/else pair the 'noX' form is tested
		/// first, so passing both 'noupdate' and 'update' turns the update off.
		/// </summary>
		static private bool _performApplicationUpdate = true;
		static private bool _performConfigurationUpdate = true;
		static private bool _performLastDateSync = true;
		static private bool _performLocationDetailUpdate = false;
		static private bool _performLogPurge = true;
		static private bool _restartServiceOnCompletion = true;
		static private bool _startConfigurationOnCompletion = false;
		static private bool _triggerBackup = false;

		/// <summary>
		/// Wait limit for the location fetch in UpdateLocations, separate from the 30-minute
		/// OperationTimeout that CreateSvrChannel gives the channel.
		/// </summary>
		private static readonly TimeSpan __WEBOPERATIONTIMEOUT = TimeSpan.FromSeconds(60);
		/// <summary>
		/// Set once in Main and reused by GetDBConnection, so every helper that opens its own
		/// connection depends on Main having built it first.
		/// </summary>
		private static string _ConnectionString = string.Empty;


		#region Main

		static void Main(string[] args)
		{
			// Returns before any other work when Tools.IsUpdaterRunning reports true, so a second
			// instance does nothing.
			if (Tools.IsUpdaterRunning() == true)
			{
				return;
			}
			
			// These bytes are turned back into text inside both connection strings built below.
			byte[] p = Encoding.ASCII.GetBytes("DB_PASSWORD_PLACEHOLDER");

			// 1 runs the version-specific update with args[1], 2 is interactive and enables the
			// progress display and message boxes, and 0 shows neither.
			int updateType = 0;

			// isFaulted picks the error message box at the end; isSoftwareUpdated decides whether
			// last_update is stamped.
			bool isFaulted = false;
			bool isSoftwareUpdated = false;

			clsUpdate objUpdate;

			#region Parameter Detection

			//	Argument Commmands
			if (args.Length > 0)
			{
				try
				{
					// Switches are compared in lower case with leading and trailing '/' and '-'
					// trimmed, so '/NoDelay', '-nodelay' and 'nodelay' match alike.
					List<string> _arguments = args.Select(x => x.ToLower().Trim('/', '-')).ToList();
					if (_arguments.Contains("interactive") == true)
					{
						// A later single-character argument can still overwrite this value.
						updateType = 2;
					}

					if (_arguments.Contains("nodelay") == true)
					{
						_minimumDelay = true;
					}

					if (_arguments.Contains("noupdate") == true)
					{
						_performApplicationUpdate = false;
					}
					else if (_arguments.Contains("update") == true)
					{
						_performApplicationUpdate = true;
					}

					if (_arguments.Contains("nologpurge") == true)
					{
						_performLogPurge = false;
					}
					else if (_arguments.Contains("logpurge") == true)
					{
						_performLogPurge = true;
					}

					if (_arguments.Contains("nosynclastconnect") == true)
					{
						_performLastDateSync = false;
					}
					else if (_arguments.Contains("synclastconnect") == true)
					{
						_performLastDateSync = true;
					}

					if (_arguments.Contains("nosynclocations") == true)
					{
						_performLocationDetailUpdate = false;
					}
					else if (_arguments.Contains("synclocations") == true)
					{
						_performLocationDetailUpdate = true;
					}
				
					if (_arguments.Contains("norestart") == true)
					{
						_restartServiceOnCompletion = false;
					}
					else if (_arguments.Contains("restart") == true)
					{
						_restartServiceOnCompletion = true;
					}

					if (_arguments.Contains("startconfiguration") == true)
					{
						_startConfigurationOnCompletion = true;
					}

					// Exactly one single-character argument is read as the update type; for
					// example '/1 5.12' gives updateType 1 with '5.12' as args[1]. With two such
					// arguments, or one that is not a digit, updateType keeps its earlier value.
					if (_arguments.Where(x => x.Length == 1).ToList().Count == 1)
					{
						try
						{
							updateType = int.Parse(_arguments.Where(x => x.Length == 1).FirstOrDefault());
						}
						catch (Exception)
						{
						}
					}
				}
				catch
				{
					// Any failure while reading switches ends the run without output.
					return;
				}
			}
			else
			{
				// With no arguments the run is interactive and includes the software update.
				_performApplicationUpdate = true;
				updateType = 2;
			}

			#endregion


			try
			{
				// Runs before the connection string is built, which reads
				// IxtaLinInfo.RenvoliaDBName.
				IxtaLinInfo.ReadGlobalInstallParam();

				// Created here but only used by the restart step near the end.
				RenvoliaServiceManager objMgr = new RenvoliaServiceManager();
				// A marker file named sqlexp.d beside the executable selects a named instance on
				// this machine; otherwise the LocalDB instance is used, both with a SQL login and
				// a 30-second connection timeout.
				if (File.Exists(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "sqlexp.d")))
				{
					_ConnectionString = "Data Source=" + Environment.MachineName + "\\PAYLINQEXPRESS;Initial Catalog=" + IxtaLinInfo.RenvoliaDBName + ";User ID=PLSoftAD;Password=" + Encoding.ASCII.GetString(p) + ";Connection Timeout=30;";
				}
				else
				{
					_ConnectionString = "Server=(LocalDB)\\.\\PAYLINQEXPRESS;Integrated Security=false;Initial Catalog=" + IxtaLinInfo.RenvoliaDBName + ";User ID=PLSoftAD;Password=" + Encoding.ASCII.GetString(p) + ";Connection Timeout=30;";
				}

				// This shared connection serves the scalar checks here, GetCurrentVersionInfo and
				// GetLogPurgeDays; other helpers open their own through GetDBConnection.
				IxtaLinInfo._cnnDB = new SqlConnection(_ConnectionString);
				
				#region Complete Updates If Not Configured

				try
				{
					if (IxtaLinInfo._cnnDB.State == ConnectionState.Closed)
					{
						IxtaLinInfo._cnnDB.Open();
					}

					using (SqlCommand cmd = new SqlCommand(String.Empty, IxtaLinInfo._cnnDB))
					{
						// A row with a positive installationId and a non-empty
						// installationLocationId marks a configured installation; a count of zero
						// means setup has not been done.
						cmd.CommandText = @"SELECT COUNT(*) FROM [tblAppInfo] WHERE [installationId] > 0 AND [installationLocationId] IS NOT NULL AND [installationLocationId] != ''";

						if ((int)cmd.ExecuteScalar() == 0)
						{
							if (updateType == 2)
							{
								MessageBox.Show("Renvolia must be configured before performing updates.  Updater will now exit.");
							}

							Environment.Exit(0);
						}
					}
				}
				catch (Exception)
				{
					// An error opening the database or running the check also ends the process
					// quietly, whatever the mode.
					Environment.Exit(0);
				}
				#endregion

				#region Determine if POSConnect Should be restarted post-update

				bool posConnectEnabled = false;

				using (SqlCommand cmd = new SqlCommand(String.Empty, IxtaLinInfo._cnnDB))
				{
					cmd.CommandText = @"SELECT s_value FROM tblServicesExt WHERE s_name ='PT_POSCONNECT_IP'";

					object objetedEXT = cmd.ExecuteScalar();
					// True only when the PT_POSCONNECT_IP setting exists and holds non-blank text;
					// it decides later whether the scheduled task is restarted.
					posConnectEnabled = (objetedEXT != null && objetedEXT != DBNull.Value && (!string.IsNullOrWhiteSpace((string)cmd.ExecuteScalar()))) ? true : false;
				}
				#endregion

				// File cleanup runs before any network work, so it happens even when the host
				// probe later fails.
				CleanUpDownloadDir();
				CleanUpOldFiles();

				#region Installation Mode (Normal/Invalid)

				// A failed read leaves _installationState at NORMAL, so only a readable INVALID
				// level stops the run here.
				LoadInstallationDetail();

				if (_installationState == GlobalProperties.INSTALLATION_CONFIGURATION_LEVELS.INVALID)
				{
					Logger.WriteUpdateLog("Installation is Deactivated/Invalid, Updater terminating");
					Environment.Exit(0);
				}
				#endregion

				objUpdate = new clsUpdate();

				#region RPC EFTVS Updates

				// Mode 1 needs a second argument; a successful version-specific update stores it
				// as dll_version, and a failure ends the run before any server contact, still
				// passing through finally.
				if (updateType == 1)
				{
					if (objUpdate.RunUpdateByDllVersion(args[1]) == true)
					{
						IxtaLinInfo.RunSQLCommand("UPDATE tblAppInfo SET dll_version=@dllVersion", new List<SqlParameter> { new SqlParameter("@dllVersion", args[1]) });
					}
					else
					{
						return;
					}
				}
				#endregion

				if (updateType == 2)
				{
					Tools.ProgressInit();
				}

				Tools.ProgressUpdateLabel("Init server connection...");

				#region Init Web Service Connection

				EndpointAddress ep = null;
				// Raises the largest accepted reply to 64*1024*1024 = 67,108,864 bytes so large
				// downloads fit in one message.
				BasicHttpBinding bs = new BasicHttpBinding()
				{
					MaxReceivedMessageSize=64*1024*1024
				};
				string strWsIP = "services.updates.example";
				int iWsPort = 3333;

				// A plain TCP probe runs before any channel is built; when it fails the run is
				// marked faulted and returns, and finally still releases resources.
				if (!IsHostOnline(strWsIP, iWsPort))
				{
					Logger.WriteLog(new Exception("Host '" + strWsIP + ":" + iWsPort + "' is not online"));
					Tools.ProgressUpdateLabel("Unable to connect to Renvolia Service");
					Thread.Sleep(1000);

					Logger.WriteUpdateLog("Cannot connect to Web Services, exiting");
					isFaulted = true;
					return;
				}
				else
				{
					Logger.WriteUpdateLog("Web Services is online");

					// The factory is rebuilt here with this binding and address so that
					// CreateSvrChannel produces channels to the probed host.
					ep = new EndpointAddress("http://" + strWsIP + ":" + iWsPort.ToString() + "/Renvolia/TeldaRa.svc/UpdDwnLoad");
					m_objCFactory = new ChannelFactory<ITeldaRaChannel>(bs, ep);

					CreateSvrChannel();
					// OpenSvrChannel logs most open failures instead of rethrowing, so the steps
					// below still run and each handles its own exception.
					OpenSvrChannel();
				#endregion

					#region Current Version Info

					Tools.ProgressUpdateLabel("Retrieve current version information ...");
					// Must come before the Is512OrGreater checks and
					// UpdateInstallationRestrictions, which read the version numbers and CompID
					// this fills in.
					GetCurrentVersionInfo();

					#endregion
					
					UpdateInstallationRestrictions();

					#region Installation Profile Updates

					try
					{
						// The local profile XML is sent to the server and the returned XML becomes
						// the updated profile; only differences are written back.
						RenvoliaInstallationProfile currentProfile = IxtaLinInfo.GetRenvoliaInstallationProfile();
						string strUpdatedProfile = m_objSvrChannel.InstallationEODMaintenance(currentProfile.Xml);

						RenvoliaInstallationProfile updatedProfile = new RenvoliaInstallationProfile() { Xml = strUpdatedProfile };
						ProcessInstallationProfileUpdates(currentProfile, updatedProfile);
					}
					catch(Exception ex)
					{
						Logger.WriteUpdateLog("Exception while posting current Installation profile => " + ex.ToString());
					}
					#endregion

					#region Data Maintenance

					// GetLogPurgeDays must run first so the purge cutoff uses the configured age.
					if (_performLogPurge == true)
					{
						GetLogPurgeDays();
						PurgeLogs();
					}
					#endregion

					#region  Last Connect Date

					// Only installations at version 5.12 or later sync the last connect date.
					if (Is512OrGreater() == true && _performLastDateSync == true)
					{
						try
						{
							objUpdate.SyncLastConnectDate(m_objSvrChannel);	
						}
						catch(Exception ex)
						{
							Logger.WriteUpdateLog("Exception validating Last Connect Date => " + ex.ToString());
						}
					}
					#endregion

					#region License State (Normal/Inactive) | Restrictions
					// Can mark the installation DEACTIVATED in the database, but the remaining
					// steps of this run still execute.
					UpdateInstallationState();
					#endregion							

					
					#region Configuration
					Tools.ProgressUpdateLabel("Staring configuration update process...");

					try
					{
						objUpdate.SyncTerminalConfiguration(m_objSvrChannel);
					}
					catch(Exception ex)
					{
						Logger.WriteUpdateLog("Exception syncing Terminal Configuration => " + ex.ToString());
					}

					#region PostYearToDateTransactionTotals
					Tools.ProgressUpdateLabel("Posting YTD transaction history...");
					
					try
					{
						objUpdate.PostYearToDateTransactionTotals(m_objSvrChannel);
					}
					catch(Exception ex)
					{
						Logger.WriteUpdateLog("Exception Posting YTD transaction history => " + ex.ToString());
					}
					#endregion

					#endregion

					#region Software

					if (_performApplicationUpdate == true)
					{
						Tools.ProgressUpdateLabel("Staring program update process...");

						try
						{
							// The result decides whether last_update is stamped after the restart
							// step.
							isSoftwareUpdated = objUpdate.GetSoftwareUpdate(m_objSvrChannel);
						}
						catch(Exception ex)
						{
							Logger.WriteUpdateLog("Exception updating software => " + ex.ToString());
						}
					}
					#endregion

					#region Location Details (Display Name)

					if (_performLocationDetailUpdate == true)
					{
						Tools.ProgressUpdateLabel("Refreshing Location configuration...");
						UpdateLocations(m_objSvrChannel);
					}
					#endregion

					#region Downloading the licence info file

					Tools.ProgressUpdateLabel("Refreshing other information...");
					objUpdate.DownloadLicenceUpdate(m_objSvrChannel);
					#endregion
				}


				#region Restart Service

				// The restart is skipped after a fault, when 'norestart' was given, or when
				// Tools.SERVICE_WAS_RESTARTED is set.
				if (isFaulted == false && Tools.SERVICE_WAS_RESTARTED == false && _restartServiceOnCompletion == true)
				{
					Tools.ProgressUpdateLabel("Preparing to restart Renvolia service, please wait...");
					// Waits 10 s in interactive or 'nodelay' runs and 60 s otherwise before
					// stopping; the gap before starting follows the same rule with 5 s or 30 s.
					Thread.Sleep((updateType == 2 || _minimumDelay == true) ? 10000 : 60000);

					if (objMgr != null)
					{
						Tools.ProgressUpdateLabel("Restarting Renvolia service, please wait...");
					
						#region Stop
						try
						{
							Tools.ProgressUpdateLabel("Stopping Renvolia service, please wait...");
							objMgr.StopService();
						}
						catch(Exception ex)
						{
							Logger.WriteUpdateLog("Post-Update STOP Service failed:\r\n" + ex.ToString());
						}
						#endregion

						Tools.ProgressUpdateLabel("Preparing to start Renvolia service, please wait...");
						Thread.Sleep((updateType == 2 || _minimumDelay == true) ? 5000 : 30000);
						Tools.ProgressUpdateLabel("Staring configuration update process...");
		
						#region Start
						try
						{
							Tools.ProgressUpdateLabel("Starting Renvolia service, please wait...");
							objMgr.StartService();
						}

						catch(Exception ex)
						{
							Logger.WriteUpdateLog("Post-Update START Service failed:\r\n" + ex.ToString());
						}
						#endregion
					}



					#region POSConnect Reset

					// Ends and then reruns the scheduled task through schtasks, waiting up to 15 s
					// for each command and 5 s between them; failures are only logged.
					if (posConnectEnabled == true)
					{
						Logger.WriteUpdateLog("POSConnect enabled, attempting restart");
						try
						{

							using (Process objProcess = new Process())
							{
								objProcess.StartInfo.FileName = @"C:\Windows\System32\Schtasks.exe";
								objProcess.StartInfo.Arguments = "/TN \"Renvolia POSConnect\" /END";
								objProcess.StartInfo.UseShellExecute = true;
								objProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;

								objProcess.Start();
								objProcess.WaitForExit(15000);
							}

							System.Threading.Thread.Sleep(5000);

							using (Process objProcess = new Process())
							{
								objProcess.StartInfo.FileName = @"C:\Windows\System32\Schtasks.exe";
								objProcess.StartInfo.Arguments = "/TN \"Renvolia POSConnect\" /RUN";
								objProcess.StartInfo.UseShellExecute = true;
								objProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;

								objProcess.Start();
								objProcess.WaitForExit(15000);
							}
						}
						catch (Exception ex)
						{
							Logger.WriteUpdateLog("Restart POSConnect failed:\r\n" + ex.ToString());
						}
					}
					#endregion
				}
				#endregion

				#region Update last update

				// After a software update the run waits 15 s, then stamps last_update with local
				// time; a failed write is ignored.
				if (isSoftwareUpdated == true)
				{
					System.Threading.Thread.Sleep(15000);

					try
					{
						IxtaLinInfo.RunSQLCommand("UPDATE [tblAppInfo] SET [last_update]=@lastUpdated", new List<SqlParameter> { new SqlParameter("@lastUpdated", DateTime.Now) });
					}
					catch
					{
					}
				}
				#endregion
			}
			catch (Exception ex)
			{
				// Any exception not handled by an inner step lands here and marks the run faulted,
				// which selects the error message box in interactive mode.
				isFaulted = true;
				Logger.WriteLog(ex); 
			}
			finally
			{
				// Runs after success and after the early returns inside the try block alike.
				if (IxtaLinInfo._cnnDB != null)
				{
					IxtaLinInfo._cnnDB.Dispose();
				}

				CloseSvrChannel();

				Logger.CloseLogger();

				Tools.ProgressClose(); 
			}


			// Message boxes appear only in interactive mode (updateType 2).
			if (updateType == 2)
			{
				if (isFaulted == true)
				{
					MessageBox.Show("There was an error updating programs. Please contact your support team", "Renvolia"); 
				}
				else
				{	
					if (_startConfigurationOnCompletion)
					{
						MessageBox.Show("Update complete.  Please restart Configuration to complete setup.");
					}
					else
					{
						MessageBox.Show("Update complete", "Renvolia"); 
					}
				}
			}
		}
		#endregion
		
		#region Private Procedures

		/// <summary>
		/// Closes the shared channel; a communication or timeout failure during close falls back to
		/// Abort, a disposed channel is ignored, and a null channel does nothing.
		/// </summary>
		private static void CloseSvrChannel()
		{
			try
			{
				if (m_objSvrChannel != null)
				{
					m_objSvrChannel.Close();
				}
			}
			catch(ObjectDisposedException)
			{
			}
			catch(CommunicationException)
			{
				m_objSvrChannel.Abort();
			}
			catch(System.TimeoutException)
			{
				m_objSvrChannel.Abort();
			}
		}

		/// <summary>
		/// Builds a channel from the current factory and lets each call run up to 30 minutes, far
		/// longer than the 60-second wait UpdateLocations applies itself.
		/// </summary>
		private static void CreateSvrChannel()
		{
			m_objSvrChannel = m_objCFactory.CreateChannel();
			m_objSvrChannel.OperationTimeout = new TimeSpan(0, 30, 0);
		}

		/// <summary>
		/// Fills IxtaLinInfo.CurrentVersionInfo in stages: defaults, then the first tblAppInfo row,
		/// then for 5.12 or later the assembly version of an executable, and last the company,
		/// location and register codes from tblServicesExt. Nothing here is caught, so a failure
		/// goes to Main's outer catch and marks the run faulted.
		/// </summary>
		private static void GetCurrentVersionInfo()
		{
			DataTable tblAppInfo = new DataTable();
			SqlDataAdapter adpAppInfo = null;

			try
			{
				#region Set Initial Default Values

				// Defaults that remain when tblAppInfo is empty or lacks a column.
				IxtaLinInfo.CurrentVersionInfo.DllVersion = "2";
				IxtaLinInfo.CurrentVersionInfo.LastUpdTime = "2014-01-01T00:00:00";
				IxtaLinInfo.CurrentVersionInfo.TeldaRaVersion = "2";

				#endregion

				#region Retrieve Table

				string strSQL = "SELECT * FROM [tblAppInfo]";
				adpAppInfo = new SqlDataAdapter(strSQL, IxtaLinInfo._cnnDB);

				adpAppInfo.Fill(tblAppInfo);

				if (tblAppInfo.Rows.Count > 0)
				{	
					#region DLL Version

					if (tblAppInfo.Columns.Contains("dll_version"))
					{
						IxtaLinInfo.CurrentVersionInfo.DllVersion = (string)tblAppInfo.Rows[0]["dll_version"];
					}

					#endregion

					#region PT Version

					if (tblAppInfo.Columns.Contains("teldara_version"))
					{
						IxtaLinInfo.CurrentVersionInfo.TeldaRaVersion = (string)tblAppInfo.Rows[0]["teldara_version"];

						try
						{
							// A two-part value such as '5.12' sets MajorVersion 5 and MinorVersion
							// 12; a value with any other number of parts changes neither, and a
							// non-numeric part stops parsing at that part.
							string[] arrTeldaRaVersion = IxtaLinInfo.CurrentVersionInfo.TeldaRaVersion.Split(new string[] {"."}, StringSplitOptions.RemoveEmptyEntries);

							if (arrTeldaRaVersion.Length == 2)
							{
								IxtaLinInfo.CurrentVersionInfo.MajorVersion = Convert.ToInt32(arrTeldaRaVersion[0]);
								IxtaLinInfo.CurrentVersionInfo.MinorVersion = Convert.ToInt32(arrTeldaRaVersion[1]);
							}
						} 
						catch(Exception)
						{
							// Most likely cause is Pre-512, which will populate MajorVersion/MinorVersion with default values.
						}
					}

					if (tblAppInfo.Columns.Contains("renvoliaRelease") == true && tblAppInfo.Rows[0]["renvoliaRelease"] != DBNull.Value)
					{
						IxtaLinInfo.CurrentVersionInfo.Release = (int)tblAppInfo.Rows[0]["renvoliaRelease"];
					}

					if (tblAppInfo.Columns.Contains("renvoliaBuild") == true && tblAppInfo.Rows[0]["renvoliaBuild"] != DBNull.Value)
					{
						IxtaLinInfo.CurrentVersionInfo.Build = (int)tblAppInfo.Rows[0]["renvoliaBuild"];
					}

					if (tblAppInfo.Columns.Contains("last_update"))
					{
						// Formatted as year-month-day, a literal 'T', then 24-hour
						// hour:minute:second, the same shape as the default above.
						IxtaLinInfo.CurrentVersionInfo.LastUpdTime = ((DateTime)tblAppInfo.Rows[0]["last_update"]).ToString("yyyy-MM-ddTHH:mm:ss");
					}

					#endregion

				}

				if (Is512OrGreater())
				{
					Version oAssemblyVersion;

					if (File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BeldeTra.exe")))
					{
						oAssemblyVersion = AssemblyName.GetAssemblyName(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BeldeTra.exe")).Version;
					}
					else
					{
						oAssemblyVersion = Assembly.GetExecutingAssembly().GetName().Version;
					}

					IxtaLinInfo.CurrentVersionInfo.MajorVersion = oAssemblyVersion.Major;
					IxtaLinInfo.CurrentVersionInfo.MinorVersion = oAssemblyVersion.Minor;
					IxtaLinInfo.CurrentVersionInfo.Release = oAssemblyVersion.Build;
					IxtaLinInfo.CurrentVersionInfo.Build = oAssemblyVersion.Revision;
				}

				// Removes the rows so the reused adapter holds only the tblServicesExt rows after
				// the next Fill.
				tblAppInfo.Clear();

				#region Comp ID / Loc Code / Register Code

				adpAppInfo.SelectCommand.CommandText = "SELECT * FROM [tblServicesExt] WHERE [s_name] IN ('PL_COMP','PL_LOC','PL_REG')";
				adpAppInfo.Fill(tblAppInfo);

				if (tblAppInfo.Rows.Count > 0)
				{
					// A row with a null value, or with a name outside the three cases, leaves the
					// matching field unchanged.
					for (int i = 0; i < tblAppInfo.Rows.Count; i++)
					{
						if (tblAppInfo.Rows[i]["s_value"] != DBNull.Value)
						{
							switch ((string)tblAppInfo.Rows[i]["s_name"])
							{
								case "PL_COMP":
									IxtaLinInfo.CurrentVersionInfo.CompID = (string)tblAppInfo.Rows[i]["s_value"];
									break;

								case "PL_LOC":
									IxtaLinInfo.CurrentVersionInfo.LocCode = (string)tblAppInfo.Rows[i]["s_value"];
									break;

								case "PL_REG":
									IxtaLinInfo.CurrentVersionInfo.RegisterCode = (string)tblAppInfo.Rows[i]["s_value"];
									break;
							}
						}
					}
				}
				#endregion

				#endregion

				#region Logging

				Logger.WriteDebugLog("Dll Version " + IxtaLinInfo.CurrentVersionInfo.DllVersion);
				Logger.WriteDebugLog("TeldaRa Version " + IxtaLinInfo.CurrentVersionInfo.TeldaRaVersion);
				Logger.WriteDebugLog("Last update date " + IxtaLinInfo.CurrentVersionInfo.LastUpdTime);

				#endregion
			}
			finally
			{
				if (adpAppInfo != null)
				{
					adpAppInfo.Dispose();
				}

				if (tblAppInfo != null)
				{
					tblAppInfo.Dispose();
				}
			}
		}

		/// <summary>
		/// A missing setting (null scalar) keeps the current value, 30 by default; a DBNull or
		/// non-numeric value, or a query error, sets 365.
		/// </summary>
		private static void GetLogPurgeDays()
		{
			try
			{
				using (SqlCommand cmd = new SqlCommand(String.Empty, IxtaLinInfo._cnnDB))
				{
					cmd.CommandText = "SELECT [s_value] FROM [tblServicesExt] WHERE [s_name]='PL_PURGE_LOGS'";

					object objPurgeLogs = cmd.ExecuteScalar();
					if (objPurgeLogs != null)
					{
						_purgeLogsDays = Convert.ToInt32(objPurgeLogs);
					}
				}
			}
			catch (Exception)
			{
				_purgeLogsDays = 365;
			}
		}

		/// <summary>
		/// True for major 6 and above, or major 5 with minor 12 and above: 5.12 and 7.0 qualify,
		/// 5.11 and 4.20 do not.
		/// </summary>
		private static bool Is512OrGreater()
		{
			return IxtaLinInfo.CurrentVersionInfo.MajorVersion >= 6 || (IxtaLinInfo.CurrentVersionInfo.MajorVersion == 5 && IxtaLinInfo.CurrentVersionInfo.MinorVersion >= 12);
		}

		/// <summary>
		/// bConnected starts true and becomes false when the socket is not connected after a wait
		/// of up to 10 seconds, on HostNotFound, or on EndpointNotFoundException; other socket
		/// errors are logged and keep the earlier value.
		/// </summary>
		private static bool IsHostOnline(string HostIP, int Port)
		{
			Socket poSendSock = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
			bool bConnected = true;

			try
			{
				poSendSock.ReceiveTimeout = 500;
				poSendSock.SendTimeout = 500;

				IAsyncResult oConnection = poSendSock.BeginConnect(HostIP, Port, null, null);

				oConnection.AsyncWaitHandle.WaitOne(10000, true);

				if (poSendSock.Connected == true)
				{
					poSendSock.EndConnect(oConnection);
				}
				else
				{
					bConnected = false;
				}

				poSendSock.Send(new byte[1]);
				poSendSock.Close();
			}
			catch (SocketException oSocketException)
			{
				if (oSocketException.SocketErrorCode == SocketError.HostNotFound)
				{
					bConnected = false;
				}

				Logger.WriteUpdateLog("Exception verifying host status => " + oSocketException.ToString());
			}
			catch (EndpointNotFoundException oEndpointNotFoundException)
			{
				bConnected = false;
				Logger.WriteUpdateLog("Exception verifying host status => " + oEndpointNotFoundException.ToString());
			}
			finally
			{
				poSendSock.Dispose();
			}

			return bConnected;
		}

		/// <summary>
		/// Reads the first row of the installation-configuration query into _clientId,
		/// _installationId and _installationState; DBNull columns keep their defaults, and any
		/// error, including a null connection from GetDBConnection, is only logged.
		/// </summary>
		private static void LoadInstallationDetail()
		{
			try
			{
				using (SqlConnection objConnection = GetDBConnection())
				{
					using (SqlCommand objCommand = new SqlCommand(__SQLStatements.CONFIGURATION_GETINSTALLATIONCONFIGURATION, objConnection))
					{
						using (SqlDataReader objReader = objCommand.ExecuteReader())
						{
							objReader.Read();

							if (objReader["clientId"] != DBNull.Value)
							{
								_clientId = (string)objReader["clientId"];
							}

							if (objReader["installationId"] != DBNull.Value)
							{
								_installationId = (int)objReader["installationId"];
							}

							if (objReader["configurationLevel"] != DBNull.Value)
							{
								// The level is read as a byte and cast to the enum, so the column
								// must hold a tinyint-sized value.
								_installationState = (GlobalProperties.INSTALLATION_CONFIGURATION_LEVELS)(byte)objReader["configurationLevel"];
							}
						}
					}
				}
			}
			catch (Exception Ex)
			{
				Logger.WriteUpdateLog(string.Format(
					"Error getting Installation Detail\r\n\r\n{0}",
					Ex.ToString()
				));
			}
		}

		/// <summary>
		/// Opens the shared channel. If it was already disposed, a new channel is created and
		/// opened once more outside any catch, so a second failure propagates to Main; other
		/// failures are only logged.
		/// </summary>
		private static void OpenSvrChannel()
		{
			try
			{
				m_objSvrChannel.Open();
				Logger.WriteUpdateLog("Service Channel open");
			}
			catch(ObjectDisposedException oex)
			{
				CreateSvrChannel();
				m_objSvrChannel.Open();
				Logger.WriteUpdateLog("Exception opening Service Channel => " + oex.ToString());
			}
			catch(InvalidOperationException ioex)
			{
				Logger.WriteUpdateLog("Exception opening Service Channel => " + ioex.ToString());
			}
			catch(Exception ex)
			{
				Logger.WriteUpdateLog("Exception opening Service Channel => " + ex.ToString());
			}
		}

		/// <summary>
		/// Only the client name is compared: when the server returns a non-blank name that differs
		/// from the local one, a parameterized update of PL_CNAME runs on a new connection; with no
		/// difference nothing is written.
		/// </summary>
		private static void ProcessInstallationProfileUpdates(RenvoliaInstallationProfile currentProfile, RenvoliaInstallationProfile updatedProfile)
		{
			try
			{
				string strUpdateSQL = string.Empty;
				List<SqlParameter> sqlParameters = new List<SqlParameter>();

				if (!string.IsNullOrWhiteSpace(updatedProfile.ClientName) && currentProfile.ClientName.Equals(updatedProfile.ClientName) == false)
				{
					sqlParameters.Add(new SqlParameter("@CLIENTNAME", updatedProfile.ClientName));
					strUpdateSQL += string.Format("UPDATE [tblServicesExt] SET [s_value]=@CLIENTNAME WHERE [s_name]='PL_CNAME';", updatedProfile.ClientName) + Environment.NewLine;
				}

				if(!string.IsNullOrWhiteSpace(strUpdateSQL))
				{
					using (SqlConnection objConnection = GetDBConnection())
					{
						using (SqlCommand objCommand = new SqlCommand(strUpdateSQL, objConnection))
						{
							objCommand.Parameters.AddRange(sqlParameters.ToArray());
							objCommand.ExecuteNonQuery();
						}
					}
				}
			}
			catch(Exception ex)
			{
				Logger.WriteUpdateLog("Exception processing Installation Profile Updates => " + ex.ToString());
			}
		}

		/// <summary>
		/// Deletes files in the Log folder and its subfolders whose creation date is before today
		/// minus _purgeLogsDays; with 30 days a file created 31 days ago goes and one created 30
		/// days ago stays. Files are checked in parallel and each failure is logged without
		/// stopping the rest.
		/// </summary>
		private static void PurgeLogs()
		{
			string strLogDir = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "Log");
			
			if (Directory.Exists(strLogDir) == false)
				return;
			
			List<string> lstLogFiles = Directory.GetFiles(strLogDir, "*.*", SearchOption.AllDirectories).ToList();
			Parallel.ForEach(lstLogFiles, (logFile) =>
			{
				try
				{
					if (File.GetCreationTime(logFile).Date < DateTime.Now.Date.AddDays(-_purgeLogsDays))
					{
						File.Delete(logFile);
					}
				}
				catch (Exception ex)
				{
					Logger.WriteUpdateLog("Exception purging log file " + logFile + " => " + ex.ToString());
				}
			});
		}

		/// <summary>
		/// Reads client details through a stored procedure and asks a separate web client to
		/// validate the last connect date. It stores the returned six-part date, or sets the
		/// transaction level to PENDING_STANDALONE when no six-part date comes back, and then
		/// stores any license expiration other than DateTime.MinValue.
		/// </summary>
		private static void UpdateClientLicense()
		{
			try
			{
				TeldaRaClient objWS = new TeldaRaClient();
				int iInstallationId = 0;
				DateTime? dtLastConnect = null;
				DateTime? dtLicenseExpiration = null;

				string strClientId = string.Empty;

				using (SqlConnection objConnection = GetDBConnection())
				{
					SqlCommand objCommand = new SqlCommand("GetClientDetailsForUpdater", objConnection);
					objCommand.CommandType = CommandType.StoredProcedure;

					using (objCommand)
					{
						using (SqlDataReader objReader = objCommand.ExecuteReader())
						{
							objReader.Read();

							if (objReader["clientId"] != DBNull.Value)
							{
								strClientId = (string)objReader["clientId"];
							}

							if (objReader["configurationLevel"] != DBNull.Value)
							{
								int iConfigurationLevel = (int)objReader["configurationLevel"];
							}

							if (objReader["lastConnectDate"] != DBNull.Value)
							{
								dtLastConnect = (DateTime)objReader["lastConnectDate"];
							}

							if (objReader["installationId"] != DBNull.Value)
							{
								iInstallationId = (int)objReader["installationId"];
							}
						}
					}

					#region Last Connect Date

					// A missing date is sent as all-zero parts with the HasValue flag false.
					int iYear = dtLastConnect.HasValue ? dtLastConnect.Value.Year : 0;
					int iMonth = dtLastConnect.HasValue ? dtLastConnect.Value.Month : 0;
					int iDay = dtLastConnect.HasValue ? dtLastConnect.Value.Day : 0;
					int iHour = dtLastConnect.HasValue ? dtLastConnect.Value.Hour : 0;
					int iMinute = dtLastConnect.HasValue ? dtLastConnect.Value.Minute : 0;
					int iSecond = dtLastConnect.HasValue ? dtLastConnect.Value.Second : 0;
					int[] arrRefineDate = objWS.ValidateLastConnectDate(strClientId, iInstallationId, dtLastConnect.HasValue, iYear, iMonth, iDay, iHour, iMinute, iSecond);

					if (arrRefineDate != null && arrRefineDate.Length == 6)
					{
						objCommand = new SqlCommand("Configuration_SetLastConnectDate", objConnection);
						objCommand.CommandType = CommandType.StoredProcedure;

						using (objCommand)
						{
							// The six parts are year, month, day, hour, minute and second in that
							// order.
							DateTime dtRefinedLastConnect = new DateTime(arrRefineDate[0], arrRefineDate[1], arrRefineDate[2], arrRefineDate[3], arrRefineDate[4], arrRefineDate[5]);

							objCommand.Parameters.AddWithValue("@lastConnectDate", dtRefinedLastConnect);
							objCommand.ExecuteNonQuery();
						}
					}
					else
					{
						objCommand = new SqlCommand("Configuration_SetTransactionLevel", objConnection);
						objCommand.CommandType = CommandType.StoredProcedure;

						using (objCommand)
						{
							objCommand.Parameters.AddWithValue("@transactionLevel", (int)GlobalProperties.LICENSE_TRANSACT_LEVELS.PENDING_STANDALONE);
							objCommand.ExecuteNonQuery();
						}
					}
					#endregion

					#region License Expiration

					dtLicenseExpiration = objWS.GetLicenseExpiration(strClientId);
					if (dtLicenseExpiration != null && dtLicenseExpiration.HasValue && dtLicenseExpiration != DateTime.MinValue)
					{
						objCommand = new SqlCommand("Configuration_SetExpirationDate", objConnection);
						objCommand.CommandType = CommandType.StoredProcedure;

						using (objCommand)
						{
							objCommand.Parameters.AddWithValue("@expirationDate", dtLicenseExpiration.Value);
							objCommand.ExecuteNonQuery();
						}
					}
					#endregion
				}
			}
			catch (Exception ex)
			{
				Logger.WriteUpdateLog(string.Format(
					"Error validating Last Connect and License Expiration\r\n\r\n{0}",
					ex.ToString()
				));
			}
		}

		/// <summary>
		/// Fetches restrictions for the CompID that GetCurrentVersionInfo filled in and writes them
		/// to every tblAppInfo row; a blank reply leaves the stored value.
		/// </summary>
		private static void UpdateInstallationRestrictions()
		{
			try
			{
				string strInstallationRestrictions = m_objSvrChannel.GetInstallationRestrictions(IxtaLinInfo.CurrentVersionInfo.CompID);

				if (string.IsNullOrWhiteSpace(strInstallationRestrictions) == false)
				{
					using (SqlConnection objConnection = GetDBConnection())
					{
						using (SqlCommand objCommand = new SqlCommand(string.Empty, objConnection))
						{
							objCommand.CommandText = "UPDATE [tblAppInfo] SET [installationRestrictions]=@installationRestrictions";
							objCommand.Parameters.AddWithValue("@installationRestrictions", strInstallationRestrictions);
							objCommand.ExecuteNonQuery();
						}
					}
				}
			}
			catch (Exception Ex)
			{
				Logger.WriteUpdateLog(string.Format(
					"Error updating Installation Restrictions\r\n\r\n{0}",
					Ex.ToString()
				));
			}
		}

		/// <summary>
		/// Only a NORMAL installation is checked; when the server reports it inactive the local
		/// level becomes DEACTIVATED, and other levels are not sent to the server at all.
		/// </summary>
		private static void UpdateInstallationState()
		{
			try
			{
				if (_installationState == GlobalProperties.INSTALLATION_CONFIGURATION_LEVELS.NORMAL)
				{
					if (m_objSvrChannel.GetInstallationIsActive(_clientId, _installationId) == false)
					{
						using (SqlConnection objConnection = GetDBConnection())
						{
							using (SqlCommand objCommand = new SqlCommand(__SQLStatements.CONFIGURATION_SETINSTALLATIONSTATE, objConnection))
							{
								objCommand.Parameters.AddWithValue("@configurationLevel", (int)GlobalProperties.INSTALLATION_CONFIGURATION_LEVELS.DEACTIVATED);

								objCommand.ExecuteNonQuery();
							}
						}
					}
				}
			}
			catch (Exception Ex)
			{
				Logger.WriteUpdateLog(string.Format(
					"Error updating Installation State\r\n\r\n{0}",
					Ex.ToString()
				));
			}
		}

		/// <summary>
		/// Replaces the local location list with the server's: it reads the client id, fetches
		/// location XML with a 60-second wait, deserializes it, clears the table and adds each
		/// entry. A blank client id, a timeout or an empty reply returns before clearing, so the
		/// existing rows stay.
		/// </summary>
		private static void UpdateLocations(ITeldaRa objSvrChannel)
		{
			try
			{
				string clientId = string.Empty;

				using (SqlConnection objConnection = GetDBConnection())
				{
					SqlCommand objCommand = new SqlCommand("GetClientDetailsForUpdater", objConnection);
					objCommand.CommandType = CommandType.StoredProcedure;

					using (objCommand)
					{
						using (SqlDataReader objReader = objCommand.ExecuteReader())
						{
							objReader.Read();

							if (objReader["clientId"] != DBNull.Value)
							{
								clientId = (string)objReader["clientId"];
							}
						}
					}

					if (string.IsNullOrWhiteSpace(clientId))
					{
						Logger.WriteUpdateLog("UpdateLocations(): Client ID is not valid");
						return;
					}

					string strClientLocations = string.Empty;
					bool webServicesOperationComplete = false;

					// Creates an operation (Task), adds logic (anonymous delegate), starts task..
					Task newTask = new Task(() =>
					{
						strClientLocations = objSvrChannel.GetClientLocationsXML(clientId);
						// The flag is set only after the call returns; the task is not cancelled
						// when the wait ends, the method just stops waiting for it.
						webServicesOperationComplete = true;
					});
					newTask.Start();

					// Waits for task operation to complete, but will time-out if the remote operation does not complete before the TimeSpan has elapsed...
					newTask.Wait(__WEBOPERATIONTIMEOUT);

					if (!webServicesOperationComplete)
					{
						Logger.WriteUpdateLog(string.Format("Update Locations timed out ({0} seconds)", __WEBOPERATIONTIMEOUT.Seconds));
						return;
					}

					if (string.IsNullOrWhiteSpace(strClientLocations))
					{
						Logger.WriteUpdateLog("UpdateLocations(): No Location details were retrieved");
						return;
					}

					XmlSerializer xmlSerializer = new XmlSerializer(typeof(List<RenvoliaClientLocationStruct>));

					StringReader oStrReader = new StringReader(strClientLocations);
					List<RenvoliaClientLocationStruct> objDownloadedClientLocations;
					// DTD processing is prohibited and no resolver is set, so the downloaded XML
					// cannot pull in external entities.
					using (XmlReader oXmlReader = XmlReader.Create(oStrReader, new XmlReaderSettings() { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null }))
					{
						objDownloadedClientLocations = (List<RenvoliaClientLocationStruct>)xmlSerializer.Deserialize(oXmlReader);
					}
					oStrReader.Close();

					// Existing locations are cleared before the downloaded ones are added one at a
					// time; an error part way is caught and logged, keeping the rows added up to
					// then.
					objCommand = new SqlCommand("ClientLocations_ClearLocations", objConnection);
					objCommand.CommandType = CommandType.StoredProcedure;

					using (objCommand)
					{
						objCommand.ExecuteNonQuery();
					}

					foreach (RenvoliaClientLocationStruct objRenvoliaClientLocationStruct in objDownloadedClientLocations)
					{
						objCommand = new SqlCommand("ClientLocations_AddLocation", objConnection);
						objCommand.CommandType = CommandType.StoredProcedure;

						using (objCommand)
						{
							objCommand.Parameters.AddWithValue("@description", objRenvoliaClientLocationStruct.Description);
							objCommand.Parameters.AddWithValue("@isActive", objRenvoliaClientLocationStruct.IsActive);
							objCommand.Parameters.AddWithValue("@isSeasonalLocation", objRenvoliaClientLocationStruct.IsSeasonalLocation);
							objCommand.Parameters.AddWithValue("@locationId", objRenvoliaClientLocationStruct.LocationId);

							// Missing seasonal dates are passed as DBNull.
							if (objRenvoliaClientLocationStruct.SeasonalEffectiveDate.HasValue)
							{
								objCommand.Parameters.AddWithValue("@seasonalEffectiveDate", objRenvoliaClientLocationStruct.SeasonalEffectiveDate.Value);
							}
							else
							{
								objCommand.Parameters.AddWithValue("@seasonalEffectiveDate", DBNull.Value);
							}

							if (objRenvoliaClientLocationStruct.SeasonalExpirationDate.HasValue)
							{
								objCommand.Parameters.AddWithValue("@seasonalExpirationDate", objRenvoliaClientLocationStruct.SeasonalExpirationDate.Value);
							}
							else
							{
								objCommand.Parameters.AddWithValue("@seasonalExpirationDate", DBNull.Value);
							}

							objCommand.ExecuteNonQuery();
						}
					}
				}
				
				return;
			}
			catch(Exception ex)
			{
				Logger.WriteUpdateLog("Exception updating Location Detail => " + ex.ToString());
			}
		}

		private static void UpdateTerminals()
		{
		}
		
		/// <summary>
		/// Works in the Temp folder beside the executable: the matching files are deleted, then
		/// every subfolder is removed with its contents, each failure being logged while the loop
		/// goes on.
		/// </summary>
		private static void CleanUpDownloadDir()
		{
			try
			{
				string downloadDir = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "Temp");
				if (!Directory.Exists(downloadDir))
					return;

				// only keep the *.mireno files
				List<string> lstFiles = Directory.GetFiles(downloadDir).Where(x => !x.EndsWith(".mireno", StringComparison.InvariantCultureIgnoreCase)).ToList();
				foreach (string fileName in lstFiles)
				{
					try
					{
						File.Delete(fileName);
						Logger.WriteUpdateLog(String.Format("CleanUpDownloadDir: Delete file {0}", fileName));
					}
					catch (Exception ex)
					{
						Logger.WriteUpdateLog(String.Format("CleanUpDownloadDir: Exception deleting file {0} {1}", fileName, ex.ToString()));
					}
				}

				string[] tFolders = Directory.GetDirectories(downloadDir);
				foreach (string folderName in tFolders)
				{
					try
					{
						Directory.Delete(folderName, true);
						Logger.WriteUpdateLog(String.Format("CleanUpDownloadDir: Delete directory {0}", folderName));
					}
					catch (Exception ex)
					{
						Logger.WriteUpdateLog(String.Format("CleanUpDownloadDir: Exception deleting directory {0} {1}", folderName, ex.ToString()));
					}
					Logger.WriteUpdateLog("delete: " + folderName);
				}
			}
			catch (Exception ex)
			{
				Logger.WriteUpdateLog(String.Format("CleanUpDownloadDir: Exception thrown {0}", ex.ToString()));
			}
		}

		/// <summary>
		/// Deletes all old and obsolete program files, including legacy 4.02 File Formats no longer used by the Renvolia Application...
		/// </summary>
		private static void CleanUpOldFiles()
		{
			try
			{
				string strRootPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
				// The list is an embedded resource with one relative path per line; blank lines
				// are dropped, each path is resolved against the executable's folder, and only
				// existing files are deleted.
				string[] arrFilesToRemove = Properties.Resources.__FileCleanup.Split(new string[] { Environment.NewLine }, StringSplitOptions.RemoveEmptyEntries);

				foreach (string strFileToRemove in arrFilesToRemove)
				{
					string strFilePathToRemove = Path.Combine(strRootPath, strFileToRemove);
					if (File.Exists(strFilePathToRemove))
					{
						try
						{
							Logger.WriteUpdateLog(string.Format("File Cleanup: Removing {0}", strFilePathToRemove));
							File.Delete(strFilePathToRemove);
						}
						catch (Exception ex)
						{
							Logger.WriteUpdateLog(string.Format("File Cleanup: Exception removing {0}, {1}", strFilePathToRemove, ex.ToString()));
						}
					}
				}
			}
			catch (Exception ex)
			{
				Logger.WriteUpdateLog(string.Format("File Cleanup: Exception {0}", ex.ToString()));
			}
		}

		/// <summary>
		/// Opens a new connection with the shared connection string; the caller owns and disposes
		/// it. On failure it logs and returns null, and each caller then fails when it uses the
		/// connection and ends in its own catch.
		/// </summary>
		private static SqlConnection GetDBConnection()
		{
			try
			{
				SqlConnection conn = new SqlConnection(_ConnectionString);
				conn.Open();
				return conn;
			}
			catch (Exception)
			{
				Logger.WriteUpdateLog("Could not create connection to Database");
			}

			return null;
		}

		/// <summary>
		/// Resolves a name through DNS and returns the first address as text, or an empty string
		/// for a blank name, an empty address list or a lookup error.
		/// </summary>
		private static string GetFQNIp(string serverName)
		{
			if (String.IsNullOrWhiteSpace(serverName))
				return String.Empty;

			try
			{
				IPHostEntry ipHostEntry = Dns.GetHostEntry(serverName);
				if (ipHostEntry.AddressList.Count() > 0)
				{
					return ipHostEntry.AddressList[0].ToString();
				}
				else
				{
					return String.Empty;
				}
			}
			catch (Exception ex)
			{
				Logger.WriteUpdateLog("Exception getting FQN => " + ex.ToString());
			}

			return String.Empty;
		} 

		#endregion
	}
}
