using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace System.Runtime.CompilerServices
{
    [AttributeUsage(AttributeTargets.Method)]
    sealed class ModuleInitializerAttribute : Attribute { }
}

namespace PayLinq.Tests
{
    /// <summary>
    /// Test helper shared by the processor test projects (compiled in by relative path): starts a processor exe or
    /// stand-in from the test bin as the service launches it (mono X.exe arguments), waits until it listens, stops it,
    /// and sets up a private Mono trust store (cert-sync --user under its own XDG_CONFIG_HOME).
    /// </summary>
    public static class ProcessorProcess
    {
        public static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;

        public static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        /// <summary>Starts <paramref name="exe"/> with <paramref name="arguments"/> as they are (a processor's '|' argument goes
        /// in quotes), its output lines handed to <paramref name="output"/> (without one it writes where the tests do), and
        /// waits until 127.0.0.1:<paramref name="port"/> listens (no wait for port 0); killed again when it does not start.</summary>
        public static Process Start(string exe, string arguments, int port, IDictionary<string, string> environment = null,
            Action<string> output = null, bool redirectInput = false, int seconds = 30)
        {
            var psi = new ProcessStartInfo("mono", "\"" + Path.Combine(Bin, exe) + "\" " + arguments)
            {
                UseShellExecute = false, WorkingDirectory = Bin,
                RedirectStandardInput = redirectInput, RedirectStandardOutput = output != null, RedirectStandardError = output != null,
            };
            if (environment != null)
                foreach (var e in environment) psi.EnvironmentVariables[e.Key] = e.Value;
            var process = Process.Start(psi);
            if (output != null)
            {
                process.OutputDataReceived += (s, e) => { if (e.Data != null) output(e.Data); };
                process.ErrorDataReceived += (s, e) => { };
                process.BeginOutputReadLine();
                process.BeginErrorReadLine();
            }
            if (port > 0)
            {
                try { WaitForPort(process, port, exe, seconds); }
                catch { Stop(process); throw; }
            }
            return process;
        }

        /// <summary>Waits until something listens on 127.0.0.1:<paramref name="port"/>; throws when the process exits first or time runs out.</summary>
        public static void WaitForPort(Process process, int port, string name, int seconds = 30)
        {
            for (DateTime until = DateTime.Now.AddSeconds(seconds); ; Thread.Sleep(50))
            {
                try { using (new TcpClient("127.0.0.1", port)) return; }
                catch (SocketException)
                {
                    if (process.HasExited || DateTime.Now > until)
                        throw new InvalidOperationException(name + " did not start listening on " + port);
                }
            }
        }

        public static void Stop(Process process)
        {
            try { if (!process.HasExited) { process.Kill(); process.WaitForExit(5000); } } catch (InvalidOperationException) { }
            process.Dispose();
        }

        /// <summary>A new private Mono trust store holding <paramref name="certificates"/> (.crt files in the bin); pass it as XDG_CONFIG_HOME.</summary>
        public static string TrustStore(params string[] certificates)
        {
            string store = Path.Combine(Path.GetTempPath(), "trust-" + Guid.NewGuid().ToString("N"));
            foreach (string crt in certificates)
            {
                var sync = new ProcessStartInfo("cert-sync", "--quiet --user \"" + Path.Combine(Bin, crt) + "\"") { UseShellExecute = false };
                sync.EnvironmentVariables["XDG_CONFIG_HOME"] = store;
                using (var p = Process.Start(sync)) p.WaitForExit();
            }
            return store;
        }

        /// <summary>For a module initializer, before any TLS in this process: a private trust store holding <paramref name="certificates"/> becomes this process's XDG_CONFIG_HOME, deleted at exit.</summary>
        public static void TrustInThisProcess(params string[] certificates)
        {
            string store = TrustStore(certificates);
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", store);
            AppDomain.CurrentDomain.ProcessExit += (s, e) => Delete(store);
        }

        public static void Delete(string directory)
        {
            try { if (directory != null) Directory.Delete(directory, true); } catch { }
        }

        /// <summary>
        /// A one-connection relay on a free port in front of 127.0.0.1:<paramref name="terminalPort"/>: what the
        /// terminal sends is passed on in two halves, 300 ms apart. Returns the relay's port.
        /// </summary>
        public static int SplitRelay(int terminalPort)
        {
            var relay = new TcpListener(IPAddress.Loopback, 0);
            relay.Start();
            new Thread(() =>
            {
                using (var pos = relay.AcceptTcpClient())
                using (var terminal = new TcpClient("127.0.0.1", terminalPort))
                {
                    new Thread(() => { Pump(pos.GetStream(), terminal.GetStream(), 0); terminal.Close(); }) { IsBackground = true }.Start();
                    Pump(terminal.GetStream(), pos.GetStream(), 300);
                }
                relay.Stop();
            }) { IsBackground = true }.Start();
            return ((IPEndPoint)relay.LocalEndpoint).Port;
        }

        static void Pump(Stream from, Stream to, int pauseMs)
        {
            var buffer = new byte[65536];
            try
            {
                for (int n; (n = from.Read(buffer, 0, buffer.Length)) > 0; )
                {
                    to.Write(buffer, 0, n / 2);
                    Thread.Sleep(pauseMs);
                    to.Write(buffer, n / 2, n - n / 2);
                }
            }
            catch (IOException) { }
            catch (ObjectDisposedException) { }
        }
    }
}
