// Stand-in for the central PayLinq web service that the payment service (033) reaches through
// ChannelFactory<IPayLinqChannel> over BasicHttpBinding (SOAP 1.1, contract namespace
// http://tempuri.org/, actions http://tempuri.org/IPayLinq/<Operation>).
// It answers IsAlive with true and refuses every licence request: no licence date
// (GetLicenseExpiration is nil), no terminal licences left (GetClientLocationTerminalLicensesRemaining
// is 0), IsLicenseExpirationDateValid / AuthorizeInstallation / GetInstallationIsActive are false, and
// the other operations (GetLicenceInfo, ValidateCustomer, GetLocationLicense, updates, ...) are
// refused with a SOAP fault. Decline rule: every licence request is refused.
// It also stands in for the update service that the updater (034) reaches as ITeldaRa (the same
// contract) at /Renvolia/TeldaRa.svc/UpdDwnLoad on the same port. Those calls are answered from the
// stand-in's own data (TeldaRa.xml beside it: clients, installations, locations, central terminal
// records, the software version on offer) and from what installations post: installation profile
// (the client name on record), restrictions, last-connect date (accepted when the installation's
// date is the one on record, or none is on record yet; otherwise nil), terminal updates and posted
// terminal configuration, year-to-date totals, client locations, the update package name (offered
// when the installed version is lower) and the update archive, a zip built on request holding the
// Windows installer package renvolia.msi (a placeholder: no Windows installer exists here).
// Unknown clients or installations get an empty answer, false or a fault.
// Usage: mono paylinqws.exe [port] [path] [data]   (defaults 3333, /Gateway/PayLinq.svc/UpdDwnLoad, TeldaRa.xml)
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml.Linq;
using System.Collections.Generic;
using System.IO.Compression;

namespace PayLinqWebServiceStandIn
{
    /// <summary>
    /// Runs an HttpListener accept loop on a background thread and hands each request to the thread
    /// pool. There, Answer reads the SOAP body and takes the operation name from the first element
    /// inside Body, or from the last segment of SOAPAction when the body cannot be parsed. A
    /// request to any path other than the central or update path gets a 404. The fixed licence
    /// answers from Reply are tried first; UpdateReply reads and changes the XML loaded at
    /// construction only when Reply gives null, and a null from both becomes a SOAP fault with
    /// status 500, which the log records as "refused". Every read or change of Data happens under a
    /// lock on Data itself, while Log, Totals and UpdateReports are concurrent collections that
    /// tests can read at any time. Data is never written back to its file, so what installations
    /// post lasts only as long as the process. Start must be called before any request is served,
    /// and Dispose stops and closes the listener, ignoring any error this raises.
    /// </summary>
    public class Server : IDisposable
    {
        static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
        static readonly XNamespace Contract = "http://tempuri.org/";
        static readonly XNamespace Xsi = "http://www.w3.org/2001/XMLSchema-instance";

        readonly HttpListener listener = new HttpListener();
        public string Path { get; private set; }
        /// <summary>The operations asked for, in order, with the answer given (answered/refused).</summary>
        public readonly System.Collections.Concurrent.ConcurrentQueue<string> Log = new System.Collections.Concurrent.ConcurrentQueue<string>();
        public int Port { get; private set; }

        /// <summary>The update service's path (034 PayLUpdater), served beside the central service's.</summary>
        public const string UpdatePath = "/Renvolia/TeldaRa.svc/UpdDwnLoad";
        /// <summary>The stand-in's own data (TeldaRa.xml), changed by what installations post.</summary>
        public readonly XElement Data;
        /// <summary>Posted year-to-date totals ("client/location/installation/year" -> net sales) and update reports.</summary>
        public readonly System.Collections.Concurrent.ConcurrentDictionary<string, long> Totals = new System.Collections.Concurrent.ConcurrentDictionary<string, long>();
        public readonly System.Collections.Concurrent.ConcurrentQueue<string> UpdateReports = new System.Collections.Concurrent.ConcurrentQueue<string>();

        public Server(int port, string path = "/Gateway/PayLinq.svc/UpdDwnLoad", string dataFile = null)
        {
            Port = port;
            Path = path;
            listener.Prefixes.Add("http://*:" + port + "/");
            Data = XElement.Load(dataFile ?? System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TeldaRa.xml"));
        }

        public void Start()
        {
            listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        void Serve()
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try { context = listener.GetContext(); }
                catch (Exception) { return; }
                ThreadPool.QueueUserWorkItem(_ => Answer(context));
            }
        }

        /// <summary>The operation is the element inside the SOAP body (or the last part of SOAPAction).</summary>
        public static string Operation(string soapAction, string body)
        {
            try
            {
                XElement first = XDocument.Parse(body).Root.Element(Soap + "Body").Elements().First();
                return first.Name.LocalName;
            }
            catch (Exception)
            {
                return (soapAction ?? string.Empty).Trim('"').Split('/').Last();
            }
        }

        /// <summary>The reply body of an operation: a result, or null for a refusal (SOAP fault).</summary>
        public static XElement Reply(string operation)
        {
            switch (operation)
            {
                case "IsAlive":
                    return Result(operation, "true");
                case "GetLicenseExpiration":
                    return new XElement(Contract + (operation + "Response"),
                        new XElement(Contract + (operation + "Result"), new XAttribute(XNamespace.Xmlns + "i", Xsi), new XAttribute(Xsi + "nil", "true")));
                case "GetClientLocationTerminalLicensesRemaining":
                    return Result(operation, "0");
                case "IsLicenseExpirationDateValid":
                case "AuthorizeInstallation":
                case "GetInstallationIsActive":
                case "PostLocationLicense":
                    return Result(operation, "false");
                default:
                    return null;
            }
        }

        static XElement Result(string operation, string value)
        {
            return new XElement(Contract + (operation + "Response"), new XElement(Contract + (operation + "Result"), value));
        }

        void Answer(HttpListenerContext context)
        {
            string body;
            using (StreamReader reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
            {
                body = reader.ReadToEnd();
            }
            string operation = Operation(context.Request.Headers["SOAPAction"], body);
            XElement content;
            bool update = context.Request.Url.AbsolutePath.Equals(UpdatePath, StringComparison.OrdinalIgnoreCase);
            if (!update && !context.Request.Url.AbsolutePath.Equals(Path, StringComparison.OrdinalIgnoreCase))
            {
                context.Response.StatusCode = 404;
                context.Response.Close();
                return;
            }
            lock (Data)
            {
                content = Reply(operation) ?? UpdateReply(operation, Arguments(body));
            }
            if (content == null)
            {
                context.Response.StatusCode = 500;
                content = new XElement(Soap + "Fault",
                    new XElement("faultcode", "s:Client"),
                    new XElement("faultstring", new XAttribute(XNamespace.Xml + "lang", "en-US"), operation + " refused: this installation holds no licence"));
            }
            string outcome = operation + " -> " + (context.Response.StatusCode == 500 ? "refused" : "answered");
            Log.Enqueue(outcome);
            Console.WriteLine("{0:HH:mm:ss} {1}", DateTime.Now, outcome);
            XDocument reply = new XDocument(new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "s", Soap), new XElement(Soap + "Body", content)));
            byte[] bytes = Encoding.UTF8.GetBytes(reply.ToString(SaveOptions.DisableFormatting));
            context.Response.ContentType = "text/xml; charset=utf-8";
            context.Response.ContentLength64 = bytes.Length;
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.Close();
        }

        static Dictionary<string, string> Arguments(string body)
        {
            Dictionary<string, string> args = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            try
            {
                foreach (XElement a in XDocument.Parse(body).Root.Element(Soap + "Body").Elements().First().Elements()) args[a.Name.LocalName] = a.Value;
            }
            catch (Exception) { }
            return args;
        }

        static string Arg(Dictionary<string, string> args, string name)
        {
            string v;
            return args.TryGetValue(name, out v) ? v : string.Empty;
        }

        XElement Client(string id)
        {
            return Data.Elements("Client").FirstOrDefault(c => (string)c.Attribute("Id") == id);
        }

        XElement Installation(string clientId, string installationId)
        {
            XElement client = Client(clientId);
            return client == null ? null : client.Elements("Installation").FirstOrDefault(i => (string)i.Attribute("Id") == installationId);
        }

        /// <summary>The update service's calls (the installation, terminal, location, totals and update calls), from the data.</summary>
        XElement UpdateReply(string operation, Dictionary<string, string> args)
        {
            XElement client = Client(Arg(args, "clientId"));
            switch (operation)
            {
                case "InstallationEODMaintenance":
                    {
                        XElement profile = XElement.Parse(Arg(args, "clientProfile"));
                        client = Client((string)profile.Element("CLIENTID"));
                        if (client == null) return null;
                        profile.SetElementValue("CLIENTNAME", (string)client.Attribute("Name"));
                        client.SetElementValue("Profile", profile.ToString(SaveOptions.DisableFormatting));
                        return Result(operation, profile.ToString(SaveOptions.DisableFormatting));
                    }
                case "GetInstallationRestrictions":
                    return Result(operation, client == null ? string.Empty : (string)client.Attribute("Restrictions") ?? string.Empty);
                case "ValidateLastConnectDate":
                    {
                        XElement installation = Installation(Arg(args, "clientId"), Arg(args, "installationId"));
                        if (installation == null) return Nil(operation);
                        string onRecord = (string)installation.Attribute("LastConnectDate") ?? string.Empty;
                        string posted = Arg(args, "clientHasLastConnectDate") == "true"
                            ? new DateTime(int.Parse(Arg(args, "year")), int.Parse(Arg(args, "month")), int.Parse(Arg(args, "day")), int.Parse(Arg(args, "hour")), int.Parse(Arg(args, "minute")), int.Parse(Arg(args, "second"))).ToString("s")
                            : string.Empty;
                        if (onRecord.Length > 0 && onRecord != posted) return Nil(operation);
                        DateTime now = DateTime.Now;
                        now = now.AddTicks(-(now.Ticks % TimeSpan.TicksPerSecond));
                        installation.SetAttributeValue("LastConnectDate", now.ToString("s"));
                        XNamespace arrays = "http://schemas.microsoft.com/2003/10/Serialization/Arrays";
                        return new XElement(Contract + (operation + "Response"), new XElement(Contract + (operation + "Result"), new XAttribute(XNamespace.Xmlns + "a", arrays),
                            new[] { now.Year, now.Month, now.Day, now.Hour, now.Minute, now.Second }.Select(n => new XElement(arrays + "int", n))));
                    }
                case "GetClientInstallationTerminalUpdates":
                    {
                        XElement installation = Installation(Arg(args, "clientId"), Arg(args, "installationId"));
                        if (installation == null) return Result(operation, string.Empty);
                        XElement terminals = new XElement("Terminals", installation.Attribute("ConfigurationLevelOverride"),
                            installation.Elements("Terminal").Select(t => new XElement("Terminal", t.Attribute("TerminalId"), t.Attribute("IsDeleted"))));
                        return Result(operation, terminals.ToString(SaveOptions.DisableFormatting));
                    }
                case "PostTerminalConfiguration":
                    {
                        XElement posted = XElement.Parse(Arg(args, "terminalConfigurationXml"));
                        XElement installation = Installation((string)posted.Attribute("ClientId"), (string)posted.Attribute("InstallationId"));
                        if (installation == null) return Result(operation, "false");
                        foreach (XElement t in posted.Elements("Terminal"))
                        {
                            if (!installation.Elements("Terminal").Any(c => (string)c.Attribute("TerminalId") == (string)t.Attribute("TerminalId")))
                                installation.Add(new XElement("Terminal", t.Attribute("TerminalId"), new XAttribute("IsDeleted", (string)t.Attribute("IsDeleted") == "True" ? "1" : "0")));
                        }
                        installation.SetElementValue("PostedTerminals", posted.ToString(SaveOptions.DisableFormatting));
                        return Result(operation, "true");
                    }
                case "PostYearToDateTransactionTotals":
                    if (client == null) return null;
                    Totals[string.Join("/", Arg(args, "clientId"), Arg(args, "locationId"), Arg(args, "installId"), Arg(args, "year"))] = long.Parse(Arg(args, "netSales"));
                    Console.WriteLine("  year-to-date {0}: {1}", string.Join("/", Arg(args, "clientId"), Arg(args, "locationId"), Arg(args, "installId"), Arg(args, "year")), Arg(args, "netSales"));
                    return new XElement(Contract + (operation + "Response"));
                case "GetClientLocationsXML":
                    {
                        if (client == null) return Result(operation, string.Empty);
                        XNamespace xsi = Xsi;
                        XElement list = new XElement("ArrayOfRenvoliaClientLocationStruct", new XAttribute(XNamespace.Xmlns + "xsi", xsi),
                            client.Elements("Location").Select(l => new XElement("RenvoliaClientLocationStruct",
                                new XElement("ClientId", (string)client.Attribute("Id")),
                                new XElement("Description", (string)l.Attribute("Description")),
                                new XElement("IsActive", (string)l.Attribute("IsActive") ?? "true"),
                                new XElement("IsSeasonalLocation", (string)l.Attribute("IsSeasonalLocation") ?? "false"),
                                new XElement("LocationId", (string)l.Attribute("Id")),
                                DateElement("SeasonalEffectiveDate", (string)l.Attribute("SeasonalEffectiveDate")),
                                DateElement("SeasonalExpirationDate", (string)l.Attribute("SeasonalExpirationDate")))));
                        return Result(operation, list.ToString(SaveOptions.DisableFormatting));
                    }
                case "GetSoftwareUpdatePackageNameExt":
                    {
                        XElement offer = Data.Element("Update");
                        if (client == null || offer == null) return Result(operation, string.Empty);
                        Version installed = new Version(int.Parse(Arg(args, "majorVersion")), int.Parse(Arg(args, "minorVersion")), Math.Max(0, int.Parse(Arg(args, "release"))), Math.Max(0, int.Parse(Arg(args, "build"))));
                        return Result(operation, installed < new Version((string)offer.Attribute("Version")) ? PackageName(offer) : string.Empty);
                    }
                case "GetSoftwareUpdateArchive":
                    {
                        XElement offer = Data.Element("Update");
                        if (offer == null || Arg(args, "archiveName") != PackageName(offer)) return null;
                        return Result(operation, Convert.ToBase64String(BuildArchive(offer)));
                    }
                case "ReportUpdateResult":
                    UpdateReports.Enqueue(string.Join("|", Arg(args, "clientId"), Arg(args, "locationId"), Arg(args, "updatedVersion"), Arg(args, "updateSuccessful"), Arg(args, "logResult")));
                    Console.WriteLine("  update report {0}/{1}: successful={2}", Arg(args, "clientId"), Arg(args, "locationId"), Arg(args, "updateSuccessful"));
                    return new XElement(Contract + (operation + "Response"));
                default:
                    return null;
            }
        }

        static XElement Nil(string operation)
        {
            return new XElement(Contract + (operation + "Response"),
                new XElement(Contract + (operation + "Result"), new XAttribute(XNamespace.Xmlns + "i", Xsi), new XAttribute(Xsi + "nil", "true")));
        }

        static XElement DateElement(string name, string value)
        {
            return string.IsNullOrEmpty(value) ? new XElement(name, new XAttribute(Xsi + "nil", "true")) : new XElement(name, value);
        }

        static string PackageName(XElement offer)
        {
            return "Updates\\Renvolia_" + (string)offer.Attribute("Version") + ".zip";
        }

        /// <summary>The update archive: the Windows installer package of the version on offer.</summary>
        static byte[] BuildArchive(XElement offer)
        {
            using (MemoryStream zip = new MemoryStream())
            {
                using (ZipArchive archive = new ZipArchive(zip, ZipArchiveMode.Create, true))
                using (StreamWriter msi = new StreamWriter(archive.CreateEntry("renvolia.msi").Open()))
                {
                    msi.Write("Renvolia " + (string)offer.Attribute("Version") + " installer package (placeholder: no Windows installer exists here)");
                }
                return zip.ToArray();
            }
        }

        public void Dispose()
        {
            try { listener.Stop(); listener.Close(); } catch (Exception) { }
        }

        static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 3333;
            Server server = args.Length > 1 ? new Server(port, args[1], args.Length > 2 ? args[2] : null) : new Server(port);
            server.Start();
            Console.WriteLine("PayLinq web service stand-in on http://*:{0}{1} and {2}", port, server.Path, UpdatePath);
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
