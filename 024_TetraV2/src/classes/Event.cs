using System.Collections.Generic;
using IngenicoNUA.classes;

namespace TetraV2.classes
{
    /// <summary>
    /// The "event" (result) or "response" (ack/error) object of a terminal message.
    /// </summary>
    public class Event
    {
        public Resource Resource { get; set; }
    }

    public class Resource
    {
        public string status { get; set; }
        public List<Result> results { get; set; }
        public ErrorInfo error_info { get; set; }
    }

    public class ErrorInfo
    {
        public string code { get; set; }
        public string code_extended { get; set; }
        public string facility { get; set; }
        public string text { get; set; }
    }
}

namespace TetraV2
{
    /// <summary>
    /// The terminal's answer to a request: {"response":{"resource":{"status":"starting"|"error",...}}}.
    /// </summary>
    internal class TetraWSTSICashierTransRequestAck
    {
        public classes.Event response { get; set; }
    }
}
