using Autodesk.REX.Framework;

namespace REX.Common
{
    /// <summary>
    /// Product data of a REX context (each REX-based assembly keeps its own copy of this helper).
    /// </summary>
    internal static class REXController
    {
        public static void SetProductSubName(ref REXContext context, string subName)
        {
            context.Product.Data["REX_ProductSubName"] = subName ?? "";
        }

        public static void SetProductVersionName(ref REXContext context, string versionName)
        {
            context.Product.VersionName = versionName;
        }
    }
}
