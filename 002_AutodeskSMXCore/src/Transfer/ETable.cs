namespace Autodesk.SMX.Core
{
    /// <summary>
    /// The element tables of an SMX model. The parts name some tables differently; those names are
    /// aliases of the same value (the first name of each group is the canonical one).
    /// </summary>
    public enum ETable
    {
        Nodes,
        Node = Nodes,
        tb_NODES = Nodes,

        Bars,
        Bar = Bars,
        tb_BARS = Bars,

        Panels,
        PANEL = Panels,
        tb_PANELS = Panels,

        PointSupports,
        POINT_SUPPORTS = PointSupports,
        ePointSupport = PointSupports,
        kPointSupport = PointSupports,
        tb_POINT_SUPPORTS = PointSupports,

        LineSupports,
        LINE_SUPPORTS = LineSupports,
        eLineSupport = LineSupports,
        kLineSupport = LineSupports,
        tb_LINE_SUPPORTS = LineSupports,

        AreaSupports,
        AREA_SUPPORTS = AreaSupports,
        eSurfaceSupport = AreaSupports,
        kAreaSupport = AreaSupports,
        tb_AREA_SUPPORTS = AreaSupports,

        RigidLinks,
        RigidLink = RigidLinks,
        tb_RIGID_LINKS = RigidLinks,

        Levels,
        Level = Levels,
        TABLE_LEVELS = Levels,
        tb_LEVELS = Levels,

        Loads,
        load = Loads,
        LOAD = Loads,
        ETABLE_LOAD = Loads,
        tb_GENLOADS = Loads,

        LoadCombinations,
        loadCombination = LoadCombinations,
        LOADCOMBINATION = LoadCombinations,
        ETABLE_LOADCASECOMB = LoadCombinations,
        tb_LOADS_COMBINATION = LoadCombinations,

        LoadCases,
        loadCase = LoadCases,
        LOADCASE = LoadCases,
        ETABLE_LOADCASE = LoadCases,
        tb_LOADCASES = LoadCases,

        AreaSupportTypes,
        LineSupportTypes,
        PointSupportTypes,
        PanelSections,
        Sections,
        Materials
    }
}
