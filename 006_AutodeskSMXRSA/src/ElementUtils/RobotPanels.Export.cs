using System;
using System.Globalization;
using System.Linq;
using Autodesk.SMX.Core.Schema;
using RobotOM;

namespace Autodesk.SMX.RSA.ElementUtils
{
    internal partial class RobotPanels
    {
        /// <summary>
        /// Writes the attributes of an analysis host panel into its SMX panel: thickness (as panel section), name,
        /// structural type (with the cladding's wall or slab) and local axes ("x y z" of the local x, y and z axes).
        /// </summary>
        private void ExportPanelAttribs(IGrouping<Int32, RobotObjObject> rsaPanels, Panel panel)
        {
            RobotObjObject rsaPanel = rsaPanels.First();

            if (0 != rsaPanel.HasLabel(IRobotLabelType.I_LT_PANEL_THICKNESS))
            {
                panel.PanelSectionId = Export.Labels.EnsureSmxPanelSection(rsaPanel.GetLabelName(IRobotLabelType.I_LT_PANEL_THICKNESS));
            }
            panel.Name = rsaPanel.Name;

            if (0 != rsaPanel.HasLabel(IRobotLabelType.I_LT_CLADDING))
            {
                panel.StructuralType = PanelStructuralType.Cladding;
                IRobotCladdingData cladding = rsaPanel.GetLabel(IRobotLabelType.I_LT_CLADDING).Data as IRobotCladdingData;
                if (cladding != null)
                {
                    panel.AnalyzeAs = cladding.Type == IRobotCladdingType.I_CT_WALL ? AnalyzeAs.Wall : AnalyzeAs.Slab;
                }
            }
            else if (rsaPanel.StructuralType == IRobotObjectStructuralType.I_OST_Meshed)
            {
                panel.StructuralType = PanelStructuralType.Panel;
            }
            else if (rsaPanel.StructuralType == IRobotObjectStructuralType.I_OST_Shell)
            {
                panel.StructuralType = PanelStructuralType.Shell;
            }

            RobotGeoPoint3D axisX = new RobotGeoPoint3DClass();
            RobotGeoPoint3D axisY = new RobotGeoPoint3DClass();
            RobotGeoPoint3D axisZ = new RobotGeoPoint3DClass();
            rsaPanel.Main.Attribs.GetLCS(axisX, axisY, axisZ);
            panel.LocalDirectionX = string.Join(" ", new[] { axisX, axisY, axisZ }
                .SelectMany(p => new[] { p.X, p.Y, p.Z })
                .Select(v => v.ToString("R", CultureInfo.InvariantCulture)));
        }
    }
}
