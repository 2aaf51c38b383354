// Stand-in for the analysis host's views and backgrounds (view manager, views and their display settings, drawings shown behind the model).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace RobotOM
{
    /// <summary>The views of the project, 1-based; a project has one view.</summary>
    public partial class RobotViewMngr
    {
        private readonly List<RobotView> _views = new List<RobotView> { new RobotView() };

        /// <summary>Whether new views open as tabs.</summary>
        public bool NewViewAsTab { get; set; } = true;

        public int ViewCount => _views.Count;

        public RobotView GetView(int index) => index >= 1 && index <= _views.Count ? _views[index - 1] : null;
    }

    public interface IRobotView2
    {
        void Redraw(int all);
    }

    /// <summary>A view of the structure: whether it is shown, its projection and display settings. Nothing is drawn here.</summary>
    public partial class RobotView : IRobotView2
    {
        /// <summary>Nonzero when the view is shown.</summary>
        public int Visible { get; set; } = -1;

        public IRobotViewProjection Projection { get; set; } = IRobotViewProjection.I_VP_ISOMETRIC_Z;

        public RobotViewDisplayParams ParamsDisplay { get; } = new RobotViewDisplayParams();

        public RobotWindow Window { get; } = new RobotWindow();

        /// <summary>Draws the view again; there is no screen here.</summary>
        public void Redraw(int all) { }
    }

    /// <summary>Display settings of a view, each on or off (all off at first).</summary>
    public partial class RobotViewDisplayParams
    {
        private readonly HashSet<IRobotViewDisplayAttributes> _on = new HashSet<IRobotViewDisplayAttributes>();

        public bool IsOn(IRobotViewDisplayAttributes attribute) => _on.Contains(attribute);

        /// <summary>Switches a setting on (value nonzero) or off.</summary>
        public void Set(IRobotViewDisplayAttributes attribute, int value)
        {
            if (value != 0)
                _on.Add(attribute);
            else
                _on.Remove(attribute);
        }
    }

    /// <summary>Drawings shown behind the model, by number.</summary>
    public partial class RobotBackgroundMngr
    {
        private List<RobotBackground> _backgrounds = new List<RobotBackground>();

        public int[] GetAllNumbers() => _backgrounds.Select(b => b.Number).ToArray();

        public RobotBackground Get(int number) => _backgrounds.FirstOrDefault(b => b.Number == number);

        /// <summary>
        /// A new background from a drawing file, named after the file; linked to the file, or holding a copy of it.
        /// The drawing is not read here, so its reference point is its origin.
        /// </summary>
        /// <returns>Null when the file does not exist.</returns>
        public RobotBackground Create(string fileName, bool asLink)
        {
            if (!File.Exists(fileName))
                return null;
            var background = new RobotBackground
            {
                Number = _backgrounds.Select(b => b.Number).DefaultIfEmpty(0).Max() + 1,
                Name = Path.GetFileNameWithoutExtension(fileName),
                FileName = Path.GetFullPath(fileName),
                Content = asLink ? "" : Convert.ToBase64String(File.ReadAllBytes(fileName)),
            };
            _backgrounds.Add(background);
            return background;
        }

        public void Remove(int number) => _backgrounds.RemoveAll(b => b.Number == number);
    }

    /// <summary>A drawing shown behind the model: where and in which units it is inserted, and in which tasks it shows.</summary>
    public partial class RobotBackground
    {
        public int Number { get; internal set; }
        public string Name { get; internal set; } = "";

        /// <summary>The drawing file; a background that is not a link keeps the file's content (base64).</summary>
        internal string FileName { get; set; } = "";
        internal string Content { get; set; } = "";

        public RobotBackgroundInsertParams InsertParams { get; private set; } = new RobotBackgroundInsertParams();
        public RobotBackgroundVisibilityRange VisibilityRange { get; private set; } = new RobotBackgroundVisibilityRange();

        /// <summary>The background is the project's own object, so its settings are kept as they are set.</summary>
        public void Save() { }
    }

    public partial class RobotBackgroundInsertParams
    {
        /// <summary>The point of the drawing placed at the insertion point [m].</summary>
        public RobotGeoPoint2D ReferencePoint { get; private set; } = new RobotGeoPoint2D();
        public RobotGeoPoint2D InsertionPoint { get; private set; } = new RobotGeoPoint2D();
        public string Units { get; set; } = "m";

        /// <summary>The drawing's level along the axis normal to its plane.</summary>
        public double PositionOnNormalAxis { get; set; }
    }

    public partial class RobotBackgroundVisibilityRange
    {
        public IRobotBackgroundVisibilityRangeType Type { get; set; }
    }

    public partial class RobotGeoPoint2D
    {
        public double X { get; set; }
        public double Y { get; set; }
    }
}
