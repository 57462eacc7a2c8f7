using System.Runtime.CompilerServices;

// GlobalResources (the internal certificates) is read by the service and by the tests.
[assembly: InternalsVisibleTo("BeldeTra")]
[assembly: InternalsVisibleTo("ZenbeVia.Tests")]
