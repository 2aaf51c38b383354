/*
 * Exports Revit analytical links to the SMX model as rigid links, and imports SMX rigid links back
 * as Revit analytical links between hubs. Export first makes sure an SMX node exists at every hub
 * origin. It then handles each link in turn: it takes six release values from the link type whose
 * name equals the link's name, and adds a rigid link between the nodes at the link's two ends
 * unless one already joins them. Import keeps only the plan's rigid-link inserts and updates and
 * passes each to the base tool's ImportElement. The CreateNewRevitElement override maps a rigid
 * link back to a link type by its release values, and to hubs by the nodes at their origins.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using System;
using Autodesk.SMX.Core;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media.Media3D;
using Autodesk.SMX.Core.Schema;
using System.ComponentModel.Design;
using Element = Autodesk.Revit.DB.Element;
using Autodesk.SMX.RvtNewAM.Geometry;

namespace Autodesk.SMX.RvtNewAM.ElementUtils
{
    class RevitAnalyticalLinks : RevitBaseTool
    {
        public RevitAnalyticalLinks(RevitAccess revitAccess) : base(revitAccess)
        {

        }

        /// <summary>
        /// Returns the first hub that has a connector referencing a connector owned by hostId. It
        /// scans every hub's connectors and each of their references, and returns InvalidElementId
        /// when nothing matches.
        /// </summary>
        private ElementId GetHub(ElementId hostId, ICollection<Element> allHubs)
        {
            foreach (Element e in allHubs)
            {
                Hub h = e as Hub;

                foreach (Connector c in h.GetHubConnectorManager().Connectors)
                {
                    foreach (Connector cc in c.AllRefs)
                    {
                        if (cc.Owner.Id == hostId)
                            return h.Id;
                    }
                }
            }

            return ElementId.InvalidElementId;
        }

        public override void ExportToSMX()
        {

            // Hub nodes are created before any link, so a hub origin gets an SMX node even when no
            // link ends there.
            IList<Element> allHubs = REXGeometryRvt.FilterElements(this.RevitAccess.RevitDocument, typeof(Hub));

            foreach (Element e in allHubs)
            {
                Hub h = e as Hub;
                if (h == null || !h.HasOrigin())
                    continue;

                XYZ p0 = h.GetOrigin();
                Point3D point0 = RevitExporter.CSTransform.GetPointInCoordSystemSMX(p0);
                RevitExporter.CurrentModelSMX.Data.EnsureNode(point0);
            }

            IList<Element> allLinkTypes = REXGeometryRvt.FilterElements(this.RevitAccess.RevitDocument, typeof(AnalyticalLinkType));

            // Links
            foreach (Element ele in REXGeometryRvt.FilterElements(this.RevitAccess.RevitDocument, typeof(AnalyticalLink)))
            {
                AnalyticalLink link = ele as AnalyticalLink;
                if (link == null)
                    continue;

                // The list stays empty when no link type has the link's name; the rigid link is
                // then created with empty release lists.
                IList<long> releases = new List<long>();
                foreach (Element e in allLinkTypes)
                {
                    AnalyticalLinkType linkType = e as AnalyticalLinkType;
                    if(linkType != null && linkType.Name == link.Name)
                    {
                        // The order is fixed: translation X, Y, Z, then rotation X, Y, Z.
                        // CreateNewRevitElement builds its comparison list in the same order on
                        // import.
                        releases.Add(Convert.ToInt64(linkType.TranslationX));
                        releases.Add(Convert.ToInt64(linkType.TranslationY));
                        releases.Add(Convert.ToInt64(linkType.TranslationZ));
                        releases.Add(Convert.ToInt64(linkType.RotationX));
                        releases.Add(Convert.ToInt64(linkType.RotationY));
                        releases.Add(Convert.ToInt64(linkType.RotationZ));
                        break;
                    }
                }

                
                Point3D p0 = this.RevitAccess.CSTransform.GetPointInCoordSystemSMX(link.Start);
                Point3D p1 = this.RevitAccess.CSTransform.GetPointInCoordSystemSMX(link.End);

                SMX.Core.Schema.Node n1 = RevitExporter.CurrentModelSMX.Data.EnsureNode(p0);
                SMX.Core.Schema.Node n2 = RevitExporter.CurrentModelSMX.Data.EnsureNode(p1);

                // An existing rigid link between the same pair of nodes is kept unchanged, so a
                // second Revit link joining the same two points adds nothing.
                SMX.Core.Schema.RigidLink r = RevitExporter.CurrentModelSMX.Data.GetExistingRigidLink(n1.Id, n2.Id);

                if (r == null)
                {
                    // Both ends receive the same release list, taken from the matched link type.
                    r = new RigidLink()
                    {
                        StartNode = RevitExporter.CurrentModelSMX.Data.EnsureNode(p0).Id,
                        EndNode = RevitExporter.CurrentModelSMX.Data.EnsureNode(p1).Id,
                        StartReleases = new System.Collections.ObjectModel.ObservableCollection<long>(releases),
                        EndReleases = new System.Collections.ObjectModel.ObservableCollection<long>(releases),
                    };

                    // The new SMX link is tagged with the Revit link's element id before it is
                    // added to the model.
                    RevitExternalSmxParams.SetSmxRevitId(r, link.Id);
                    RevitExporter.CurrentModelSMX.Data.RigidLinks.Add(r);
                }
            }
        }

        internal void ImportFromSMX(TransferPlan plan)
        {
            // Only inserts and updates on the rigid-link table are handled here; other tables and
            // other action kinds in the plan are ignored.
            List<TransferAction> link_actions = plan.Actions
                .Where(a => a.AffectedTable == ETable.RigidLink &&
                    (a.Kind == TransferAction.ActionKind.Insert ||
                     a.Kind == TransferAction.ActionKind.Update)
                )
                .ToList();

            // The progress count is the number of rigid links in the imported model, not the
            // number of filtered actions.
            MessageStartElementsProcess(typeof(RigidLink), RevitImporter.ImportedModelSMX.Data.RigidLinks.Count);

            foreach (TransferAction action in link_actions)
            {
                plan.getIncomingEntities<RigidLink>(action);

                base.ImportElement<RigidLink>(plan, action);
            }

            MessageEndElementsProcess(typeof(RigidLink));
        }

        protected override Element CreateNewRevitElement<T>(SMX.Core.Schema.Element importedElement, out bool createInSMXIffailed)
        {
            // Regenerating first means the hubs and link types queried below reflect changes made
            // earlier in the import.
            this.RevitAccess.RevitDocument.Regenerate();
            createInSMXIffailed = true;
 

            RigidLink rigid_link = importedElement as RigidLink;

            IList<Element> allLinkTypes = REXGeometryRvt.FilterElements(this.RevitAccess.RevitDocument, typeof(AnalyticalLinkType));
            // The first link type found is the fallback. It is replaced by the first type whose
            // six converted values equal StartReleases element by element, in export order. For
            // example, StartReleases [1,0,0,0,0,0] selects a type whose TranslationX converts to 1
            // and whose other five values convert to 0. EndReleases is not consulted.
            AnalyticalLinkType linkType = null;
            foreach (Element e in allLinkTypes)
            {
                AnalyticalLinkType candidate = e as AnalyticalLinkType;
                if (candidate == null)
                    continue;
                if (linkType == null)
                    linkType = candidate;
                if (rigid_link != null && rigid_link.StartReleases != null && rigid_link.StartReleases.SequenceEqual(new List<long>
                    {
                        Convert.ToInt64(candidate.TranslationX), Convert.ToInt64(candidate.TranslationY), Convert.ToInt64(candidate.TranslationZ),
                        Convert.ToInt64(candidate.RotationX), Convert.ToInt64(candidate.RotationY), Convert.ToInt64(candidate.RotationZ)
                    }))
                {
                    linkType = candidate;
                    break;
                }
            }

            ElementId idStart = null;
            ElementId idEnd = null;
            // A hub is matched to an end when the imported model has a node at the hub's origin
            // (after the same SMX transform used on export) whose id equals that end's node id. If
            // several hubs match, the last one wins.
            IList<Element> allHubs = REXGeometryRvt.FilterElements(this.RevitAccess.RevitDocument, typeof(Hub));
            foreach (Element e in allHubs)
            {
                Hub h = e as Hub;
                if (h == null || !h.HasOrigin())
                    continue;

                XYZ p0 = h.GetOrigin();
                Point3D point0 = RevitAccess.CSTransform.GetPointInCoordSystemSMX(p0);
                SMX.Core.Schema.Node n0 = RevitImporter.ImportedModelSMX.Data.GetExistingNode(point0);

                if (n0 != null && rigid_link.StartNode == n0.Id)
                {
                    idStart = h.Id;
                }
                if (n0 != null && rigid_link.EndNode == n0.Id)
                {
                    idEnd = h.Id;
                }

            }


            AnalyticalLink newLinkElement = null;
            // Creation needs both end hubs and a link type. Otherwise the base implementation is
            // used, and its out assignment replaces the true set above.
            if(idStart != null && idEnd != null && linkType != null)
            {
                newLinkElement = AnalyticalLink.Create(
                this.RevitAccess.RevitDocument,
                linkType.Id,
                idStart,
                idEnd);

            }

            if (newLinkElement != null)
            {
                return newLinkElement;

            }
            return base.CreateNewRevitElement<T>(importedElement, out createInSMXIffailed);
        }

        protected override void UpdateRevitElement<T>(SMX.Core.Schema.Element importedElement, Element revitElement)
        {
            if (typeof(T) == typeof(RigidLink))
            {
                AnalyticalLink model = revitElement as AnalyticalLink;
                RigidLink link = importedElement as RigidLink;

                if (model != null)
                {
                }
            }
        }
       }
}
