// Stand-in for the retail payment SDK's tracer (namespace Microsoft.Dynamics.Retail.Diagnostics) that plug-in 042
// (DalveMex) reports its steps to: the messages go to System.Diagnostics.Trace, where the host's listeners get them.
using System.Diagnostics;

namespace Microsoft.Dynamics.Retail.Diagnostics
{
    public static class NetTracer
    {
        public static void Information(string message)
        {
            Trace.TraceInformation(message);
        }

        public static void Error(string message)
        {
            Trace.TraceError(message);
        }
    }
}
