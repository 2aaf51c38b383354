/*
 * Holds four on/off flags named Sections, Loads, Supports and Levels, all on by default, and can
 * read overrides for them from a per-user registry key.
 */
using Microsoft.Win32;
using System.CodeDom.Compiler;

namespace Autodesk.SMX.Core
{
    public class UpdateAspectSelection
    {
        public UpdateAspectSelection()
        {
            Sections = true;
            Loads = true;
            Supports = true;
            Levels = true;
        }
        public bool Sections { get; set; }
        public bool Loads { get; set; }
        public bool Supports { get; set; }
        public bool Levels { get; set; }

        public static UpdateAspectSelection LoadFromRegistry()
        {
            var key = Registry.CurrentUser.OpenSubKey(@"Software\Autodesk\Structural\SmxTestAspectSelection");
            if (key != null)
            {
                // Each flag is true only when its value equals 1. A missing value defaults to 1,
                // so only a value that is present and differs from 1 turns a flag off.
                return new UpdateAspectSelection()
                {
                    Sections = (int)(key.GetValue("Sections", 1) ?? 1) == 1,
                    Loads = (int)(key.GetValue("Loads", 1) ?? 1) == 1,
                    Supports = (int)(key.GetValue("Supports", 1) ?? 1) == 1,
                    Levels = (int)(key.GetValue("Levels", 1) ?? 1) == 1
                };
            }
            // Without the key, every flag stays at its default of true.
            return new UpdateAspectSelection();
        }
    }
}
