/*
 * Translates platform POS requests into XML messages for a POS reached over one TCP socket, and
 * turns the XML replies into POSResponse tables and checks or error codes. A call normally runs
 * ProcessRequest, then SendRequestToPOS, which builds the XML in POSRequestToNativeFormat,
 * exchanges it through ProcessPixelRequest and maps the reply in ParseResponse. The _request field
 * must hold the current request before formatting and parsing, because both read its Server from
 * there. Employee lookups are cached in a static bag shared by every instance, and payment methods
 * are loaded once into a static list held by POS_JalsaLixPOS_Utils, gated by the static
 * _isInitialized flag.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Linq;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Xml;
using System.Linq.Expressions;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Threading;

namespace ca.renvolia.POS.ThirdPartyPOS
{
    internal class POS_JalsaLixLORVIRIX : AbstractPOS, IPOS, IDisposable
    {

        /// <summary>
        /// When true, ProcessRequest skips Initialize, so payment methods load later, on the first
        /// ConvertPayMethod call during a payment post.
        /// </summary>
        internal static bool DEFER_LOAD_PAY_METHODS = false;

        /// <summary>
        /// Serialises additions to the shared employee cache across instances.
        /// </summary>
        internal static object EMPLOYEE_LOCK = new object();

        /// <summary>
        /// Static cache of employees found by server number, shared by all instances; only lookups
        /// with a non-zero EmpNum are added, and nothing here removes entries.
        /// </summary>
        private static ConcurrentBag<Employee> _employees = new ConcurrentBag<Employee>();

        /// <summary>
        /// The one socket every request and reply goes through; CloseConnection sets it to null and
        /// GetPOSConnection replaces it.
        /// </summary>
        internal TcpClient PIXEL_CONNNETION;
        /// <summary>
        /// Static, so once any instance loads at least one payment method, no instance runs
        /// Initialize again from ProcessRequest or ConvertPayMethod.
        /// </summary>
        internal static bool _isInitialized = false;
        private bool _disposed;
        /// <summary>
        /// Read only by IsPixelRunning; when false, that check reports the POS as running without
        /// looking at processes.
        /// </summary>
        public static bool CheckForJalsaLixPosProcess = true;
        /// <summary>
        /// Static connect retry counter, reset at the start of each GetPOSConnection call and
        /// shared by all instances.
        /// </summary>
        public static int CONNECT_FAIL_COUNT = 0;
        /// <summary>
        /// A zero port or a blank IP makes GetPOSConnection return null without trying to connect.
        /// </summary>
        private int _posPort = 0;
        private string _posIp = "";

        /// <summary>
        /// The {0} slot receives the server number after XML escaping in GetEmployeeByServerNumber,
        /// so characters such as &lt; or &amp; cannot break the request.
        /// </summary>
        private const string _request_EmployeeInfoByServerNumber =
@"<Request><TypeOfRequest>5</TypeOfRequest><ManuallyEntered /><TrackData>{0}</TrackData></Request>";

        private const string _request_PayMethods =
@"<Request><TypeOfRequest>2</TypeOfRequest></Request>";

        /// <summary>
        /// Holds the last XML sent and received by SendRequestToPOS, overwritten on each call.
        /// </summary>
        public string NativeRequest { get; set; }
        public string NativeResponse { get; set; }

        /// <summary>
        /// The request being handled; ParseResponse and POSRequestToNativeFormat read Server from
        /// here rather than from their parameter, so it must be assigned first.
        /// </summary>
        private POSRequest _request = null;

        /// <summary>
        /// Collects failures from lookups, field setting and socket retries so callers can inspect
        /// them after a call.
        /// </summary>
        public List<Exception> Exceptions = new List<Exception>();

        /// <summary>
        /// Create a new JalsaLix POS instance
        /// </summary>
        public POS_JalsaLixLORVIRIX(string ip, int port, int TablePayLogging)
        {
            // Stores the endpoint and logging level, then connects at once; with an unreachable
            // POS the constructor blocks through six connect attempts and leaves the connection
            // null.
            _posIp = ip;
            _posPort = port;
            _TablePayLog = TablePayLogging;

            GetPOSConnection();
        }

        ~POS_JalsaLixLORVIRIX()
        {
            // Closes the socket directly before running the shared dispose path, which would
            // otherwise close it through CloseConnection.
            if (PIXEL_CONNNETION != null)
            {
                if (PIXEL_CONNNETION.Client.Connected)
                {
                    PIXEL_CONNNETION.Client.Close();
                }

                PIXEL_CONNNETION = null;
            }

            Dispose();
        }

        /// <summary>
        /// sends RAW data to jalsalix pos interface
        /// </summary>
        /// <param name="xml">XML formatted string, not dissimilar from { #STATION A101, HELLO } </param>
        /// <returns>should be XML response if valid XML</returns>
        public string ProcessCustomRequest(string xml)
        {
            // Sends the caller's XML unchanged and returns the raw reply text, skipping request
            // formatting and response parsing.
            return ProcessPixelRequest(xml);
        }

        /// <summary>
        /// Process the provided PFA request by sending it to the POS, and returning the produced response or error.
        /// </summary>
        /// <param name="request">PFA formatted sales request (see the [Table, Check] XML produced by sales request to POSConnect)</param>
        /// <returns>returns a PTE POS formatted response to the POSConnect API service</returns>
        public POSResponse ProcessRequest(POSRequest request)
        {
            // A cancel is answered with success without contacting the POS.
            if (request.TransactionCode == POSRequest.TransactionCodes.CheckCancel)
            {
                return POSResponse.SUCCESS;
            }


            // Stored before anything else, because POSRequestToNativeFormat and ParseResponse read
            // the server from this field.
            _request = request;

            // Loads payment methods only on the first request and only when loading is not
            // deferred; with logging on, deferral is just announced.
            if (!_isInitialized && !DEFER_LOAD_PAY_METHODS)
            {
                Initialize();
            }
            else if (DEFER_LOAD_PAY_METHODS && _TablePayLog >= 1)
            {
                RaiseAnnounceLogging(LogType.CommLog, "Deferring PAYMETHOD LOADING...");
            }

            // For deliveries with a driver number, the driver must resolve to a non-zero employee
            // number, or the request ends here with ERROR_SERVERNOTFOUND and never reaches the
            // POS.
            if (request.Delivery)
            {
                if (!string.IsNullOrWhiteSpace(request.DriverNumber))
                {
                    var employee = GetEmployeeByServerNumber(request.DriverNumber);

                    if (employee == null || employee.EmpNum == 0)
                    {
                        Exceptions.Add(new Exception(string.Format("Driver lookup failed for {0}", request.DriverNumber)));
                        POSResponse response = POSResponse.FAIL;
                        response.ErrorMessage = string.Format("Driver {0} not found", request.DriverNumber);
                        response.ErrorCode = ResultCodes.ERROR_SERVERNOTFOUND;
                        return response;
                    }
                }
            }

            return SendRequestToPOS(request);
        }


        /// <summary>
        /// Looks up the employee for a server number, using the cache first.
        /// </summary>
        /// <param name="serverNumber"></param>
        /// <returns>Employee with .EmpNum being 0 if the server number is empty, null if not found</returns>
        public Employee GetEmployeeByServerNumber(string serverNumber)
        {
            // A blank server number gets a placeholder with EmpNum 0 and is not cached, so callers
            // treat it as not found.
            if (string.IsNullOrWhiteSpace(serverNumber))
            {
                return new Employee() { EmpNum = 0, PosName = "NOT FOUND" };
            }

            // A cached hit returns without any POS round trip.
            if (_employees.Any(e => string.Equals(e.ServerNumber, serverNumber)))
            {
                return _employees.First(e => string.Equals(e.ServerNumber, serverNumber));
            }
            if (_TablePayLog >= 1)
            {
                RaiseAnnounceLogging(LogType.CommLog, string.Format("Looking up Employee Number for server {0}", serverNumber));
            }

            // Builds the lookup request from the template with the server number XML-escaped, then
            // sends it on the shared connection.
            string xml = string.Format(_request_EmployeeInfoByServerNumber, System.Security.SecurityElement.Escape(serverNumber));

            var response = new PixelResponse(ProcessPixelRequest(xml));

            // Only a match with a non-zero EmpNum is tagged with the server number and cached;
            // anything else is logged but not stored.
            if (response.Employee != null && response.Employee.EmpNum != 0)
            {
                response.Employee.ServerNumber = serverNumber;
                lock (EMPLOYEE_LOCK)
                {
                    _employees.Add(response.Employee);
                }
            }

            if (_TablePayLog >= 1)
            {
                RaiseAnnounceLogging(LogType.CommLog, string.Format("Server {0} = {1} ({2})", serverNumber, response.Employee?.EmpNum, response.Employee?.PosName + ""));
            }

            // Answers from the cache rather than the reply, so a failed lookup returns null, while
            // a blank number returns the placeholder from the first branch.
            return _employees.FirstOrDefault(e => string.Equals(e.ServerNumber, serverNumber));
        }

        /// <summary>
        /// Dispose (eof, etc)
        /// </summary>
        public void Dispose()
        {
            // Runs the shared cleanup, then tells the garbage collector the finalizer need not
            // run.
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Close the .NET TcpClient Connection
        /// </summary>
        public void CloseConnection()
        {
            // Closes the client and clears the field, so later requests reconnect through
            // GetPOSConnection.
            if (PIXEL_CONNNETION != null)
            {
                PIXEL_CONNNETION.Close();
                PIXEL_CONNNETION = null;
            }
        }

        /// <summary>
        /// Returns the operating state of PTE POS
        /// </summary>
        /// <returns>if PTE POS is operating or not</returns>
        public static bool IsPixelRunning()
        {
            // Skipping the process check makes the method always report true.
            if (!CheckForJalsaLixPosProcess)
            {
                return true;
            }

            // Running is judged only by at least one process with this name being present on the
            // local machine.
            var runningProcs = System.Diagnostics.Process.GetProcessesByName("JalsaLixPOS").ToList();

            return runningProcs.Count >= 1;
        }

        /// <summary>
        /// converts a named payment method to the associated PTE POS numeric id
        /// </summary>
        /// <param name="methodName">"VISA" as an example</param>
        /// <returns>numeric PTE POS id for accurate routing</returns>
        private string ConvertPayMethod(string methodName)
        {
            // Loads the payment method list on demand, which covers the deferred case where
            // ProcessRequest skipped Initialize.
            if (!_isInitialized)
            {
                Initialize();
            }

            if (_TablePayLog >= 1)
            {
                RaiseAnnounceLogging(LogType.CommLog, string.Format("Looking up PayMethod for => {0}", methodName));
            }

            // Matching on Descript ignores case, so "visa" finds a method listed as "VISA" and
            // returns its MethodIndex.
            if (POS_JalsaLixPOS_Utils.PAY_METHODS.FirstOrDefault(x => x.Descript.Equals(methodName, StringComparison.InvariantCultureIgnoreCase)) != null)
            {
                if (_TablePayLog >= 1)
                {
                    RaiseAnnounceLogging(LogType.CommLog, "PayMethod found!");
                }

                return POS_JalsaLixPOS_Utils.PAY_METHODS.FirstOrDefault(x => x.Descript.Equals(methodName.ToUpper(), StringComparison.InvariantCultureIgnoreCase)).MethodIndex;
            }

            if (_TablePayLog >= 1)
            {
                RaiseAnnounceLogging(LogType.CommLog, string.Format("Payment Method not found for {0}", methodName));
            }

            // With no match the name itself is returned and goes to the POS as the method number.
            return methodName;
        }

        /// <summary>
        /// Dispose (eof, etc)
        /// </summary>
        private void Dispose(bool disposing)
        {
            // Repeated calls, including from the finalizer after Dispose, return here and do
            // nothing.
            if (_disposed)
            {
                return;
            }

            _disposed = true;

            // The exception list is emptied and set to null, then the socket closes and the stored
            // request is dropped.
            if (Exceptions != null)
            {
                Exceptions.Clear();
                Exceptions = null;
            }

            CloseConnection();

            _request = null;
        }


        public TcpClient GetPOSConnection()
        {
            // A missing address or zero port returns null, which SendRequestToPOS reports as a
            // communication failure.
            if (string.IsNullOrWhiteSpace(_posIp))
            {
                return null;
            }

            if (_posPort == 0)
            {
                return null;
            }

            // Any open connection is closed first, so each call ends with a new socket or none.
            CONNECT_FAIL_COUNT = 0;

            CloseConnection();

            // Up to six attempts: the counter climbs from 0 to 5 with a 100 ms pause after each of
            // the first five failures, and the sixth failure exits with the field still null.
            do
            {
                try
                {
                    PIXEL_CONNNETION = new TcpClient(_posIp, _posPort);
                    CONNECT_FAIL_COUNT = 0;
                    break;
                }
                catch (Exception)
                {
                    if (CONNECT_FAIL_COUNT < 5)
                    {
                        CONNECT_FAIL_COUNT++;
                        Thread.Sleep(100);
                    }
                    else
                    {
                        break;
                    }
                }
            } while (true);

            // Returns the new client, or null when every attempt failed.
            return PIXEL_CONNNETION;
        }

        /// <summary>
        /// initialize payment methods
        /// </summary>
        private void Initialize()
        {
            // Loading needs an existing connection and runs only while the shared method list
            // exists and is empty, so a filled list is never reloaded here.
            if (PIXEL_CONNNETION != null)
            {
                if (POS_JalsaLixPOS_Utils.PAY_METHODS != null && POS_JalsaLixPOS_Utils.PAY_METHODS.Count == 0)
                {
                    int preloadTries = 0;

                    // Up to five calls of PreloadPaymentMethods, retried only when one throws; the
                    // logged retry count runs 0 to 4.
                    do
                    {
                        try
                        {
                            PreloadPaymentMethods();
                            break;
                        }
                        catch (Exception ex1)
                        {
                            RaiseAnnounceLogging(LogType.CommLog, string.Format("Exception getting Payment Methods ({0} retries) => {1}", preloadTries, ex1.ToString()));
                            preloadTries++;

                            if (preloadTries < 5)
                            {
                                continue;
                            }
                            else
                            {
                                break;
                            }
                        }
                    } while (true);

                    // Initialization counts as done only if at least one method was loaded;
                    // otherwise the next request tries again.
                    _isInitialized = POS_JalsaLixPOS_Utils.PAY_METHODS.Count > 0;
                }
            }
        }

        internal void PreloadPaymentMethods()
        {
            if (_TablePayLog >= 1)
            {
                RaiseAnnounceLogging(LogType.CommLog, "Loading payment methods");
            }

            int payMethodPreloadAttempts = 0;

            // Up to five requests for the method list; an empty reply stops at once without
            // retrying, while a reply with no methods counts as one attempt.
            do
            {
                var posConnection = new POS_JalsaLixLORVIRIX(_posIp, _posPort, _TablePayLog);

                string response = ProcessPixelRequest(_request_PayMethods);

                if (string.IsNullOrWhiteSpace(response))
                {
                    return;
                }

                var result = new PixelResponse(response);

                // The shared list is cleared and refilled under its lock, so concurrent readers
                // never see the old and new lists mixed, and the method returns after the first
                // good load.
                if (result.PayMethods.Count > 0)
                {
                    lock (POS_JalsaLixPOS_Utils.PAY_METHODS)
                    {
                        POS_JalsaLixPOS_Utils.PAY_METHODS.Clear();
                        POS_JalsaLixPOS_Utils.PAY_METHODS.AddRange(result.PayMethods);

                        if (_TablePayLog >= 1)
                        {
                            RaiseAnnounceLogging(LogType.CommLog, string.Format("Loaded {0} payment methods", POS_JalsaLixPOS_Utils.PAY_METHODS.Count));
                        }

                        foreach (PayMethod pm in POS_JalsaLixPOS_Utils.PAY_METHODS)
                        {
                            if (_TablePayLog >= 1)
                            {
                                RaiseAnnounceLogging(LogType.CommLog, string.Format("Pay Method {0}, method number {1}", pm.Descript, pm.MethodIndex));
                            }
                        }
                        return;
                    }
                }

                payMethodPreloadAttempts++;

            } while (payMethodPreloadAttempts < 5);


            // Reached only after five replies that parsed to no payment methods.
            if (_TablePayLog >= 1)
            {
                RaiseAnnounceLogging(LogType.CommLog, "Failed to load Payment Methods after 5 retries");
            }
        }

        /// <summary>
        /// Process the POS response, which should be XML formatted in a string, and convert it to a PFA formatted POSResponse, returning it to the caller.
        /// </summary>
        /// <param name="posResponseData">the PTE POS XML string</param>
        /// <returns>a PFA formatted response</returns>
        protected override POSResponse ParseResponse(POSRequest request, object posResponseData)
        {
            // Starts from a response with tip-only payments marked unsupported; tables, checks and
            // error codes are filled in below.
            POSResponse response = new POSResponse()
            {
                SupportsTipOnlyPayments = false,
            };

            try
            {
                // The reply is parsed once into PixelResponse for the data and again as an
                // XmlDocument purely for logging.
                PixelResponse pr = new PixelResponse((String)posResponseData);

                try
                {
                    XmlDocument doc = new XmlDocument();
                    doc.InnerXml = (String)posResponseData;

                    // Items nodes are removed from the logged copy only, keeping logs short; the
                    // PixelResponse built above is untouched.
                    if (doc["Response"] != null && doc["Response"]["Transactions"] != null)
                    {
                        foreach (XmlNode node in doc["Response"]["Transactions"])
                        {
                            if (node["Items"] != null)
                            {
                                node.RemoveChild(node["Items"]);
                            }
                        }

                        if (_TablePayLog >= 1)
                        {
                            RaiseAnnounceLogging(LogType.CommLog, string.Format("Native [DIRECT] Response (ITEM data removed) => {0}", doc.InnerXml));
                        }
                    }
                    else
                    {
                        if (_TablePayLog >= 1)
                        {
                            RaiseAnnounceLogging(LogType.CommLog, string.Format("Native [DIRECT] Response => {0}", (String)posResponseData));
                        }
                    }
                }
                catch (Exception)
                {
                    // If the reply is not valid XML, the raw text is logged and parsing continues
                    // with the PixelResponse.
                    RaiseAnnounceLogging(LogType.CommLog, string.Format("Native [DIRECT] Response (PARSING FAIL BACK) => {0}", (String)posResponseData));
                }

                // The POS error number is kept as text on every parsed reply, whether or not it
                // maps to a result code.
                response.NativeErrorCode = pr.ErrorNum.ToString();

                // Error number 0 means the transactions are turned into tables and checks; any
                // other value is mapped to a result code in the switch below.
                if (pr.ErrorNum == 0)
                {
                    #region No error from PTE POS 

                    if (pr.Transactions.Count > 0)
                    {
                        var serverMap = new Dictionary<string, Employee>();

                        Employee server = null;

                        // The requesting server is looked up once, before the parallel loop, so
                        // the per-check work does not query the shared connection.
                        if (_request.Server != null && !serverMap.ContainsKey(_request.Server))
                        {
                            server = GetEmployeeByServerNumber(_request.Server);

                            if (server != null)
                            {
                                serverMap.Add(_request.Server, server);
                            }
                        }

                        if (server != null)
                        {
                            if (_TablePayLog >= 1)
                            {
                                RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("Including checks for employee {0}", server.EmpNum));
                            }
                        }
                        else
                        {
                            if (_TablePayLog >= 1)
                            {
                                RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("Including checks for server {0}", _request.Server));
                            }
                        }

                        // Filters and converts one POS transaction into a POSCheck; it runs
                        // concurrently for many transactions, so shared lists are changed only
                        // under locks.
                        Action<Transaction> includeCheck = delegate (Transaction nativeCheck)
                        {
                            try
                            {
                                // A blank server or server "999" (logged as an admin request) sees
                                // every check; any other server sees only checks whose
                                // WhoStartedNum equals its employee number.
                                if (_request.Server != "999" && !string.IsNullOrWhiteSpace(_request.Server))
                                {
                                    if (!nativeCheck.WhoStartedNum.Equals(server.EmpNum))
                                    {
                                        if (_TablePayLog >= 1)
                                        {
                                            RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("Excluding check {0} (owned by {1})", nativeCheck.TransNumber, nativeCheck.WhoStartedNum));
                                        }
                                        return;
                                    }
                                }

                                if (_TablePayLog >= 1)
                                {
                                    RaiseAnnounceLogging(AbstractPOS.LogType.CommLog, string.Format("Including check {0}{1}", nativeCheck.TransNumber, _request.Server == "999" ? " (ADMIN REQ)" : ""));
                                }


                                // A requested check number, or table number below, narrows the
                                // result; blank or "0" means no filter.
                                if (!string.IsNullOrWhiteSpace(request.Check) && request.Check != "0")
                                {
                                    //Add check only if requested.
                                    if (!nativeCheck.TransNumber.ToString().Equals(request.Check))
                                    {
                                        // Check does nat match what they're asking for
                                        return;
                                    }
                                }

                                if (!string.IsNullOrWhiteSpace(request.Table) && request.Table != "0")
                                {
                                    //Add check only if requested.
                                    if (!nativeCheck.TableNumber.ToString().Equals(request.Table))
                                    {
                                        // Table does nat match what they're asking for
                                        return;
                                    }
                                }

                                var table = new POSTable();

                                // The lock keeps two threads from both creating the same table;
                                // the first check for a table number creates it and later ones
                                // reuse it.
                                lock (response.Tables)
                                {
                                    table = response.Tables.Find(x => x.tableNumber == nativeCheck.TableNumber.ToString());
                                    if (table == null)
                                    {
                                        table = new POSTable();
                                        table.tableName = nativeCheck.TableLabel;
                                        table.tableNumber = nativeCheck.TableNumber.ToString();

                                        response.Tables.Add(table);
                                    }
                                }

                                // With checks on several tables, this ends as the table of
                                // whichever check the parallel loop handles last.
                                response.TableNumber = nativeCheck.TableNumber.ToString();

                                // Money fields become integer cents: an AmountDue of 12.34 gives
                                // 1234, and the five tax fields are summed before conversion;
                                // Convert.ToInt32 rounds halves to even.
                                POSCheck check = new POSCheck()
                                {
                                    employee = nativeCheck.WhoStartedNum.ToString(),
                                    server = _request.Server?.ToString(),
                                    amount = Convert.ToInt32(Convert.ToDecimal(nativeCheck.AmountDue) * 100),
                                    number = nativeCheck.TransNumber.ToString(),
                                    revenueCenter = nativeCheck.RevenueCenter,
                                    tableLabel = nativeCheck.TableLabel,
                                    tableNumber = nativeCheck.TableNumber.ToString(),
                                    taxAmount = Convert.ToInt32(Convert.ToDecimal(nativeCheck.Tax1 + nativeCheck.Tax2 + nativeCheck.Tax3 + nativeCheck.Tax4 + nativeCheck.Tax5) * 100),
                                };

                                // The server looked up above: checks are added in parallel and share one POS connection.
                                var employee = _request.Server != null ? server : GetEmployeeByServerNumber(_request.Server);

                                // A found employee supplies the check's employee id and POS name;
                                // with none, those fields stay unset.
                                if (employee != null)
                                {
                                    check.employeeId = employee.EmpNum.ToString();
                                    check.employeeName = employee.PosName;
                                }


                                // Gratuity and tip are converted to cents; tipAmount is set only
                                // when gratuity exceeds the tip already on the check, e.g.
                                // gratuity 5.00 and tip 2.00 give 300.
                                int nativeGrat = Convert.ToInt32(Convert.ToDecimal(nativeCheck.GratuityAmount) * 100);
                                int nativeTip = Convert.ToInt32(Convert.ToDecimal(nativeCheck.TotalTip) * 100);

                                if (nativeGrat > nativeTip)
                                {
                                    check.tipAmount = nativeGrat - nativeTip;
                                }

                                check.tipMandatory = nativeCheck.EnforcedGrat;

                                // For callers at version 5.700 or later (5.700 or 6.0 qualify,
                                // 5.699 does not) with an enforced gratuity, the gratuity is taken
                                // out of the amount so it is not counted twice.
                                if ((request.PFAMajorVer > 5 || (request.PFAMajorVer == 5 && request.PFAMinorVer >= 700)) && check.tipMandatory == true)
                                {
                                    check.amount = check.amount - check.tipAmount;
                                }

                                // Each table's check list is shared by threads adding checks for
                                // the same table, so additions are locked.
                                lock (table.checks)
                                {
                                    table.checks.Add(check);
                                }

                                table.server = _request.Server?.ToString();

                                if (table != null)
                                {
                                    check.tableNumber = table.tableNumber;
                                }
                            }
                            catch (Exception ex)
                            {
                                RaiseAnnounceLogging(LogType.CommLog, string.Format("Exception adding checks => {0}", ex.ToString()));
                            }
                        };

                        // Each transaction runs through includeCheck in parallel; an exception in
                        // one check is logged inside the delegate and the rest still load.
                        Parallel.ForEach(pr.Transactions, delegate (Transaction t) { includeCheck(t); });
                    }

                    #endregion
                }
                else
                {
                    #region PTE POS Has Encountered an Error

                    // Maps the POS error number to a platform result code; unlisted numbers become
                    // ERROR_UNSPECIFIED, and the POS message is copied in either case.
                    switch (pr.ErrorNum)
                    {
                        case 2:
                        case 3:
                        case 4:
                            // PTE_ERR_BADEMPLOYEE
                            // PTE_ERR_NOSERVER
                            // PTE_ERR_BADSERVER

                            response.ErrorCode = ResultCodes.ERROR_SERVERNOTFOUND;
                            break;
                        case 5:
                        case 11:
                            // PTE_ERR_PAYMETHOD
                            // PTE_ERR_BADPAYMETHOD

                            response.ErrorCode = ResultCodes.ERROR_UNKNOWNPAYMENTMETHOD;
                            break;
                        case 7:
                            // PTE_ERR_TRANSOWNER

                            response.ErrorCode = ResultCodes.ERROR_CHECKNOTASSIGNEDTOSERVER;
                            break;
                        case 13:
                        case 16:
                            // PTE_ERR_NOTABLE
                            // PTE_ERR_NOTRANS

                            if (!string.IsNullOrWhiteSpace(request.Check) && request.Check != "0")
                            {
                                response.ErrorCode = ResultCodes.ERROR_CHECKNOTFOUND;
                            }
                            else if (!string.IsNullOrWhiteSpace(request.Table) && request.Table != "0")
                            {
                                response.ErrorCode = ResultCodes.ERROR_NOCHECKSFORTABLE;
                            }
                            else
                            {
                                response.ErrorCode = ResultCodes.ERROR_NOTABLESFORSERVER;
                            }
                            break;
                        case 15:
                            // PTE_ERR_TABLEINUSE
                            response.ErrorCode = ResultCodes.ERROR_TABLEINUSE;
                            break;
                        case 14:
                            // PTE_ERR_TRANSALREADYSETTLED
                            response.ErrorCode = ResultCodes.ERROR_CHECKSETTLED;
                            break;
                        default:
                            // PTE_ERR_NONE
                            // PTE_ERR_FUNCTION
                            // PTE_ERR_COMMUNICATION
                            // PTE_ERR_NOOPENTRANSACTION
                            // PTE_ERR_BADTABLENUM
                            // PTE_ERR_READFAILED
                            // PTE_ERR_NOTSIGNEDON
                            // PTE_ERR_POSTFAILED
                            // PTE_ERR_BALANCINGSTAT
                            // PTE_ERR_BALANCINGCASHIER
                            // PTE_ERR_FINDUSERFAILED
                            // PTE_ERR_BALANCEUNKNOWN
                            // PTE_ERR_BALANCENOSALES
                            // PTE_ERR_SUCCESSFUL
                            // PTE_ERR_NOTABLENUM
                            // PTE_ERR_TAXERROR
                            // PTE_ERR_NOSADIMCALL

                            response.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
                            break;
                    }

                    response.ErrorMessage = pr.Message;

                    #endregion
                }
            }
            catch (Exception ex)
            {
                // Any failure while reading the reply yields ERROR_UNSPECIFIED, keeping whatever
                // tables were already added.
                RaiseAnnounceLogging(LogType.CommLog, string.Format("Exception creating POS response => {0}", ex.ToString()));
                response.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
            }
            
            if (_TablePayLog >= 1)
            {
                RaiseAnnounceLogging(LogType.CommLog, string.Format("POS Response => {0}", response.XML));
            }
            return response;
        }


        protected override object POSRequestToNativeFormat(POSRequest request)
        {
            PixelRequest ptRequest = new PixelRequest();

            // Every query kind becomes one open-transactions request carrying the server and
            // table; payment posts are built below, and other codes leave the request at its
            // defaults.
            switch (request.TransactionCode)
            {
                case POSRequest.TransactionCodes.ChecksByCheckNo:
                case POSRequest.TransactionCodes.ChecksByServerNo:
                case POSRequest.TransactionCodes.ChecksByTable:
                case POSRequest.TransactionCodes.TablesByCashier:
                case POSRequest.TransactionCodes.Query:

                    ptRequest.TypeOfRequest = PixelRequest.RequestTypes.OpenTransactions;
                    ptRequest.ServerNumber = request.Server;
                    ptRequest.TableNumber = request.Table;

                    break;

                // Before paying, the check is queried again to read its owner, which the payment
                // is then posted as.
                case POSRequest.TransactionCodes.PostPaymentToPOS:

                    if (_TablePayLog >= 1)
                    {
                        RaiseAnnounceLogging(LogType.CommLog, string.Format("Recalling original check"));
                    }

                    POSResponse rr = null;

                    try
                    {
                        // This query runs the whole ProcessRequest path, which overwrites
                        // _request, so the payment request is restored right after.
                        rr = this.ProcessRequest(new POSRequest()
                        {
                            TransactionCode = POSRequest.TransactionCodes.Query,
                            Table = request.Table,
                            Check = request.Check,
                        });
                    }
                    catch (Exception ex)
                    {
                        RaiseAnnounceLogging(LogType.CommLog, string.Format("Recalling original check failed, is it open on the POS?  Was it manually closed?  Attempting to post anyways... ({0})", ex.Message));
                    }

                    _request = request;

                    if (rr != null)
                    {
                        // A recall answering that the check or table has no open check is taken as
                        // a locked check; the exception thrown is caught in SendRequestToPOS and
                        // returned as ERROR_CHECKLOCKED.
                        if (rr.ErrorCode == ResultCodes.ERROR_NOCHECKSFORTABLE || rr.ErrorCode == ResultCodes.ERROR_CHECKNOTFOUND)
                        {
                            if (_TablePayLog >= 1)
                            {
                                RaiseAnnounceLogging(LogType.CommLog, string.Format("Cannot post payment (LOCKED), close on POS, recall and re-post"));
                            }
                            throw new DataMisalignedException("Check is locked");
                        }
                    }

                    double originalCheckAmount = 0;

                    try
                    {
                        // Reads the first check of the first table in dollars; without a recall or
                        // a check, the exception is logged and the value stays 0.
                        originalCheckAmount = Convert.ToDouble(rr?.Tables[0].checks[0].amount) / 100;
                    }
                    catch (Exception ex)
                    {
                        RaiseAnnounceLogging(LogType.CommLog, string.Format("Exception parsing original amount due ({0})", ex.Message));
                    }

                    double originalGratAmount = 0;

                    try
                    {
                        originalGratAmount = Convert.ToDouble(rr?.Tables[0].checks[0].tipAmount) / 100;
                    }
                    catch (Exception ex)
                    {
                        RaiseAnnounceLogging(LogType.CommLog, string.Format("Exception included gratuity ({0})", ex.Message));
                    }

                    double approvedAmount = 0;
                    double appliedTip = 0;
                    double appliedSurcharge = 0;
                    double appliedCashBack = 0;

                    // Payment values arrive as text in cents; unparsable text leaves 0, and the
                    // approved amount and tip are turned into dollars below, e.g. "1250" becomes
                    // 12.50.
                    double.TryParse(request.PaymentResponse.ApprovedAmount, out approvedAmount);
                    double.TryParse(request.PaymentResponse.Tip, out appliedTip);
                    double.TryParse(request.PaymentResponse.Surcharge, out appliedSurcharge);
                    double.TryParse(request.PaymentResponse.CashBack, out appliedCashBack);

                    if (approvedAmount != 0)
                    {
                        approvedAmount = approvedAmount / 100;
                    }

                    if (appliedTip != 0)
                    {
                        appliedTip = appliedTip / 100;
                    }

                    try
                    {
                        // The server's own employee number is the fallback owner when the recall
                        // returned no check; a failed lookup is replaced by a readable placeholder
                        // for the log.
                        var originalCheckEmployeeNumber = GetEmployeeByServerNumber(_request.Server)?.EmpNum.ToString();
                        var recalledCheckEmployee = rr?.Tables.FirstOrDefault()?.checks.FirstOrDefault()?.employee ?? originalCheckEmployeeNumber;

                        if (string.IsNullOrWhiteSpace(originalCheckEmployeeNumber))
                        {
                            originalCheckEmployeeNumber = string.Format("<employee not found for server {0}>", _request.Server);
                        }

                        // A mismatch between the requesting server and the check owner is only
                        // logged; the payment still goes out under the owner's number.
                        if (!string.Equals(request.Server, recalledCheckEmployee))
                        {
                            if (_TablePayLog >= 1)
                            {
                                RaiseAnnounceLogging(LogType.CommLog, string.Format("WARNING => SERVER EMPLOYEE # {0} DOES NOT MATCH CHECK OWNER {1}.  CHECK WILL BE CLOSED AS OWNER.", originalCheckEmployeeNumber, recalledCheckEmployee));
                            }
                        }

                        // Each field is set in its own try, so one failed assignment is recorded
                        // in Exceptions and the remaining fields are still filled.
                        try
                        {
                            ptRequest.TypeOfRequest = PixelRequest.RequestTypes.ApplyPayment;
                        }
                        catch
                        {
                            this.Exceptions.Add(new Exception("Failed to set TypeOfRequest:" + PixelRequest.RequestTypes.ApplyPayment.ToString()));
                        }
                        try
                        {
                            ptRequest.ServerNumber = recalledCheckEmployee;
                        }
                        catch
                        {
                            this.Exceptions.Add(new Exception("Failed to set ServerNumber:" + request.Server + ", " + recalledCheckEmployee));
                        }
                        try
                        {
                            ptRequest.Amount = approvedAmount;
                        }
                        catch
                        {
                            this.Exceptions.Add(new Exception("Failed to set Amount:" + request.PaymentResponse.ApprovedAmount));
                        }
                        try
                        {
                            ptRequest.AuthCode = request.PaymentResponse.AuthCode;
                        }
                        catch
                        {
                            this.Exceptions.Add(new Exception("Failed to set AuthCode:" + request.PaymentResponse.AuthCode));
                        }
                        try
                        {
                            // Cash payments fold the tip into the amount, e.g. 10.00 approved plus
                            // 2.00 tip sends 12.00 with no tip; other card types send the tip
                            // separately.
                            if (request.PaymentResponse.CardTypePT != "CASH")
                            {
                                ptRequest.Tip = appliedTip;
                            }
                            else
                            {
                                approvedAmount = approvedAmount + appliedTip;
                                ptRequest.Amount = approvedAmount;
                            }
                        }
                        catch
                        {
                            this.Exceptions.Add(new Exception("Failed to set Tip:" + request.PaymentResponse.Tip));
                        }
                        try
                        {
                            ptRequest.TransNum = request.Check;
                        }
                        catch
                        {
                            this.Exceptions.Add(new Exception("Failed to set TransNum:" + request.PaymentResponse.InvoiceNo));
                        }
                        try
                        {
                            // The card type name is turned into the POS method number, or sent
                            // unchanged when no method matches.
                            ptRequest.MethodNum = ConvertPayMethod(request.PaymentResponse.CardType);
                        }
                        catch
                        {
                            this.Exceptions.Add(new Exception("Failed to set MethodNum:" + request.PaymentResponse.CardType));
                        }
                        try
                        {
                            ptRequest.RevenueCenter = request.RevenueCenter;
                        }
                        catch
                        {
                            this.Exceptions.Add(new Exception("Failed to set RevenueCenter:" + request.PaymentResponse.InvoiceNo));
                        }
                    }
                    catch (Exception ex)
                    {
                        this.Exceptions.Add(ex);
                    }

                    break;

                default:
                    break;
            }

            if (_TablePayLog >= 1)
            {
                RaiseAnnounceLogging(LogType.CommLog, string.Format("Native Request => {0}", ptRequest.Xml));
            }

            // Returns the request as XML text, which SendRequestToPOS casts back to a string.
            return ptRequest.Xml;
        }

        protected override POSResponse SendRequestToPOS(POSRequest request)
        {
            try
            {
                // Reconnects on every request, closing any previous socket; no connection means a
                // communication error without sending anything.
                if (GetPOSConnection() == null)
                {
                    Exceptions.Add(new Exception("JalsaLixPOS is not running"));
                    return new POSResponse() { ErrorCode = ResultCodes.ERROR_COMMUNICATION, ErrorMessage = "Unable to communicate with POS" };
                }

                if (_TablePayLog >= 1)
                {
                    RaiseAnnounceLogging(LogType.CommLog, string.Format("POS Request => {0}", request.XML));
                }

                NativeRequest = string.Empty;

                try
                {
                    // Only the locked-check exception is turned into a response here; other
                    // formatting failures fall to the outer catches.
                    NativeRequest = (String)this.POSRequestToNativeFormat(request);
                }
                catch (DataMisalignedException)
                {
                    return new POSResponse()
                    {
                        ErrorCode = ResultCodes.ERROR_CHECKLOCKED,
                        ErrorMessage = "Check LOCKED.  Exit check on POS, recall, then complete."
                    };
                }

                int tries = 0;

                // Two send attempts at most: after the first failure the socket is closed and,
                // after 500 ms, reopened; a second failure is rethrown to the catches below.
                do
                {
                    try
                    {
                        NativeResponse = ProcessPixelRequest(NativeRequest);
                        break;
                    }
                    catch (Exception ex)
                    {
                        Exceptions.Add(ex);
                        CloseConnection();

                        if (tries < 1)
                        {
                            Thread.Sleep(500);

                            if (GetPOSConnection() == null)
                            {
                                Exceptions.Add(new Exception("JalsaLixPOS is not running"));
                            }

                            tries++;
                        }
                        else
                        {
                            throw;
                        }
                    }
                } while (true);

                return ParseResponse(request, NativeResponse);
            }
            catch (System.IO.IOException ex)
            {
                Exceptions.Add(ex);
                return new POSResponse() { ErrorCode = ResultCodes.ERROR_COMMUNICATION, ErrorMessage = "Unable to communicate with POS" };
            }
            catch (SocketException ex)
            {
                Exceptions.Add(ex);
                return new POSResponse() { ErrorCode = ResultCodes.ERROR_COMMUNICATION, ErrorMessage = "Unable to communicate with POS" };
            }
            catch (Exception ex)
            {
                Exceptions.Add(ex);
                return new POSResponse() { ErrorCode = ResultCodes.ERROR_UNSPECIFIED, ErrorMessage = "Unknown error encountered" };
            }
        }


        /// <summary>
        /// Sends the request over the TCP connection and reads until a complete response is received
        /// </summary>
        private string ProcessPixelRequest(string nativeRequest)
        {
            // Reconnects when the socket is missing or reports not connected before sending.
            if (PIXEL_CONNNETION == null || PIXEL_CONNNETION.Connected == false)
            {
                GetPOSConnection();
            }

            StringBuilder sb = new StringBuilder();

            // The whole request goes out as UTF-8 bytes in one Send call with no framing added.
            PIXEL_CONNNETION.Client.Send(UTF8Encoding.UTF8.GetBytes(nativeRequest));

            Byte[] bytes = new Byte[PIXEL_CONNNETION.Client.ReceiveBufferSize];
            int bytesReceivedCount = -1;
            string completeResponse = string.Empty;
            bool isProcessComplete = false;

            // Reads chunks into a growing buffer until the text, with STX and ETX control
            // characters trimmed from both ends, ends in </Response>, or until Receive returns 0
            // because the peer closed.
            do
            {
                bytesReceivedCount = PIXEL_CONNNETION.Client.Receive(bytes);

                if (bytesReceivedCount <= 0)
                {
                    break;
                }

                completeResponse = UTF8Encoding.UTF8.GetString(bytes, 0, bytesReceivedCount);

                sb.Append(UTF8Encoding.UTF8.GetString(bytes, 0, bytesReceivedCount));

                string sbTrimmed = sb.ToString().Trim(new char[] { '\u0002', '\u0003' });

                isProcessComplete = sbTrimmed.EndsWith("</Response>");

                // The receive buffer is zeroed before the next read.
                Array.Clear(bytes, 0, bytes.Length);

                // read until we get </Response> or the connection is closed
            } while (isProcessComplete == false);

            // Returns all text received, framing characters trimmed, even when the peer closed
            // before a full reply arrived.
            return sb.ToString().Trim(new char[] { '\u0002', '\u0003' });
        }

        private static bool VerifyServerCertificate(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            return sslPolicyErrors == SslPolicyErrors.None;
        }
    }
}
