/*
 * Helpers for three jobs: running an external process with an optional timeout, fitting text into
 * fixed-width columns, and testing whether an IPv4 address lies on one of this machine's subnets.
 * The process and text methods are instance members, while the network check is static and keeps
 * no state. IsLanIP walks every network interface and passes each IPv4 unicast address, with its
 * mask, to CheckMask. CheckMask compares the two addresses byte by byte under that mask.
 */
using System;
using System.Diagnostics;
using System.Data.SqlClient;
using System.Net;
using System.Net.NetworkInformation;
using PayLTool;
using ZenbeVia;

namespace BeldeTra
{
    internal class Tools
    {
        /// <summary>
        /// timeOutSeconds selects the wait: a negative value waits without limit, a positive value
        /// waits that many seconds, and zero returns right after Start without waiting. The result
        /// is false after a timed-out wait or any exception, with the reason in returnMessage;
        /// otherwise it is true.
        /// </summary>
        public bool ExecuteProcess(ProcessStartInfo objStartInfo, int timeOutSeconds, out string returnMessage)
        {
            DateTime startTime = DateTime.Now;
            bool success = true;
            returnMessage = string.Empty;

            using (Process proc = new Process())
            {
                int timeoutInMiliseconds = 0;
                try
                {
                    if (timeOutSeconds < 0)
                    {
                        timeoutInMiliseconds = -1;
                    }
                    else if (timeOutSeconds > 0)
                    {
                        timeoutInMiliseconds = timeOutSeconds * 1000;
                    }

                    proc.StartInfo = objStartInfo;
                    proc.Start();

                    // If the process has already exited by this point, no wait branch runs and
                    // returnMessage stays empty.
                    if (!proc.HasExited)
                    {
                        if (timeoutInMiliseconds > 0)
                        {
                            // For example, timeOutSeconds 30 waits 30,000 ms. When that time runs
                            // out, the process is only reported as timed out; it is not stopped.
                            if (!proc.WaitForExit(timeoutInMiliseconds))
                            {
                                returnMessage = string.Format("Timeout lapsed waiting for process '{0}' to complete", objStartInfo.FileName);
                                success = false;
                            }
                            else
                            {
                                returnMessage = "Process completed";
                            }
                        }
                        else if (timeoutInMiliseconds == -1)
                        {
                            Logger.WriteDebugLog(string.Format("Tools.ExecuteProcess: Running '{0}', no timeout specified", objStartInfo.FileName));
                            proc.WaitForExit();
                            // The 60-second check only writes a warning to the log; the result is
                            // still success.
                            if (DateTime.Now.Subtract(startTime).TotalSeconds > 60)
                            {
                                Logger.WriteDebugLog(string.Format("Tools.ExecuteProcess: Warning, '{0}' took longer than 60 seconds to complete ({1} seconds lapsed)", objStartInfo.FileName, DateTime.Now.Subtract(startTime).TotalSeconds));
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    Logger.WriteDebugLog("Tools.ExecuteProcess: Exception while executing '{0}'");
                    returnMessage = "Tools.ExecuteProcess: Exception " + ex.ToString();
                    success = false;
                }
            }

            return success;
        }

        public string FormatString(int TotalCharWidth, string Text, int FormatMode)
        {
            // FormatMode 3 centres the text, 2 right-aligns it, and any other value left-aligns
            // it. Text that is too long keeps the middle, the rightmost or the leftmost
            // TotalCharWidth characters, in that same order.
            if (Text.Length == TotalCharWidth) return Text;
            else if (FormatMode == 3)
            {
                // Width 10 with "abc": (10-3)/2 = 3 leading spaces, then "abc" padded to 7, giving
                // 3 spaces, abc and 4 spaces. Width 10 with a 14-character text: the cut starts at
                // (14-10)/2 = 2 and takes 10 characters.
                if (Text.Length < TotalCharWidth) return "".PadLeft((TotalCharWidth - Text.Length) / 2) + Text.PadRight(TotalCharWidth - (TotalCharWidth - Text.Length) / 2);
                else return Text.Substring((Text.Length - TotalCharWidth) / 2, TotalCharWidth);
            }
            else if (FormatMode == 2)
            {
                if (Text.Length < TotalCharWidth) return Text.PadLeft(TotalCharWidth, ' ');
                else return Text.Substring(Text.Length - TotalCharWidth, TotalCharWidth);
            }
            else
            {
                if (Text.Length < TotalCharWidth) return Text.PadRight(TotalCharWidth, ' ');
                else return Text.Substring(0, TotalCharWidth);
            }
        }
        /// <summary>
        /// Both texts are trimmed first. If they fit, the left text is padded so that the right
        /// text ends at the width; width 20 with "Total" and "5.00" gives Total, 11 spaces, then
        /// 5.00. If they do not fit, they are joined by one space and cut at the width. When
        /// WrapChar is set, the cut-off rest follows after WrapChar instead of being dropped.
        /// </summary>
        public string FormatString(int TotalCharWidth, string TextLeft, string TextRight, string WrapChar = "")
        {
            if (TextLeft.Trim().Length + TextRight.Trim().Length > TotalCharWidth)
                if (WrapChar != "")
                {
                    return (TextLeft.Trim() + " " + TextRight.Trim()).Substring(0, TotalCharWidth) + WrapChar +
                        (TextLeft.Trim() + " " + TextRight.Trim()).Substring(TotalCharWidth);
                }
                else
                {
                    return (TextLeft.Trim() + " " + TextRight.Trim()).Substring(0, TotalCharWidth);
                }
            else
                return TextLeft.Trim().PadRight(TotalCharWidth - TextRight.Trim().Length) + TextRight.Trim();
        }

        public static bool IsLanIP(IPAddress address)
        {
            NetworkInterface[] interfaces = NetworkInterface.GetAllNetworkInterfaces();

            foreach (NetworkInterface capturedInterface in interfaces)
            {
                IPInterfaceProperties properties = capturedInterface.GetIPProperties();

                foreach (UnicastIPAddressInformation unicast in properties.UnicastAddresses)
                {
                    // Interfaces with no IPv4 mask, and addresses that are not IPv4, are skipped.
                    // The first subnet that matches returns true.
                    if (unicast.IPv4Mask != null &&
                        unicast.Address.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork &&
                        CheckMask(unicast.Address, unicast.IPv4Mask, address))
                        return true;
                }
            }

            return false;
        }
        private static bool CheckMask(IPAddress address, IPAddress mask, IPAddress target)
        {
            if (mask == null)
                return false;

            byte[] bAddress = address.GetAddressBytes();
            byte[] bMask = mask.GetAddressBytes();
            byte[] bTarget = target.GetAddressBytes();

            // Addresses of different lengths never match, for example an IPv6 target against an
            // IPv4 interface.
            if (bAddress.Length != bMask.Length || bMask.Length != bTarget.Length)
                return false;

            for (int i = 0; i < bAddress.Length; i++)
            {
                int maskPart = bMask[i];
                int maskedAddress = bAddress[i] & maskPart;
                int maskedAddressTarget = bTarget[i] & maskPart;
                if (maskedAddress != maskedAddressTarget)
                    return false;
            }

            return true;
        }
    }


}
