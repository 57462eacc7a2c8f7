/*
 * Converts a ResponseCodes value into the decimal text of its number.
 */
using System;

namespace BeldeTra
{
    public static class ResponseCodeUtils
    {
        public static string GetValue(ResponseCodes code)
        {
            // Gives the underlying number, not the member name.
            return Convert.ToInt32(code).ToString();
        }
    }
}
