// Stand-in for the CAD host's structural section shape kinds (Autodesk.Revit.DB.Structure.StructuralSections): the names the parts use.
namespace Autodesk.Revit.DB.Structure.StructuralSections
{
    public enum ConcreteShapeType
    {
        Undefined,
        RectangularShape,
        CircularShape,
        RoundShape,
        LShape,
        CShape,
        FlangedCShape,
        DoubleChannelShape,
        PentagonalShape,
        ZShape
    }

    public enum SteelShapeType
    {
        Undefined,
        ISection,
        AsymmetricISection,
        TaperedFlangeISection,
        ColdFormedI,
        TShape,
        Channel,
        DoubleChannel,
        DoubleJamb,
        FlatBar,
        CircularSolid,
        CircularTube,
        CircularHollow,
        CircularHollowWithTolerance2015,
        HollowRoundBar_Revit2014,
        RectangularHollow,
        RectangularHollow_Revit2014,
        RectangularHollow_Revit2014WithTolerance2015,
        TrapezoidalShape,
        GeneralPolygon2014
    }
}
