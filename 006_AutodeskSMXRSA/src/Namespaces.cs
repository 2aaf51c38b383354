// Namespaces the files import but use nothing from.

namespace Autodesk.SMX.RSA.Utils.LogConsole
{
    internal static class LogConsoleNamespace { }
}

namespace Autodesk.SMX.RSA.Generator
{
    internal static class GeneratorNamespace { }
}
