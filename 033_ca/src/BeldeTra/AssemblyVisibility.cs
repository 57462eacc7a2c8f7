using System.Runtime.CompilerServices;

// The service's tests drive its internal classes (PAYLinqSvc's start, TCPClientReq through the POS port).
[assembly: InternalsVisibleTo("BeldeTra.Tests")]
