/*
 * Converts a ResponseCodes value to its integer as decimal text.
 */
namespace BeldeTra {

    public static class ResponseCodeUtils {
        public static string GetValue(ResponseCodes code) {
            return ((int)code).ToString();
        }
    }
}
