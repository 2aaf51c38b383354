// Namespaces that parts import without using a type of them; each gets a placeholder so the imports resolve.

namespace Autodesk.SMX.Core.Utils
{
    internal static class NamespacePlaceholder
    {
    }
}

namespace Autodesk.SMX.Core.REXCommon
{
    internal static class NamespacePlaceholder
    {
    }
}

namespace Autodesk.SMX.Core.Schema.Derived
{
    internal static class NamespacePlaceholder
    {
    }
}
