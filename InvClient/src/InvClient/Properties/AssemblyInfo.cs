using System.Runtime.CompilerServices;

// The test program reads the saved download folder from this library's settings.
[assembly: InternalsVisibleTo("SelfHostTest")]
