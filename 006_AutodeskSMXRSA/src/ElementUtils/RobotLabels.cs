/*
 * Finds or creates bar release and panel thickness labels of the analysis host, and maps thickness
 * labels to SMX panel sections in both directions. The import methods start from a wanted name.
 * When a label of that name holds other values, they try the next name of the series from
 * NextLabelName until a matching or free name turns up. Thickness results are recorded in the
 * session's ThicknessMap, so later calls for the same section or label return the mapped value at
 * once. Export reads a thickness label into a new output PanelSection and creates a material label
 * when the named one is absent.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using Autodesk.SMX.Core.Schema;
using RobotOM;

namespace Autodesk.SMX.RSA.ElementUtils
{
    /// <summary>
    /// Labels of the analysis host with no utility of their own: bar releases and panel thicknesses
    /// (thickness labels are mapped to SMX panel sections through the session's ThicknessMap).
    /// </summary>
    internal class RobotLabels : RobotBaseUtil
    {
        /// <summary>
        /// Two thicknesses count as equal when their absolute difference is below this value.
        /// </summary>
        private const double ThicknessEps = 1e-9;

        public RobotLabels(SMXStrategy strategy) : base(strategy) { }

        /// <summary>The next name of a series: "Name" gives "Name_1", "Name_1" gives "Name_2".</summary>
        public static string NextLabelName(string name)
        {
            // The greedy (.*) runs to the last underscore that is followed only by digits, so
            // "A_2_3" gives "A_2_4", while "A_x" does not match and gives "A_x_1"; int.Parse
            // throws on a digit run beyond int range.
            Match m = Regex.Match(name, @"^(.*)_(\d+)$");
            return m.Success ? m.Groups[1].Value + "_" + (int.Parse(m.Groups[2].Value) + 1) : name + "_1";
        }

        #region Releases

        /// <returns>The name of a releases label with these values (an existing one, or one made now).</returns>
        internal string EnsureReleasesLabel(IList<long> startReleases, IList<long> endReleases)
        {
            RobotLabelServer labels = Import.Structure.Labels;
            // The values are joined without a separator: start {0,0,0,0,0,1} and end all zeros
            // give "Releases 000001-000000". Different multi-digit values can produce the same
            // text, and the value check below tells them apart.
            string name = "Releases " + string.Concat(startReleases) + "-" + string.Concat(endReleases);
            // The loop ends at the first name that is free or holds these exact values; a taken
            // name with other values moves on to "..._1", then "..._2".
            while (labels.IsAvailable(IRobotLabelType.I_LT_BAR_RELEASES, name))
            {
                var stored = (RobotBarReleaseData)labels.Get(IRobotLabelType.I_LT_BAR_RELEASES, name).Data;
                if (Values(stored.StartNode).SequenceEqual(startReleases) && Values(stored.EndNode).SequenceEqual(endReleases))
                    return name;
                name = NextLabelName(name);
            }

            // Reached only with a free name, so the new label never shares a name with a stored
            // one.
            IRobotLabel label = labels.Create(IRobotLabelType.I_LT_BAR_RELEASES, name);
            var data = (RobotBarReleaseData)label.Data;
            SetValues(data.StartNode, startReleases);
            SetValues(data.EndNode, endReleases);
            labels.Store(label);
            return name;
        }

        /// <returns>False when the bar has no releases label.</returns>
        internal bool GetReleasesFromLabel(RobotBar bar, out List<long> startReleases, out List<long> endReleases)
        {
            startReleases = endReleases = null;
            if (bar.HasLabel(IRobotLabelType.I_LT_BAR_RELEASES) == 0)
                return false;
            // The as-cast makes a label whose data is not release data return false with both
            // lists null, instead of throwing.
            var data = bar.GetLabel(IRobotLabelType.I_LT_BAR_RELEASES).Data as RobotBarReleaseData;
            if (data == null)
                return false;
            startReleases = Values(data.StartNode);
            endReleases = Values(data.EndNode);
            return true;
        }

        private static List<long> Values(RobotBarEndReleaseData end)
        {
            // Order UX, UY, UZ, RX, RY, RZ, the same order SetValues reads, so lists from here
            // round-trip through EnsureReleasesLabel.
            return new List<long> { end.UX, end.UY, end.UZ, end.RX, end.RY, end.RZ };
        }

        private static void SetValues(RobotBarEndReleaseData end, IList<long> values)
        {
            // The list needs at least six items, in the order Values returns them.
            end.UX = (int)values[0];
            end.UY = (int)values[1];
            end.UZ = (int)values[2];
            end.RX = (int)values[3];
            end.RY = (int)values[4];
            end.RZ = (int)values[5];
        }

        #endregion

        #region Thicknesses

        /// <returns>The name of the thickness label of an SMX panel section of the imported model.</returns>
        internal string EnsureThicknessLabel(long smxPanelSectionId)
        {
            ThicknessMap map = Import.SessionData.ThicknessMap;
            if (map.TryGetBySmxPanelSectionId(smxPanelSectionId, out string name))
                return name;

            PanelSection section = Import.SmxInput.Data.PanelSectionsById[smxPanelSectionId];
            string materialName = ThicknessMaterialName(section);
            RobotLabelServer labels = Import.Structure.Labels;
            name = ThicknessLabelName(section);
            // Unlike releases, a match breaks out instead of returning, so a reused label is still
            // recorded in the map below.
            while (labels.IsAvailable(IRobotLabelType.I_LT_PANEL_THICKNESS, name))
            {
                var stored = (RobotThicknessData)labels.Get(IRobotLabelType.I_LT_PANEL_THICKNESS, name).Data;
                if (Math.Abs(stored.Thickness - section.Thickness) < ThicknessEps && stored.MaterialName == materialName)
                    break;
                name = NextLabelName(name);
            }
            // A label is stored only when the loop ended on a free name. Example: "TH200" exists
            // with another material, so "TH200_1" is tried, found free and stored.
            if (!labels.IsAvailable(IRobotLabelType.I_LT_PANEL_THICKNESS, name))
                StoreThickness(name, section.Thickness, materialName);

            // After this, the next call for the same id returns at the map lookup above without
            // querying labels.
            map.AddMap(smxPanelSectionId, name);
            return name;
        }

        /// <summary>Stores (again) the thickness label of an SMX panel section with its material.</summary>
        internal void CreateNewThickness(PanelSection section, Material material)
        {
            // A mapped name is used first; otherwise the default name, without the series search
            // EnsureThicknessLabel does.
            if (!Import.SessionData.ThicknessMap.TryGetBySmxPanelSectionId(section.Id, out string name))
                name = ThicknessLabelName(section);
            StoreThickness(name, section.Thickness, Import.Materials.EnsureRsaMaterialLabel(material));
        }

        /// <returns>The id of the SMX panel section exported for a thickness label (made now when not yet exported).</returns>
        internal long EnsureSmxPanelSection(string thicknessLabelName)
        {
            ThicknessMap map = Export.SessionData.ThicknessMap;
            // Each label is exported once, so every panel with this label gets the same section
            // id.
            if (map.TryGetByRsaLabel(thicknessLabelName, out long id))
                return id;

            RobotLabelServer labels = Export.Structure.Labels;
            // A missing label is created, and its data is exported as it stands.
            IRobotLabel thickness = labels.Get(IRobotLabelType.I_LT_PANEL_THICKNESS, thicknessLabelName)
                ?? labels.Create(IRobotLabelType.I_LT_PANEL_THICKNESS, thicknessLabelName);
            var data = (RobotThicknessData)thickness.Data;
            // MaterialId stays -1 when the label names no material.
            var section = new PanelSection { Name = thicknessLabelName, Thickness = data.Thickness, MaterialId = -1 };
            if (!string.IsNullOrEmpty(data.MaterialName))
            {
                IRobotLabel material = labels.Get(IRobotLabelType.I_LT_MATERIAL, data.MaterialName);
                if (material == null)
                {
                    // An absent material is created and loaded from the host's database by its
                    // name before it is exported.
                    material = labels.Create(IRobotLabelType.I_LT_MATERIAL, data.MaterialName);
                    ((RobotMaterialData)material.Data).LoadFromDBase(data.MaterialName);
                }
                section.MaterialId = Export.Materials.EnsureSmxMaterial(material);
            }
            Export.SmxOutput.Data.PanelSections.Add(section);
            map.AddMap(section.Id, thicknessLabelName);
            return section.Id;
        }

        private string ThicknessMaterialName(PanelSection section)
        {
            Material material;
            // A section whose MaterialId has no input material gets "", which is also the value
            // EnsureThicknessLabel compares stored labels against.
            return Import.SmxInput.Data.MaterialsById.TryGetValue(section.MaterialId, out material)
                ? Import.Materials.EnsureRsaMaterialLabel(material) : "";
        }

        private static string ThicknessLabelName(PanelSection section)
        {
            // An unnamed section of thickness 0.25 gives "TH250" and one of 0.2505 gives
            // "TH250.5"; "0.#" keeps at most one rounded decimal.
            return !string.IsNullOrEmpty(section.Name) ? section.Name
                : "TH" + (section.Thickness * 1000).ToString("0.#", CultureInfo.InvariantCulture);
        }

        private void StoreThickness(string name, double thickness, string materialName)
        {
            RobotLabelServer labels = _strategy.Structure.Labels;
            IRobotLabel label = labels.Create(IRobotLabelType.I_LT_PANEL_THICKNESS, name);
            var data = (RobotThicknessData)label.Data;
            data.Thickness = thickness;
            // A null material name is stored as "".
            data.MaterialName = materialName ?? "";
            labels.Store(label);
        }

        #endregion
    }
}
