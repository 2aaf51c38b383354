/*
 * On export, links Revit hubs to SMX nodes that already exist at each hub's origin and writes the
 * hub's element id onto the node. The hub's analytical node number is read from the hub itself, or
 * else from a reference point that belongs to the hub, and a nonzero number becomes the node's
 * name. Node lookup goes through the exporter's shared coordinate transform.
 */
using System.Collections.Generic;

using Autodesk.REX.Framework;
using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Schema;
using Autodesk.SMX.RvtNewAM.Geometry;

using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using System.Windows.Media.Media3D;
using Element = Autodesk.Revit.DB.Element;

namespace Autodesk.SMX.RvtNewAM.ElementUtils
{
    class RevitHubs : RevitBaseTool
    {
        public RevitHubs(RevitAccess revitAccess)
            : base(revitAccess)
        {
        }

        public override void ExportToSMX()
        {
            base.ExportToSMX();

            IList<Element> refPoints = REXGeometryRvt.FilterElements(this.RevitAccess.RevitDocument, typeof(ReferencePoint));
            IList<Element> hubs = REXGeometryRvt.FilterElements(this.RevitAccess.RevitDocument, typeof(Hub));

            // First, find all ReferencePoint that are Hubs.
            IDictionary<ElementId, Element> refPointHubs = new Dictionary<ElementId, Element>();
            // Maps each hub id to a reference point that reports it, with ids of zero or below
            // skipped; if several points name the same hub, the last one seen is kept.
            foreach (Element element in refPoints)
            {
                ReferencePoint refPoint = element as ReferencePoint;
                if (refPoint != null)
                {
                    ElementId hubId = refPoint.GetHubId();
                    if (hubId.Value > 0)
                    {
                        refPointHubs[hubId] = element;
                    }
                }
            }

            // Find parameters for Hubs based on analytical model or itself
            foreach (Element element in hubs)
            {
                Hub hub = element as Hub;

                if (hub.HasOrigin())
                {
                    // The origin is shifted and converted by the shared transform before the
                    // lookup, and hubs with no node at that point are left out.
                    Point3D hubPoint = RevitExporter.CSTransform.GetPointInCoordSystemSMX(hub.GetOrigin());
                    // this is also the place for elevation differences
                    Node node = RevitExporter.CurrentModelSMX.Data.GetExistingNode(hubPoint);
                    if (node != null)
                    {
                        Parameter parameter = null;

                        parameter = element.get_Parameter(BuiltInParameter.HUB_ANALYTICAL_NODE);

                        // If Hub does not have parameter "Analytical Node", but ref. point, which is hub, has analytical node number.
                        if (parameter == null || parameter.AsInteger() == 0)
                        {
                            Element ehub;
                            if (refPointHubs.TryGetValue(element.Id, out ehub))
                            {
                                ReferencePoint refPoint = ehub as ReferencePoint;
                                if (refPoint != null && refPoint.GetHubId() == element.Id)
                                {
                                    parameter = ehub.get_Parameter(BuiltInParameter.HUB_ANALYTICAL_NODE);
                                }
                            }
                        }

                        if (parameter != null)
                        {
                            int hubnumber = parameter.AsInteger();
                            // Zero means there is no node number, so the node name is left
                            // unchanged.
                            if (hubnumber != 0)
                            {
                                RevitExternalSmxParams.SetSmxRevitName(node, hubnumber.ToString());
                            }
                        }

                        // To allow import back to Revit
                        RevitExternalSmxParams.SetSmxRevitId(node, hub.Id);
                    }
                }
            }
        }

        internal void SemiImportFromSMX(TransferPlan plan)
        {
        }

    }
}
