/*
 * Carries one integer and one double as settable properties, both zero after construction.
 */
using Autodesk.REX.Framework;


namespace Autodesk.LORLEVO.RvtNewAM.ElementUtils
{
    public class MyJsonData
    {
        public int valInteger { get; set; }
        public double valDouble { get; set; }

        public MyJsonData()
        {
            valInteger = 0;
            valDouble = 0;
        }
    }
}
