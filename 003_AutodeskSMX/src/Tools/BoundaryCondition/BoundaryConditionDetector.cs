/*
 * Finds where selected bars and panels touch unselected bars and panels, and adds point or line
 * supports to the model at those contacts. DetectSupports stores the model, then scans selected
 * bars and then selected panels. For each one, a bounding-box query gathers nearby bars and
 * panels, and each unselected candidate gets a pairwise geometric test. The tests yield crossing
 * points or shared segments, which AddPointSupport and AddEdgesSupport turn into supports. Each
 * new support is marked selected and takes external data from the element passed in. Panel
 * geometry is built lazily into _Panels by panel id and is not cleared between DetectSupports
 * calls.
 */
using Autodesk.SMX.Core.Schema;
using System.Collections.Generic;
using System.Windows.Media.Media3D;
using Autodesk.SMX.Core;
using System.Linq;
using System.Collections.Concurrent;

namespace Autodesk.SMX.Tools.BoundaryCondition
{
    internal class BoundaryConditionDetector
    {
        /// <summary>
        /// Assigned by DetectSupports and read by every analysis method, so DetectSupports must run
        /// before any of them.
        /// </summary>
        private SMXModel _Model;
        /// <summary>
        /// Cache of computed panel geometry keyed by panel Id, filled only through
        /// GetPanelGeometry.
        /// </summary>
        private Dictionary<long, PanelGeometry>  _Panels;


        public BoundaryConditionDetector()
        {
            _Panels = new Dictionary<long, PanelGeometry>();
        }

        /// <summary>
        /// Bars are handled before panels, so supports created for bars are already in the model
        /// when panels are scanned.
        /// </summary>
        public void DetectSupports(SMXModel model)
        {
            _Model = model;

            AnalyzeBars();
            AnalyzePanels();
        }

        /// <summary>
        /// Gathers the ids into lists with ToList before removing, so the model's collections are
        /// not being enumerated while RemoveBars and RemovePanels change them.
        /// </summary>
        private void RemoveUnselectedElements()
        {
            var unselectedBarIds = _Model.Bars
                                .Where(o => !o.Selected)
                                .Select(o => o.Id)
                                .ToList();
            _Model.RemoveBars(unselectedBarIds);
            var unselectedPanelIds = _Model.Panels
                                   .Where(o => !o.Selected)
                                   .Select(o => o.Id)
                                   .ToList();
            _Model.RemovePanels(unselectedPanelIds);
        }

        private void AnalyzeBars()
        {
            // Only selected bars are analyzed; unselected elements serve as the possible supports.
            foreach (Bar bar in _Model.Bars)
            {
                if (bar.Selected)
                {
                    AnalyzeBarSupports(bar);
                }
            }
        }

        private void AnalyzeBarSupports(Bar bar)
        {
            Box3D barBox = bar.GetBox3D(_Model);
            // The box query is only a coarse filter, and the pairwise tests decide actual contact.
            // The bar itself, being selected, is passed over by the Selected check, as is any
            // other selected element.
            var possibleBarSupports = _Model.GetElementsIntersectBox<Bar>(bar.GetBox3D(_Model));
            foreach (Bar boundaryCandidate in possibleBarSupports)
            {
                if (!boundaryCandidate.Selected)
                {
                    AnalyzeBarSupportedByBar(bar, boundaryCandidate);
                }
            }

            var possiblePanelSupports = _Model.GetElementsIntersectBox<Panel>(bar.GetBox3D(_Model));
            foreach (Panel boundaryCandidate in possiblePanelSupports)
            {
                if (!boundaryCandidate.Selected)
                {
                    AnalyzeBarSupportedByPanel(bar, boundaryCandidate);
                }
            }
        }

        private void AnalyzePanels()
        {
            foreach (Panel panel in _Model.Panels)
            {
                if (panel.Selected)
                {
                    AnalyzePanelSupports(panel);
                }
            }
        }

        private void AnalyzePanelSupports(Panel panel)
        {
            // Same scheme as for bars: coarse box filter, then only unselected panels and bars are
            // tested against the selected panel.
            var possiblePanelSupports = _Model.GetElementsIntersectBox<Panel>(panel.GetBox3D(_Model));
            foreach (Panel boundaryCandidate in possiblePanelSupports)
            {
                if (!boundaryCandidate.Selected)
                {
                    AnalyzePanelSupportedByPanel(panel, boundaryCandidate);
                }
            }
            var possibleBarSupports = _Model.GetElementsIntersectBox<Bar>(panel.GetBox3D(_Model));
            foreach (Bar boundaryCandidate in possibleBarSupports)
            {
                if (!boundaryCandidate.Selected)
                {
                    AnalyzePanelSupportedByBar(panel, boundaryCandidate);
                }
            }
        }

        /// <summary>
        /// A panel met both as the analyzed element and as a candidate reuses the one PanelGeometry
        /// built the first time.
        /// </summary>
        private PanelGeometry GetPanelGeometry(Panel panel)
        {
            if (_Panels.ContainsKey(panel.Id))
                return _Panels[panel.Id];

            PanelGeometry panelGeometry = new PanelGeometry(panel, _Model);
            _Panels.Add(panel.Id, panelGeometry);
            return panelGeometry;
        }
        
        /// <summary>
        /// EnsureNode provides a node at the given coordinates, to which the new point support is
        /// attached, so repeated points share the same node.
        /// </summary>
        private void AddPointSupport(double[] node, Element elem)
        {
                Node n1 = _Model.EnsureNode(new Point3D(node.X(), node.Y(), node.Z()));
                PointSupport supp = _Model.AddPointSupport((long)-1, n1.Id, BoundaryConditionOrigin.contourline);
                supp.Selected = true;
            // Each caller in this class passes the supporting candidate or the selected panel
            // here, never null.
            if (elem != null)
                supp.CopyExternalDataFrom(elem, false);
                    
        }

        private void AddLineSupport(double[] node1, double[] node2, Element elem)
        {
                Node n1 = _Model.EnsureNode(new Point3D(node1.X(), node1.Y(), node1.Z()));
                Node n2 = _Model.EnsureNode(new Point3D(node2.X(), node2.Y(), node2.Z()));
                LineSupport supp = _Model.AddLineSupport((long)-1, new List<long>() { n1.Id, n2.Id }, BoundaryConditionOrigin.contourline);
                supp.Selected = true;
            if (elem != null)
                supp.CopyExternalDataFrom(elem, false);
        }

        private void AnalyzeBarSupportedByBar(Bar bar, Bar boundaryCandidate)
        {
            // Crossings between the two tessellated polylines are tried first. addedPoints is
            // local to this pair, so a crossing reported twice, e.g. where two segments meet at
            // it, gives one support.
            List<double[]> intersectionPts = Geometry.GetIntersectionsWithContour3D(bar.GetAllNodesWithTessallation(), boundaryCandidate.GetAllNodesWithTessallation(), false, false, _Model);
            var addedPoints = new List<double[]>();
            if (intersectionPts.Count > 0)
            {
                foreach (double[] pt in intersectionPts)
                {
                if (!GeometryModelSMX.IsPointOnList(pt, addedPoints))
                {
                    AddPointSupport(pt, boundaryCandidate);
                    addedPoints.Add(pt);
                }
            }
        }
            else
            {      
                // Looking for common edge.
                double[] nodeArr1 = Geometry.GetDoubleArray(bar.GetAllNodesWithTessallation().ToList(), _Model);
                double[] nodeArr2 = Geometry.GetDoubleArray(boundaryCandidate.GetAllNodesWithTessallation().ToList(), _Model);
                // Reached only when the polylines do not cross. Overlapping portions come back as
                // segments, and passing true makes degenerate segments become point supports.
                List<List<double[]>> linePointsList = GeometryModelSMX.GetCommonEdges(nodeArr1, nodeArr2, false, false);
                if (linePointsList.Count > 0)
                {
                    AddEdgesSupport(linePointsList, true, boundaryCandidate);
                }
            }
        }

        private void AnalyzeBarSupportedByPanel(Bar bar, Panel boundaryCandidate)
        {
            PanelGeometry panelGeometry = GetPanelGeometry(boundaryCandidate);
            double[] barCoordinates = Geometry.GetDoubleArray(bar.GetAllNodesWithTessallation().ToList(), _Model);
            List<List<double[]>> lines;
            // Bar lying in the panel's plane: the parts of the bar inside the panel become line
            // supports, or point supports where a part shrinks to a point.
            if (panelGeometry.IsContourOnPlane(barCoordinates))
            {
                lines = panelGeometry.GetIntersectionWithContourInSamePlane(barCoordinates, false);
                AddEdgesSupport(lines, true, boundaryCandidate);
            }
            else if (panelGeometry.IsFlat)
            {
                // First find the intersections
                panelGeometry.GetIntersectionWithExternalEdge(barCoordinates)
                    .ForEach(pt => AddPointSupport(pt, boundaryCandidate));
            }
            else // The panel is not planar. This is the most general case.
            {
                // Curved panel: only edges the bar shares with the panel count, and degenerate
                // segments are dropped because pointSupports is false.
                lines = panelGeometry.GetCommonEdges(barCoordinates, false);
                AddEdgesSupport(lines, false, boundaryCandidate);
            }
        }

        private void AnalyzePanelSupportedByBar(Panel panel, Bar boundaryCandidate)
        {
            // The roles swap in the call, so the supports made here copy external data from the
            // selected panel rather than from the supporting bar.
            AnalyzeBarSupportedByPanel(boundaryCandidate, panel);
        }

        private void AnalyzePanelSupportedByPanel(Panel panel, Panel boundaryCandidate)
        {
            PanelGeometry panelGeometry = GetPanelGeometry(panel);
            PanelGeometry otherPanelGeometry = GetPanelGeometry(boundaryCandidate);            
            // Only flat candidate panels are tested; a curved candidate adds no support.
            if (otherPanelGeometry.IsFlat)
            {
                // Parallel panels count only when coplanar, where their overlap becomes line
                // supports; parallel panels in separate planes add nothing.
                if (panelGeometry.IsPanelParallel(otherPanelGeometry))
                {
                    if (panelGeometry.IsPanelCoplanar(otherPanelGeometry))
                    {
                        List<List<double[]>> lines = panelGeometry.GetIntersectionWithPanelInSamePlane(otherPanelGeometry);
                        AddEdgesSupport(lines, false, boundaryCandidate);
                    }
                }
                else
                {
                    List<List<double[]>> lines;
                    // Non-parallel with both panels flat: the intersection is computed from the
                    // candidate's geometry, and degenerate results become point supports.
                    if (panelGeometry.IsFlat)
                    {
                        lines = otherPanelGeometry.GetIntersectionWithPanel(panelGeometry);
                        AddEdgesSupport(lines, true, boundaryCandidate);
                    }
                    else
                    {
                        // Curved analyzed panel against a flat candidate: only shared edges count,
                        // with degenerate segments dropped.
                        lines = panelGeometry.GetCommonEdges(otherPanelGeometry);
                        AddEdgesSupport(lines, false, boundaryCandidate);
                    }
                }
            }
        }

        /// <summary>
        /// Only entries with exactly two points are used, and others are skipped. A segment whose
        /// ends almost coincide, e.g. (0,0,0) to (0,0,0), becomes a point support only when
        /// pointSupports is true, otherwise it is dropped.
        /// </summary>
        private void AddEdgesSupport(List<List<double[]>> lines, bool pointSupports, Element elem)
        {
            if (lines.Count > 0)
            {
                foreach (var line in lines)
                {
                    if (line.Count == 2)
                    {
                        if (!REXGeometry.PointsAreAlmostEqual(line[0], line[1]))
                        {
                            AddLineSupport(line[0], line[1], elem);
                        }
                        else if (pointSupports)
                            AddPointSupport(line[0], elem);
                    }
                }
            }
        }
    }
}
