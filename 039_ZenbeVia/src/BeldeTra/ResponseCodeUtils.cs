namespace BeldeTra
{
    /// <summary>
    /// Helpers for the return codes of the WelbeRioGateway
    /// </summary>
    public static class ResponseCodeUtils
    {
        /// <summary>
        /// Returns the enum's underlying integer in decimal with no padding. A value of 5 gives
        /// "5", not "05".
        /// </summary>
        public static string GetValue(ResponseCodes code)
        {
            return ((int)code).ToString();
        }
    }

}
