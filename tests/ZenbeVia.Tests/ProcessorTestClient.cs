using System;
using System.IO;
using System.Net.Security;
using System.Net.Sockets;
using System.Resources;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;

namespace ZenbeVia.Tests
{
    /// <summary>
    /// Test helper: sends one request to a processor's MsgSvr the way the service's
    /// ProcessorComm.SendRequestSecure does (TLS 1.2, client certificate RenvoliaInternal_Client,
    /// SNI "RenvoliaService", frame = 6-digit length + STX + payload + ETX) and returns the reply
    /// payload (STX/ETX stripped). Other test projects may compile this file in by relative path.
    /// </summary>
    public static class ProcessorTestClient
    {
        public static string Send(int port, string payload, int timeoutMs = 10000)
        {
            return SendRaw(port, "\x02" + payload + "\x03", timeoutMs).Replace('\x02', ' ').Replace('\x03', ' ').Trim();
        }

        /// <summary>Sends <paramref name="frameBody"/> after its 6-digit length, as it is.</summary>
        public static string SendRaw(int port, string frameBody, int timeoutMs = 10000)
        {
            var resources = new ResourceManager("ZenbeVia.GlobalResources", typeof(MsgSvr).Assembly);
            var key = resources.GetString("__INTERNAL_KEY");
            var password = Encoding.ASCII.GetString(Array.ConvertAll(key.Split(','), Convert.ToByte));
            var certificate = new X509Certificate2((byte[])resources.GetObject("RenvoliaInternal_Client"), password);
            using (var client = new TcpClient())
            {
                client.Connect("127.0.0.1", port);
                using (var ssl = new SslStream(client.GetStream(), false, (s, c, ch, e) => true))
                {
                    ssl.AuthenticateAsClient("RenvoliaService", new X509Certificate2Collection(certificate), SslProtocols.Tls12, false);
                    ssl.ReadTimeout = timeoutMs;
                    var data = Encoding.UTF8.GetBytes(frameBody.Length.ToString().PadLeft(6, '0') + frameBody);
                    ssl.Write(data, 0, data.Length);
                    ssl.Flush();
                    var header = ReadExactly(ssl, 6);
                    var length = Convert.ToInt32(Encoding.UTF8.GetString(header));
                    // The length counts the UTF-8 bytes that follow it, as the service reads them.
                    return Encoding.UTF8.GetString(ReadExactly(ssl, length));
                }
            }
        }

        static byte[] ReadExactly(Stream stream, int count)
        {
            var buffer = new byte[count];
            int read = 0;
            while (read < count)
            {
                int n = stream.Read(buffer, read, count - read);
                if (n <= 0) throw new IOException("connection closed after " + read + " of " + count + " bytes");
                read += n;
            }
            return buffer;
        }
    }
}
