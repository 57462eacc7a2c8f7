// Stand-in for the central PayLinq web service that the payment service (033) reaches through
// ChannelFactory<IPayLinqChannel> over BasicHttpBinding (SOAP 1.1, contract namespace
// http://tempuri.org/, actions http://tempuri.org/IPayLinq/<Operation>).
// It answers IsAlive with true and refuses every licence request: no licence date
// (GetLicenseExpiration is nil), no terminal licences left (GetClientLocationTerminalLicensesRemaining
// is 0), IsLicenseExpirationDateValid / AuthorizeInstallation / GetInstallationIsActive are false, and
// the other operations (GetLicenceInfo, ValidateCustomer, GetLocationLicense, updates, ...) are
// refused with a SOAP fault. Decline rule: everything but IsAlive is refused.
// Usage: mono paylinqws.exe [port] [path]   (defaults 3333 and /Gateway/PayLinq.svc/UpdDwnLoad)
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml.Linq;

namespace PayLinqWebServiceStandIn
{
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

        public Server(int port, string path = "/Gateway/PayLinq.svc/UpdDwnLoad")
        {
            Port = port;
            Path = path;
            listener.Prefixes.Add("http://*:" + port + "/");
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
            if (!context.Request.Url.AbsolutePath.Equals(Path, StringComparison.OrdinalIgnoreCase))
            {
                context.Response.StatusCode = 404;
                context.Response.Close();
                return;
            }
            content = Reply(operation);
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

        public void Dispose()
        {
            try { listener.Stop(); listener.Close(); } catch (Exception) { }
        }

        static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 3333;
            Server server = args.Length > 1 ? new Server(port, args[1]) : new Server(port);
            server.Start();
            Console.WriteLine("PayLinq web service stand-in on http://*:{0}{1}", port, server.Path);
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
