// Replacement of the extension framework's content-generator enumerations (families and converters).
// The parts spell several values in more than one way; each spelling is an alias of one value.
namespace REX.ContentGenerator.Families
{
    public enum ECategoryType
    {
        eDB_System, DATABASE_BASED = eDB_System, Category_Profiles = eDB_System,
        eParametric, PARAMETRIC_BASED = eParametric,
        MATERIAL_BASED, e_CategoryMaterial = MATERIAL_BASED,
        /// <summary>A section of either kind: database or parametric, whichever the element is.</summary>
        Section,
        /// <summary>A bare section name (a label) to map.</summary>
        Rectangle,
    }

    public enum EElementType
    {
        eStructFraming, Element_Family = eStructFraming, e_elemTypeGlobal = eStructFraming,
        eStructBeam, BEAM = eStructBeam, Beam = eStructBeam,
        // a column's section is symmetric about both axes
        eStructColumn, COLUMN = eStructColumn, Column = eStructColumn, CrossSectionType_1dSymmXY = eStructColumn,
    }

    public enum EMaterial
    {
        eNone, UNKNOWN = eNone, Undefined = eNone,
        eSteelS235, STEEL = eSteelS235, Steel = eSteelS235, e_MaterialSteel = eSteelS235,
        eConcrete, CONCRETE = eConcrete, Concrete = eConcrete, e_MaterialConcrete = eConcrete,
        // the plug-in gives wood sections Steel_I
        eRebar, WOOD = eRebar, Wood = eRebar, e_MaterialTimber = eRebar, Steel_I = eRebar,
        eAluminium, ALUMINIUM = eAluminium,
    }

    /// <summary>Section shapes; each also carries the name of its SMX section type, by which the two are converted.</summary>
    public enum ESectionType
    {
        eUNKNOWN, UNKNOWN = eUNKNOWN, Undefined = eUNKNOWN, Unknown = eUNKNOWN,
        eIShape, IShape = eIShape, IBeam = eIShape,
        eIShapeDOUBLET, IShapeDOUBLET = eIShapeDOUBLET, AnglesUnequalLegs = eIShapeDOUBLET,
        eTShape, TShape = eTShape, TUP = eTShape,
        eTSection, TSection = eTSection,
        eCSection, CSection = eCSection, ChanellU = eCSection,
        eDoubleC, Double_C = eDoubleC,
        eHatSection, HatSection = eHatSection,
        eBox, Box = eBox,
        eRectangular, Rectangular = eRectangular, Rectangle = eRectangular,
        eRBRectangular, RBRectangular = eRBRectangular, RectangleHollow = eRBRectangular,
        eDoubleRectangular, DoubleRectangular = eDoubleRectangular, RectangleTimber = eDoubleRectangular,
        eCircular, Circular = eCircular, CircularSolid = eCircular,
        eCHS, CHS = eCHS, Pipe = eCHS,
        eCross, Cross = eCross,
        ePolygon, Polygon = ePolygon,
        ePolygonHollow, PolygonHollow = ePolygonHollow,
        eLSection, L_section = eLSection, LAsymetric = eLSection,
        eU180, U_180 = eU180,
        eU90, U_90 = eU90,
        eZSection, Z_section = eZSection, ZfLike = eZSection,
        eZako, Zako = eZako,
        // shapes only the plug-in's own conversion knows
        AsymetricIBeam, HSection, TUpRolled, SemiCircle, QuarterCircle, Cable,
    }
}

namespace REX.ContentGenerator.Converters
{
    public enum EDBAccess { eRDB, JournalBinary, DBAccess_Preload }
}

namespace REX.ContentGeneratorLT
{
    /// <summary>The light variant of the content generator; the parts use nothing of it.</summary>
    public static class ContentGeneratorLT { }
}
