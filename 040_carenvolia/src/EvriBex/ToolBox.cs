/*
 * Returns the given text when the condition holds, otherwise an empty string.
 */
namespace ca.renvolia.EvriBex
{
    public static class ToolBox
    {
        #region public static methods
        public static string WriteIf(bool condition, string value)
        {
            return condition ? value : string.Empty;
        }
        #endregion
    }
}
