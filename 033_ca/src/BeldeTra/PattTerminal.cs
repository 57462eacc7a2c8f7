namespace BeldeTra
{
    /// <summary>
    /// Only defined what we need
    /// </summary>
    public struct PattTerminal
    {
        /// <summary>
        /// Carries only the terminal id; add fields here when more data is needed.
        /// </summary>
        public string TerminalID;
    }
}
