// The monitor's using lines name these namespaces of the web server's framework and logging libraries;
// nothing the monitor calls lives in them.
namespace UWS.Framework
{
}

namespace UWS.Logging
{
}
