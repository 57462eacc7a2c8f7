/*
 * Formats and checks network address strings with regular expressions, answering with the input or
 * false instead of throwing.
 */
using System;
using System.Text.RegularExpressions;

namespace ca.renvolia.EvriBex
{
    public static class NetworkToolBox
    {
        #region public static methods
        public static string FormatMACAddress(string macAddress)
        {
            var patternA = @"(.{2})(.{2})(.{2})(.{2})(.{2})(.{2})";
            var patternB = @"$1:$2:$3:$4:$5:$6"; // this pattern will add ":" at ever 2nd character
            try
            {
                // Spaces, colons and hyphens are removed first, then each character pair is joined
                // by colons: 00-1A-2B-3C-4D-5E becomes 00:1A:2B:3C:4D:5E. Text shorter than twelve
                // characters stays unchanged.
                return Regex.Replace(macAddress.Trim().Replace(" ", string.Empty).Replace(":", string.Empty).Replace("-", string.Empty), patternA, patternB);
            }
            catch (Exception ex)
            {
                GlobalUtils.WriteLogEntry(ex);
                return macAddress;
            }
        }

        public static bool ValidateIPAddress(string ipAddress)
        {
            try
            {
                return Regex.IsMatch(ipAddress, "^(?:(?:25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\\.){3}(?:25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)$");
            }
            catch (Exception)
            {
                return false;
            }
        }

        public static bool ValidateMACAddress(string macAddress)
        {
            try
            {
                return Regex.IsMatch(macAddress, @"^([0-9A-Fa-f]{2}[\\.:-]){5}([0-9A-Fa-f]{2})$") || Regex.IsMatch(macAddress, "^[0-9a-fA-F]{12}$");
            }
            catch (Exception ex)
            {
                GlobalUtils.WriteLogEntry(ex);
                return false;
            }
        }
        #endregion
    }
}
