using System.Runtime.CompilerServices;

// The service's tests drive its internal classes (PAYLinqSvc's start, TCPClientReq through the POS port).
[assembly: InternalsVisibleTo("BeldeTra.Tests")]
// The TablePay processors' tests run pay at table through the service the same way.
[assembly: InternalsVisibleTo("TablePayProcessors.Tests")]
