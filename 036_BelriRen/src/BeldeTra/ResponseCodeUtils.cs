/*
 * Converts a ResponseCodes value to the decimal text of its underlying integer.
 */
namespace BeldeTra
{
    public static class ResponseCodeUtils
    {
        public static string GetValue(ResponseCodes code)
        {
            int intCode = (int)code;
            return intCode.ToString();
        }
    }
}
