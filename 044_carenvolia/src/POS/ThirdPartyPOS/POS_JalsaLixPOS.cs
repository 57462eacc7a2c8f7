/*
 * Connects the shared POS request and response model to a JalsaLix POS through a single
 * process-wide COM object of type IPixelPTE. ProcessRequest loads the pay-method table if needed
 * and can validate a delivery driver. It then calls SendRequestToPOS, which turns the request into
 * XML with POSRequestToNativeFormat, sends it over the static connection with one reconnect retry,
 * and maps the XML reply with ParseResponse. The static fields (connection, employee cache, pay
 * methods) are shared by every instance. Posting a payment first re-queries the check through
 * ProcessRequest, which overwrites the instance's _request field; the payment request is restored
 * afterwards.
 */
using ca.renvolia.POS.ThirdPartyPOS;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Security;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Security;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.Threading.Tasks;
using System.Xml;

namespace ca.renvolia.POS.ThirdPartyPOS
{
    /// <summary>
    /// JalsaLix POS
    /// </summary>
    class POS_JalsaLixPOS : AbstractPOS, IPOS, IDisposable
    {

        #region POS Requests

        /// <summary>
        /// Employee lookup template. GetPOSConnection fills {0} with the server number after XML
        /// escaping, so a value such as A&amp;B is sent as A&amp;amp;B.
        /// </summary>
        private const string _request_EmployeeInfoByServerNumber = "<Request><TypeOfRequest>5</TypeOfRequest><ManuallyEntered /><TrackData>{0}</TrackData></Request>";
        /// <summary>
        /// Fixed request for the POS's list of payment methods. PreloadPaymentMethods sends it and
        /// parses the reply into PayMethod entries.
        /// </summary>
        private const string _request_PayMethods = "<Request><TypeOfRequest>2</TypeOfRequest></Request>";

        #endregion POS Requests

        /// <summary>
        /// Connection shared by all instances. It is null until GetPOSConnection creates it.
        /// CloseCOMConnection sets it back to null, and the send path calls that after a failed
        /// request so the next call builds a new object.
        /// </summary>
        internal static IPixelPTE PIXEL_CONNNETION = null;
        /// <summary>
        /// Only Initialize sets this, and only to true once at least one pay method has loaded.
        /// While it is false, every non-deferred ProcessRequest and every ConvertPayMethod call
        /// tries to load again.
        /// </summary>
        internal static bool _isInitialized = false;
        /// <summary>
        /// When true, ProcessRequest skips Initialize and only logs. The table is then filled
        /// later, when ConvertPayMethod runs while a payment is posted.
        /// </summary>
        internal static bool DEFER_LOAD_PAY_METHODS = false;

        /// <summary>
        /// Only additions to the employee cache take this lock. Reads query the ConcurrentBag
        /// directly without it.
        /// </summary>
        internal static object EMPLOYEE_LOCK = new object();
        /// <summary>
        /// Static cache searched by ServerNumber. Entries are only ever added. A lookup is stored
        /// only when the POS returned an employee with a non-zero EmpNum.
        /// </summary>
        private static ConcurrentBag<Employee> _employees = new ConcurrentBag<Employee>();

        /// <summary>
        /// The request being handled now. ParseResponse and the payment path read the server number
        /// from this field, not from their own request parameter, so it must be set before those
        /// run.
        /// </summary>
        private POSRequest _request;
        private bool _disposed;

        /// <summary>
        /// When false, IsPixelRunning reports true without checking running processes, so
        /// GetPOSConnection always tries to create the COM object.
        /// </summary>
        public static bool CheckForJalsaLixPosProcess = true;

        /// <summary>
        /// XML built by POSRequestToNativeFormat for the most recent send. It is emptied at the
        /// start of each SendRequestToPOS.
        /// </summary>
        public string NativeRequest { get; set; }

        /// <summary>
        /// Raw reply from the POS for the last request that was sent. It is passed unchanged to
        /// ParseResponse.
        /// </summary>
        public string NativeResponse { get; set; }

        /// <summary>
        /// Connect Failure Count
        /// </summary>
        public static int CONNECT_FAIL_COUNT = 0;

        /// <summary>
        /// Exceptions 
        /// </summary>
        public List<Exception> Exceptions = new List<Exception>();

        /// <summary>
        /// Constructor
        /// </summary>
        public POS_JalsaLixPOS(int TablePayLogging)
        {
            // _TablePayLog is inherited from AbstractPOS. Most logging in this class runs only
            // when it is 1 or more; a few failure and exception messages are logged regardless.
            _TablePayLog = TablePayLogging;
        }

        /// <summary>
        /// Finalizer
        /// </summary>
        ~POS_JalsaLixPOS()
        {
            // Runs the same teardown as Dispose, which clears only this instance's fields. The
            // static COM connection and both static caches are left as they are.
            Dispose();
        }

        /// <summary>
        /// Send a raw XML request to the POS
        /// </summary>
        /// <param name="xml"></param>
        /// <returns></returns>
        public string ProcessCustomRequest(string xml)
        {
            // Passes the XML through as it is and returns the POS's raw reply string. There is no
            // pay-method loading, driver check, logging or response parsing on this path.
            return GetPOSConnection().ProcessRequest((xml));
        }

        /// <summary>
        /// Process Request
        /// </summary>
        /// <param name="request"></param>
        /// <returns></returns>
        public POSResponse ProcessRequest(POSRequest request)
        {
            POSResponse posResp;

            // Cancelling a check needs no POS call. It reports success at once, before _request or
            // any initialization is touched.
            if(request.TransactionCode == POSRequest.TransactionCodes.CheckCancel)
            {
                return POSResponse.SUCCESS;
            }

            // Stored before anything else runs, because Initialize, GetEmployeeByServerNumber and
            // ParseResponse all run with this request as the current one.
            _request = request;

            // Loading is tried on every request until it succeeds, unless deferred. Initialize
            // does nothing while PIXEL_CONNNETION is still null, so on the very first request it
            // may return without loading anything.
            if (!_isInitialized && !DEFER_LOAD_PAY_METHODS)
            {
                Initialize();
            }
            else
            {
                if (DEFER_LOAD_PAY_METHODS && _TablePayLog >= 1)
                {
                    this.RaiseAnnounceLogging(LogType.CommLog, $"Deferring PAYMETHOD LOADING...");
                }
            }

            // Only delivery requests with a driver number are checked, and only when the POS is
            // reachable. If the POS is down, the request goes on and SendRequestToPOS reports the
            // communication error.
            if (request.Delivery == true && !string.IsNullOrWhiteSpace(request.DriverNumber) && GetPOSConnection() != null)
            {
                Employee driver = GetEmployeeByServerNumber(request.DriverNumber);
                // A null result or an EmpNum of 0 means the POS does not know the driver. The
                // request is refused before any transaction XML is built or sent.
                if(driver == null || driver.EmpNum == 0)
                {
                    Exceptions.Add(new Exception($"Driver lookup failed for { request.DriverNumber }"));
                    posResp = POSResponse.FAIL;
                    posResp.ErrorMessage = $"Driver {request.DriverNumber} not found";
                    posResp.ErrorCode = ResultCodes.ERROR_SERVERNOTFOUND;
                    
                    return posResp;
                }
            }

            posResp = SendRequestToPOS(request);

            return posResp;
        }

        /// <summary>
        /// Resolves a server number to a POS employee, first from the static cache and otherwise
        /// with a type 5 request to the POS. A blank number returns a placeholder with EmpNum 0
        /// that is never cached. A missing connection, or a number the POS does not know, returns
        /// null. Only successful lookups are cached, so an unknown number goes to the POS again on
        /// every call.
        /// </summary>
        public Employee GetEmployeeByServerNumber(String serverNumber)
        {

            if(String.IsNullOrWhiteSpace(serverNumber))
            {
                return new Employee()
                {
                    EmpNum = 0,
                    PosName = "NOT FOUND"
                };
            }

            // String.Equals here is ordinal and case-sensitive, so "a12" and "A12" are separate
            // cache entries and separate POS lookups.
            if(_employees.Any(e => String.Equals(e.ServerNumber, serverNumber)))
            {
                return _employees.Where(e => String.Equals(e.ServerNumber, serverNumber)).First();
            }

            if (_TablePayLog >= 1)
            {
                this.RaiseAnnounceLogging(LogType.CommLog, $"Looking up Employee Number for server {serverNumber}");
            }

            // Escaping stops characters such as < or & in the server number from breaking the
            // request XML.
            string request = String.Format(_request_EmployeeInfoByServerNumber, SecurityElement.Escape(serverNumber));
            IPixelPTE connection = GetPOSConnection();
            if (connection == null)
            {
                return null;
            }
            // PixelResponse parses the reply. Its Employee can be null, or can carry EmpNum 0,
            // when the POS has no such server.
            PixelResponse response = new PixelResponse(connection.ProcessRequest(request));

            if (_TablePayLog >= 1)
            {
                this.RaiseAnnounceLogging(LogType.CommLog, $"Server {serverNumber} = {response.Employee?.EmpNum} ({response.Employee?.PosName?.ToString()})");
            }
            
            // The POS reply does not carry the server number that was asked for. It is stamped
            // onto the employee here so later cache searches by ServerNumber can find it.
            if(response.Employee != null && response.Employee.EmpNum != 0)
            {
                //Store mapping
                response.Employee.ServerNumber = serverNumber;
                lock (EMPLOYEE_LOCK)
                {
                    _employees.Add(response.Employee);
                }
            }

            if (_TablePayLog >= 1)
            {
                this.RaiseAnnounceLogging(LogType.CommLog, $"Server {serverNumber} = {response.Employee?.EmpNum} ({response.Employee?.PosName?.ToString()})");
            }

            // Reading back from the cache returns the employee just stored. When nothing was
            // stored it returns null, so an unknown server gives null here rather than the EmpNum
            // 0 placeholder.
            return _employees.Where(e => String.Equals(e.ServerNumber, serverNumber)).FirstOrDefault();
        }

        #region IDisposable Members

        /// <summary>
        /// Dispose
        /// </summary>
        public void Dispose()
        {
            // Passing true and suppressing finalization stops the finalizer from running the same
            // teardown again later.
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion IDisposable Members

        /// <summary>
        /// Close COM objects
        /// </summary>
        public static void CloseCOMConnection()
        {
            // Releasing the runtime callable wrapper and clearing the field makes the next
            // GetPOSConnection build a new instance instead of reusing a broken one.
            if(PIXEL_CONNNETION != null)
            {
                // Release is attempted only when the object really is a COM object. A plain
                // managed instance, such as one loaded under Mono, is simply dropped.
                if (Marshal.IsComObject(PIXEL_CONNNETION))
                    Marshal.ReleaseComObject(PIXEL_CONNNETION);          
                PIXEL_CONNNETION = null;
            }
        }

        /// <summary>
        /// Is jalsalix pos running, not always running
        /// </summary>
        /// <returns></returns>
        public static bool IsPixelRunning()
        {
            if (!CheckForJalsaLixPosProcess)
            {
                return true;
            }

            // True when at least one process named JalsaLixPOS exists, whatever its state.
            return Process.GetProcessesByName("JalsaLixPOS").ToList().Count >= 1;
        }

        /// <summary>
        /// Maps a card type name to the POS method index with a case-insensitive match on Descript.
        /// For example, "visa" matches an entry whose Descript is "VISA" and returns that entry's
        /// MethodIndex. If nothing matches, the name itself is returned and ends up in MethodNum.
        /// </summary>
        private string ConvertPayMethod(string methodName)
        {
            // When pay-method loading is deferred, this is where the table is first filled: on the
            // first payment post.
            if(!_isInitialized)
            {
                Initialize();
            }

            if (_TablePayLog >= 1)
            {
                this.RaiseAnnounceLogging(LogType.CommLog, $"Looking up PayMethod for => {methodName}");
            }

            if (POS_JalsaLixPOS_Utils.PAY_METHODS.FirstOrDefault(x => x.Descript.Equals(methodName, StringComparison.InvariantCultureIgnoreCase)) != null)
            {
                if (_TablePayLog >= 1)
                {
                    this.RaiseAnnounceLogging(LogType.CommLog, $"PayMethod found!");
                }
                // The second search uses the upper-cased name. It still finds the same entry
                // because the comparison ignores case.
                return POS_JalsaLixPOS_Utils.PAY_METHODS.FirstOrDefault(x => x.Descript.Equals(methodName.ToUpper(), StringComparison.InvariantCultureIgnoreCase)).MethodIndex;
            }

            if (_TablePayLog >= 1)
            {
                this.RaiseAnnounceLogging(LogType.CommLog, $"Payment Method not found for {methodName}");
            }
            // The unmatched name is passed on as the method number; no error is raised here.
            return methodName;
        }

        /// <summary>
        /// Dispose
        /// </summary>
        /// <param name="disposing"></param>
        private void Dispose(bool disposing)
        {
            // Makes repeated calls, including the finalizer after an explicit Dispose, do nothing.
            if (_disposed)
            {
                return;
            }

            _disposed = true;
            if (Exceptions != null)
            {
                Exceptions.Clear();
                // After disposal Exceptions is null, so this instance can no longer record errors
                // on any path that adds to that list.
                Exceptions = null;
            }

            _request = null;
        }

        /// <summary>
        /// Get POS connection
        /// </summary>
        /// <returns></returns>
        public static IPixelPTE GetPOSConnection()
        {
            // Returns null when the POS process is absent and leaves any cached connection
            // untouched. Otherwise it creates the COM object on first use and reuses it after
            // that.
            if (!IsPixelRunning())
            {
                return null;
            }
            
            if(PIXEL_CONNNETION == null)
            {
                // The counter is reset, then creation is tried up to six times: the first attempt
                // plus five retries 100 ms apart. If the sixth attempt fails, the loop exits with
                // the field still null.
                CONNECT_FAIL_COUNT = 0;
                while(true) {                
                    try
                    {
                        // Looks up the type registered for the POS's COM class ID. On Windows this
                        // gives a COM wrapper type that Activator can instantiate.
                        Type pixelType = Type.GetTypeFromCLSID(new Guid("96F3DEDA-CD1E-48BA-A97C-6205CD6465D7"));
                        if (Type.GetType("Mono.Runtime") != null) // no COM under Mono: the managed class registered for the CLSID (InprocServer32 Class and CodeBase, as regasm writes them)
                            using (var inproc = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(@"CLSID\{96F3DEDA-CD1E-48BA-A97C-6205CD6465D7}\InprocServer32"))
                                pixelType = System.Reflection.Assembly.LoadFrom((string)inproc.GetValue("CodeBase")).GetType((string)inproc.GetValue("Class"), true);
                        // Activation throws if the class is not registered or its server cannot
                        // start, which sends control to the retry block.
                        PIXEL_CONNNETION = (IPixelPTE)Activator.CreateInstance(pixelType);
                        // A successful connection resets the counter, so a later reconnect gets
                        // its full set of retries.
                        CONNECT_FAIL_COUNT = 0;
                    }
                    catch (Exception)
                    {
                        if(CONNECT_FAIL_COUNT < 5 /* Try a few times to connect using fallback COM method */)
                        {
                            CONNECT_FAIL_COUNT++;
                            Thread.Sleep(100);
                            continue; 
                        }
                    }
                    // Reached after a success, or once the fifth retry has failed.
                    break;
                }
            }   

            // Can still be null here if every attempt failed. Callers check for null before use.
            return PIXEL_CONNNETION;
        }

        /// <summary>
        /// Initialize
        /// </summary>
        private void Initialize()
        {
            // Does nothing until a connection exists and the shared list is present. In that case
            // _isInitialized stays false and the next caller tries again.
            if (PIXEL_CONNNETION != null && POS_JalsaLixPOS_Utils.PAY_METHODS != null)
            {
                // If the shared list already holds entries, for example loaded through another
                // instance, loading is skipped and _isInitialized is left unchanged.
                if (POS_JalsaLixPOS_Utils.PAY_METHODS.Count == 0)
                {
                    // PreloadPaymentMethods has its own loop for empty replies. This outer loop
                    // retries only when it throws, for at most five attempts with no delay between
                    // them.
                    int methodLoadRetries = 0;
                    while (true)
                    {
                        try {
                            PreloadPaymentMethods();
                        }
                        catch(Exception ex) // We need these mapped before processing the request as we will need the payment type number for ceratin functions
                        {
                            if (_TablePayLog >= 1)
                            {
                                this.RaiseAnnounceLogging(LogType.CommLog, $"Exception getting Payment Methods ({methodLoadRetries} retries) => {ex.ToString()}");
                            }

                            methodLoadRetries++;

                            if (methodLoadRetries < 5)
                            {
                                continue;
                            }
                        }

                        break;
                    }
                    // Initialization counts as done only when at least one pay method is present.
                    // Otherwise later calls to ProcessRequest or ConvertPayMethod try again.
                    _isInitialized = POS_JalsaLixPOS_Utils.PAY_METHODS.Count > 0;
                }
            }

        }

        /// <summary>
        /// Preload meta data (employees, payment methods and so forth depending on POS functions)
        /// </summary>
        internal void PreloadPaymentMethods()
        {
            // Asks the POS for its pay methods and replaces the shared list with the result. It
            // retries up to five times while the reply parses but lists no methods. A missing
            // connection or a blank reply returns at once without the failure log, and parse or
            // COM exceptions go up to Initialize's retry loop.
            if (_TablePayLog >= 1)
            {
                this.RaiseAnnounceLogging(LogType.CommLog, $"Loading payment methods");
            }
            
            int loadRetries = 0;
            
            do
            {
                POS_JalsaLixPOS tempPOS = new POS_JalsaLixPOS(_TablePayLog);
                
                // Reads the static field directly instead of calling GetPOSConnection, so this
                // method never creates a connection itself.
                IPixelPTE pos = POS_JalsaLixPOS.PIXEL_CONNNETION;

                if (pos == null)
                {
                    return;
                }

                // The request is a fixed constant, so each retry sends exactly the same XML.
                string x = pos.ProcessRequest(_request_PayMethods);
                
                if (String.IsNullOrWhiteSpace(x))
                {
                    return;
                }

                PixelResponse posResp = new PixelResponse(x);
                if (posResp.PayMethods.Count > 0)
                {
                    // Locking the list itself makes Clear plus AddRange one step for any other
                    // code that locks the same object. Readers that do not lock can still see the
                    // list mid-update.
                    lock (POS_JalsaLixPOS_Utils.PAY_METHODS)
                    {
                        POS_JalsaLixPOS_Utils.PAY_METHODS.Clear();
                        POS_JalsaLixPOS_Utils.PAY_METHODS.AddRange(posResp.PayMethods);
                        if (_TablePayLog >= 1)
                        {
                            this.RaiseAnnounceLogging(LogType.CommLog, $"Loaded {POS_JalsaLixPOS_Utils.PAY_METHODS.Count} payment methods");
                        }

                        foreach (PayMethod paymethod in POS_JalsaLixPOS_Utils.PAY_METHODS)
                        {
                            if (_TablePayLog >= 1)
                            {
                                this.RaiseAnnounceLogging(LogType.CommLog, $"Pay Method {paymethod.Descript}, method number {paymethod.MethodIndex}");
                            }
                        }

                        // Returns after the first reply that contains methods, so the failure
                        // message below is skipped.
                        return;
                    }
                }
                // Retries follow one another immediately, without sleeping.
                loadRetries++;
            } while (loadRetries < 5);

            // Written whatever the logging level, but only after five parsed replies that
            // contained no methods.
            this.RaiseAnnounceLogging(LogType.CommLog, $"Failed to load Payment Methods after 5 retries");

        }

        /// <summary>
        /// Parse response
        /// </summary>
        /// <param name="request"></param>
        /// <param name="posResponseData"></param>
        /// <returns></returns>
        protected override POSResponse ParseResponse(POSRequest request, object posResponseData)
        {
            // Turns the POS XML reply into a POSResponse. A non-zero ErrorNum is mapped to a
            // shared ResultCodes value. Otherwise each open transaction is filtered by server,
            // check and table, then grouped into tables. An exception outside the per-check filter
            // ends with ERROR_UNSPECIFIED on whatever was built so far. Tip-only payments are
            // always reported as unsupported.
            POSResponse response = new POSResponse() { SupportsTipOnlyPayments = false };

            try
            {
                PixelResponse pixelResponse = new PixelResponse((string)posResponseData);

                try
                {
                    // A second, separate parse used only for logging. Items nodes are removed from
                    // each transaction so line items stay out of the log, and pixelResponse, which
                    // builds the result, is not affected.
                    XmlDocument posResponse = new XmlDocument()
                    {
                        InnerXml = (string)posResponseData
                    };

                    if(posResponse["Response"] != null && posResponse["Response"]["Transactions"] != null)
                    {
                        foreach(XmlNode transaction in posResponse["Response"]["Transactions"])
                        {
                            if (transaction["Items"] != null)
                            {
                                transaction.RemoveChild(transaction["Items"]);
                            }
                        }
                        if (_TablePayLog >= 1)
                        {
                            this.RaiseAnnounceLogging(LogType.CommLog, $"Native Response (ITEM data removed) => {posResponse.InnerXml}");
                        }
                    }

                    else
                    {
                        if (_TablePayLog >= 1)
                        {
                            this.RaiseAnnounceLogging(LogType.CommLog, $"Native Response => {(string)posResponseData}");
                        }
                    }
                }
                catch (Exception )
                {
                    // Logged whatever the logging level. A reply the logging parse rejects still
                    // goes on to error mapping through pixelResponse.
                    this.RaiseAnnounceLogging(LogType.CommLog, $"Native Response (PARSING FAIL BACK) => {(string)posResponseData}");
                }

                

                //Handle error code(s)
                //PixelPOS error codes are numeric
                response.NativeErrorCode = pixelResponse.ErrorNum.ToString();
                // A non-zero ErrorNum produces only an error code and message. No tables or checks
                // are built in that case.
                if (pixelResponse.ErrorNum != 0 /* this means no error occured */)
                {
                    switch (pixelResponse.ErrorNum)
                    {
                        case 2: //employee number not found
                        case 3: //employee number is closed in out status
                        case 4: //employee name not found
                            response.ErrorCode = ResultCodes.ERROR_SERVERNOTFOUND;
                            break;

                        case 5: //Payment method not found
                        case 11: //There are no tables with checks for this employee
                            response.ErrorCode = ResultCodes.ERROR_UNKNOWNPAYMENTMETHOD;
                            break;

                        case 7: //Unable to select check
                            response.ErrorCode = ResultCodes.ERROR_CHECKNOTASSIGNEDTOSERVER;
                            break;

                        case 13: //Unable to select table
                        case 16: //Unable to select transaction
                            {
                                // The code chosen depends on what the request named. A check
                                // number gives CHECKNOTFOUND; otherwise a table gives
                                // NOCHECKSFORTABLE; otherwise NOTABLESFORSERVER. Blank and "0"
                                // count as not named, so Check "0" with Table "12" gives
                                // ERROR_NOCHECKSFORTABLE. The payment path reads the first two
                                // results as a locked check.
                                if (!String.IsNullOrWhiteSpace(request.Check) && request.Check != "0")
                                {
                                    response.ErrorCode = ResultCodes.ERROR_CHECKNOTFOUND;
                                }
                                else if (!String.IsNullOrWhiteSpace(request.Table) && request.Table != "0")
                                {
                                    response.ErrorCode = ResultCodes.ERROR_NOCHECKSFORTABLE;
                                } else
                                {
                                    response.ErrorCode = ResultCodes.ERROR_NOTABLESFORSERVER;
                                }
                                break;
                            }

                        case 15: //Table, transaction is already opened
                            response.ErrorCode = ResultCodes.ERROR_TABLEINUSE;
                            break;

                        case 14: //Transaction is closed
                            response.ErrorCode = ResultCodes.ERROR_CHECKSETTLED;
                            break;

                        default:
                            response.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
                            break;
                    }
                    // The POS's own message text is passed through unchanged, next to the mapped
                    // code.
                    response.ErrorMessage = pixelResponse.Message;
                }
                else if (pixelResponse.Transactions.Count > 0)
                {
                    // The dictionary is new on every call, so ContainsKey is false here and the
                    // lookup runs whenever _request.Server is set.
                    Dictionary<string, Employee> mappedServerEmployees = new Dictionary<string, Employee>();
                    Employee server = null;
                    if (_request.Server != null && !mappedServerEmployees.ContainsKey(_request.Server))
                    {
                        // Uses the stored _request rather than the request parameter. During a
                        // payment's nested query this is the query, which has no Server, so no
                        // lookup happens.
                        server = GetEmployeeByServerNumber(_request.Server);
                        if (server != null)
                        {
                            mappedServerEmployees.Add(_request.Server, server);
                        }
                    }
                    
                    if (server != null)
                    {
                        if (_TablePayLog >= 1)
                        {
                            this.RaiseAnnounceLogging(LogType.CommLog, $"Including checks for employee {server.EmpNum}");
                        }
                    } else
                    {
                        if (_TablePayLog >= 1)
                        {
                            this.RaiseAnnounceLogging(LogType.CommLog, $"Including checks for server {_request.Server}");
                        }
                    }

                    // Filters one POS transaction and adds it to the response as a check. It is
                    // called in parallel; an exception inside is logged, and only that transaction
                    // is dropped.
                    Action<Transaction> includeCheck = new Action<Transaction>((nativeCheck) =>
                    {
                        try
                        {

                            // Server "999", or a blank server, includes every check. Any other
                            // server keeps only checks started by the resolved employee. If that
                            // employee was not resolved, server is null, the comparison throws,
                            // and the catch below logs it and drops the check.
                            if(_request.Server != "999" && !String.IsNullOrWhiteSpace(_request.Server) && !nativeCheck.WhoStartedNum.Equals(server.EmpNum))
                            {
                                if (_TablePayLog >= 1)
                                {
                                    this.RaiseAnnounceLogging(LogType.CommLog, $"Excluding check {nativeCheck.TransNumber} (owned by {nativeCheck.WhoStartedNum})");
                                }
                                return;
                            }
                            if (_TablePayLog >= 1)
                            {
                                this.RaiseAnnounceLogging(LogType.CommLog, $"Including check {nativeCheck.TransNumber}{(_request.Server == "999" ? " (ADMIN REQ)" : "")}");
                            }
                            // A named check or table narrows the result further. Blank or "0"
                            // means no filter, matching the error mapping above.
                            if (!String.IsNullOrWhiteSpace(request.Check) && request.Check != "0")
                            {
                                if (nativeCheck.TransNumber.ToString() != request.Check)
                                {
                                    return;
                                }
                            }

                            if (!String.IsNullOrWhiteSpace(request.Table) && request.Table != "0")
                            {
                                if (nativeCheck.TableNumber.ToString() != request.Table)
                                {
                                    return;
                                }
                            }

                            POSTable table;
                            // Tables is shared by the parallel workers. Find-or-add runs under its
                            // lock so two checks on the same table number never create two
                            // entries.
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
                            // Every included check writes this field in no particular order. With
                            // checks on several tables it holds whichever table was written last.
                            response.TableNumber = nativeCheck.TableNumber.ToString();

                            // Dollar amounts become integer cents through decimal. For example,
                            // AmountDue 12.34 gives 1234. Convert.ToInt32 rounds halves to even,
                            // so 12.345 gives 1234.
                            POSCheck check = new POSCheck()
                            {
                                employee = nativeCheck.WhoStartedNum.ToString(),
                                server = _request.Server?.ToString(),
                                amount = Convert.ToInt32(Convert.ToDecimal(nativeCheck.AmountDue) * 100),
                                number = nativeCheck.TransNumber.ToString(),
                                revenueCenter = nativeCheck.RevenueCenter,
                                tableLabel = nativeCheck.TableLabel,
                                tableNumber = nativeCheck.TableNumber.ToString(),
                                taxAmount = Convert.ToInt32(Convert.ToDecimal(nativeCheck.Tax1 + nativeCheck.Tax2 + nativeCheck.Tax3 + nativeCheck.Tax4 + nativeCheck.Tax5) * 100)
                            };

                            // Looked up once per check, but after the first successful call the
                            // employee comes from the static cache rather than the POS.
                            Employee by = GetEmployeeByServerNumber(_request.Server);
                            if(by != null)
                            {
                                check.employeeId = by.EmpNum.ToString();
                                check.employeeName = by.PosName;
                            }
                            
                            // tipAmount is the part of the gratuity still owed. Gratuity 5.00 with
                            // 2.00 already tipped gives 300 cents. When tips already cover the
                            // gratuity, tipAmount keeps its default value.
                            int gratuityAmt = Convert.ToInt32(Convert.ToDecimal(nativeCheck.GratuityAmount) * 100);
                            int tipTotal = Convert.ToInt32(Convert.ToDecimal(nativeCheck.TotalTip) * 100);

                            if (gratuityAmt > tipTotal)
                            {
                                check.tipAmount = gratuityAmt - tipTotal;
                            }

                            check.tipMandatory = nativeCheck.EnforcedGrat;

                            // From PFA version 5.700 on, an enforced gratuity is subtracted from
                            // the check amount. For example, 5000 with tipAmount 750 becomes 4250,
                            // while version 5.699 or 4.x keeps 5000.
                            if ((request.PFAMajorVer > 5 || (request.PFAMajorVer == 5 && request.PFAMinorVer >= 700)) && check.tipMandatory == true)
                            {
                                check.amount = check.amount - check.tipAmount;
                            }

                            // Several workers can add checks to the same table at once, so each
                            // table's check list is locked while adding.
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
                            this.RaiseAnnounceLogging(LogType.CommLog, $"Exception adding checks => {ex.ToString()}");
                        }
                    });

                    // Returns only after every transaction has been processed. Table and check
                    // order follow thread scheduling rather than the order in the POS reply.
                    Parallel.ForEach(pixelResponse.Transactions, t => includeCheck(t));
               }
            }
            catch (Exception ex)
            {
                this.RaiseAnnounceLogging(LogType.CommLog, $"Exception creating POS response => {ex.ToString()}");
                // Any parsing failure outside the per-check filter ends here, keeping tables added
                // before the exception.
                response.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
            }

            if (_TablePayLog >= 1)
            {
                this.RaiseAnnounceLogging(LogType.CommLog, $"POS Response => {response.XML}");
            }
            return response;
        }

        /// <summary>
        /// Convert request to native POS request
        /// </summary>
        /// <param name="request"></param>
        /// <returns></returns>
        protected override object POSRequestToNativeFormat(POSRequest request)
        {
            // Builds the XML for a request. Check and table lookups and Query become an
            // open-transactions request filtered by server and table. A payment becomes an
            // apply-payment request, built after re-querying the check. Any other code produces
            // just a TypeOfRequest of -1. A locked check is signalled by throwing
            // DataMisalignedException, which SendRequestToPOS turns into ERROR_CHECKLOCKED.
            PixelRequest posRequest = new PixelRequest();

            switch (request.TransactionCode)
            {

                case POSRequest.TransactionCodes.ChecksByCheckNo:
                case POSRequest.TransactionCodes.ChecksByServerNo:
                case POSRequest.TransactionCodes.ChecksByTable:
                case POSRequest.TransactionCodes.TablesByCashier:
                {
                    posRequest.TypeOfRequest = PixelRequest.RequestTypes.OpenTransactions;
                    posRequest.ServerNumber = request.Server;
                    posRequest.TableNumber = request.Table;
                    break;
                }
                case POSRequest.TransactionCodes.PostPaymentToPOS:
                {
                    if (_TablePayLog >= 1)
                    {
                        this.RaiseAnnounceLogging(LogType.CommLog, "Recalling original check");
                    }

                    //Check for locked
                    POSResponse queryResponse = null;
                    try
                    {
                        // The nested query goes through the whole ProcessRequest pipeline and
                        // replaces _request. Because it carries no Server, ParseResponse keeps the
                        // checks of every owner.
                        queryResponse = this.ProcessRequest(new POSRequest()
                        {
                            TransactionCode = POSRequest.TransactionCodes.Query,
                            Table = request.Table, 
                            Check = request.Check
                        });
                    } catch(Exception ex)
                    {
                        this.RaiseAnnounceLogging(LogType.CommLog, $"Recalling original check failed, is it open on the POS?  Was it manually closed?  Attempting to post anyways... ({ex.Message})" );
                    }
                    // Puts the payment request back after the nested query replaced it, since the
                    // server lookups below read _request.
                    _request = request;

                    if(queryResponse != null)
                    {
                        // A query that finds no matching check is treated as the check being held
                        // open on the POS, and the payment is not sent.
                        if (queryResponse.ErrorCode == ResultCodes.ERROR_NOCHECKSFORTABLE ||
                               queryResponse.ErrorCode == ResultCodes.ERROR_CHECKNOTFOUND)
                        {
                            if (_TablePayLog >= 1)
                            {
                                this.RaiseAnnounceLogging(LogType.CommLog, $"Cannot post payment (LOCKED), close on POS, recall and re-post");
                            }
                            throw new DataMisalignedException("Check is locked");                      
                        }
                    }

                    double amtDue = 0;
                    double gratDue = 0;

                    try
                    {
                        // Takes the first check of the first table. If the query returned nothing
                        // the result is null and becomes 0. If it returned no tables the index
                        // throws, is logged, and the value stays 0.
                        amtDue = Convert.ToDouble(queryResponse?.Tables[0].checks[0].amount) / 100;
                    }
                    catch (Exception ex)
                    {
                        this.RaiseAnnounceLogging(LogType.CommLog, $"Exception parsing original amount due ({ex.Message})");
                    }

                    try
                    {
                        gratDue = Convert.ToDouble(queryResponse?.Tables[0].checks[0].tipAmount) / 100;
                    }
                    catch (Exception ex)
                    {
                        this.RaiseAnnounceLogging(LogType.CommLog, $"Exception included gratuity ({ex.Message})");
                    }

                    ZenbeVia.ProcessorResponseParam payment = request.PaymentResponse;
                    double amount = 0;
                    double tip = 0;
                    double surcharge = 0;
                    double cashback = 0;
                    // TryParse yields 0 for a missing or non-numeric field instead of throwing.
                    double.TryParse(request.PaymentResponse.ApprovedAmount, out amount);
                    double.TryParse(request.PaymentResponse.Tip, out tip);
                    double.TryParse(request.PaymentResponse.Surcharge, out surcharge);
                    double.TryParse(request.PaymentResponse.CashBack, out cashback);

                    //Normalize, since we send cents only, decimals not supported
                    if (amount != 0)
                    {
                        // Values arrive in cents. For example, "1250" becomes 12.5, which
                        // PixelRequest later writes as 12.50.
                        amount = amount / 100;
                    }
                    if (tip != 0)
                    {
                        tip = tip / 100;
                    }

                    try
                    {
                        // The POS employee number for the requesting server, used only in the
                        // mismatch warning.
                        String osEmpNumber = GetEmployeeByServerNumber(_request.Server)?.EmpNum.ToString();
                        // The owner from the re-queried check takes priority. The server's
                        // employee number is used only when the query returned no check.
                        String ownerOfCheck = queryResponse?.Tables.FirstOrDefault()?.checks.FirstOrDefault()?.employee ?? osEmpNumber;
                        if (String.IsNullOrWhiteSpace(osEmpNumber))
                        {
                            osEmpNumber = $"<employee not found for server {_request.Server}>";
                        }
                        // This only logs a warning. The payment is still posted under
                        // ownerOfCheck.
                        if (!String.Equals(request.Server, ownerOfCheck))
                        {

                            if (_TablePayLog >= 1)
                            {
                                this.RaiseAnnounceLogging(LogType.CommLog, $"WARNING => SERVER EMPLOYEE # {osEmpNumber} DOES NOT MATCH CHECK OWNER {ownerOfCheck}.  CHECK WILL BE CLOSED AS OWNER.");
                            }
                        }

                        try
                        {
                            posRequest.TypeOfRequest = PixelRequest.RequestTypes.ApplyPayment;
                        }
                        catch
                        {
                            Exceptions.Add(new Exception("Failed to set TypeOfRequest:" + PixelRequest.RequestTypes.ApplyPayment.ToString()));
                        }

                        try
                        {
                            // Becomes WaiterNumber in the XML. Because EmployeeNum is never set on
                            // this path, it is also written as EmployeeNum.
                            posRequest.ServerNumber = ownerOfCheck;
                        }
                        catch
                        {
                            Exceptions.Add(new Exception("Failed to set ServerNumber:" + request.Server + ", " +ownerOfCheck));
                        }

                        try
                        {
                            posRequest.Amount = amount;
                        }
                        catch
                        {
                            Exceptions.Add(new Exception("Failed to set Amount:" + payment.ApprovedAmount));
                        }

                        try
                        {
                            posRequest.AuthCode = payment.AuthCode;
                        }
                        catch
                        {
                            Exceptions.Add(new Exception("Failed to set AuthCode:" + payment.AuthCode));
                        }

                        //Workaround for cash, cash payments need to include the tip in the amount
                        try
                        {
                            // Cash sends amount plus tip as one figure and leaves Tip at 0. For
                            // example, 20.00 with a 3.00 tip posts Amount 23.00. Any other card
                            // type sends them separately. The match on "CASH" is case-sensitive.
                            if (!String.Equals(payment.CardTypePT, "CASH"))
                            {
                                posRequest.Tip = tip;
                            }
                            else
                            {
                                amount = amount + tip;
                                posRequest.Amount = amount;
                            }
                        }
                        catch
                        {
                            Exceptions.Add(new Exception("Failed to set Tip:" + payment.Tip));
                        }

                        try
                        {
                            posRequest.TransNum = request.Check;
                        }
                        catch
                        {
                            Exceptions.Add(new Exception("Failed to set TransNum:" + payment.InvoiceNo));
                        }

                        try
                        {
                            // When no pay method matches, this can return the card type name
                            // itself.
                            posRequest.MethodNum = ConvertPayMethod(payment.CardType);
                        }
                        catch
                        {
                            Exceptions.Add(new Exception("Failed to set MethodNum:" + payment.CardType));
                        }

                        try
                        {
                            posRequest.RevenueCenter = request.RevenueCenter;
                        }
                        catch
                        {
                            Exceptions.Add(new Exception("Failed to set RevenueCenter:" + payment.InvoiceNo));
                        }
                    }
                    catch (Exception ex)
                    {
                        // Failures are recorded but not rethrown, so a partly filled request is
                        // still serialized and sent.
                        Exceptions.Add(ex);
                    }
                    }
                    break;

                case POSRequest.TransactionCodes.Query:
                    {
                    posRequest.TypeOfRequest = PixelRequest.RequestTypes.OpenTransactions;
                    posRequest.ServerNumber = request.Server;
                    posRequest.TableNumber = request.Table;
                    break;
                    }
                default:
                    break;
            }

            if (_TablePayLog >= 1)
            {
                this.RaiseAnnounceLogging(LogType.CommLog, $"Native Request => {posRequest.Xml}");
            }
            // Reading Xml serializes the current field values each time.
            return posRequest.Xml;
        }

        /// <summary>
        /// Send request to POS
        /// </summary>
        /// <param name="request"></param>
        /// <returns></returns>
        protected override POSResponse SendRequestToPOS(POSRequest request)
        {
            // Checks the POS is reachable, converts the request, sends it with one reconnect
            // retry, then parses the reply. Failures come back as POSResponse values rather than
            // exceptions: I/O and socket errors give ERROR_COMMUNICATION, and everything else
            // gives ERROR_UNSPECIFIED.
            try
            {
                if (GetPOSConnection() == null)
                {
                    Exceptions.Add(new Exception("JalsaLixPOS is not running"));
                    return new POSResponse()
                    {
                        ErrorCode = ResultCodes.ERROR_COMMUNICATION,
                        ErrorMessage = "Unable to communicate with POS"
                    };
                }

                if (_TablePayLog >= 1)
                {
                    this.RaiseAnnounceLogging(LogType.CommLog, $"POS Request => {request.XML}");
                }

                // Cleared first so that a conversion which throws does not leave the previous
                // request's XML behind.
                NativeRequest = String.Empty;
                try
                {
                    this.NativeRequest = (string)POSRequestToNativeFormat(request);
                }
                catch (DataMisalignedException) // Locked check!!!
                {
                    return new POSResponse()
                    {
                        ErrorCode = ResultCodes.ERROR_CHECKLOCKED,
                        ErrorMessage = "Check LOCKED.  Exit check on POS, recall, then complete."
                    };
                }

                int retry = 0;

                while (true)
                {
                    try
                    {
                        // Uses the static field directly. After a failure the connection is closed
                        // and rebuilt once, 500 ms later.
                        this.NativeResponse = POS_JalsaLixPOS.PIXEL_CONNNETION.ProcessRequest(NativeRequest);
                        break;
                    }
                    catch (Exception ex)
                    {
                        Exceptions.Add(ex);

                        //Retry connection - try closing COM and reconnecting
                        POS_JalsaLixPOS.CloseCOMConnection();

                        // At most two sends in total. A second failure is rethrown to the outer
                        // handlers.
                        if (retry < 1)
                        {
                            retry++;
                            Thread.Sleep(500);
                            // If reconnecting fails, the field stays null. The repeated send then
                            // throws, and that second failure is rethrown.
                            if (GetPOSConnection() == null)
                            {
                                Exceptions.Add(new Exception("JalsaLixPOS is not running"));
                            }
                            continue;
                        }

                        throw;
                    }
                }

                return this.ParseResponse(request, this.NativeResponse);
            }
            catch (IOException ioex)
            {
                Exceptions.Add(ioex);
                return new POSResponse()
                {
                    ErrorCode = ResultCodes.ERROR_COMMUNICATION,
                    ErrorMessage = "Unable to communicate with POS"
                };
            }
            catch (SocketException sex)
            {
                Exceptions.Add(sex);
                return new POSResponse()
                {
                    ErrorCode = ResultCodes.ERROR_COMMUNICATION,
                    ErrorMessage = "Unable to communicate with POS"
                };
            }
            catch (Exception ex)
            {
                Exceptions.Add(ex);
                return new POSResponse()
                {
                    ErrorCode = ResultCodes.ERROR_UNSPECIFIED,
                    ErrorMessage = "Unknown error encountered"
                };
            }
        }

        /// <summary>
        /// Verify server certificate
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="certificate"></param>
        /// <param name="chain"></param>
        /// <param name="sslPolicyErrors"></param>
        /// <returns></returns>
        private static bool VerifyServerCertificate(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            // Accepts a certificate only when the TLS handshake reported no policy errors at all.
            return sslPolicyErrors == SslPolicyErrors.None;
        }
    }
}
