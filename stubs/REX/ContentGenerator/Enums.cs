// Replacement of the extension framework's content-generator enumerations (families and converters).
// The parts spell several values in more than one way; each spelling is an alias of one value.
namespace REX.ContentGenerator.Families
{
    public enum ECategoryType
    {
        eDB_System, DATABASE_BASED = eDB_System, Category_DBSection = eDB_System,
        eParametric, PARAMETRIC_BASED = eParametric, Category_ParamSection = eParametric,
        MATERIAL_BASED, Category_Material = MATERIAL_BASED, e_CategoryMaterial = MATERIAL_BASED,
    }

    public enum EElementType
    {
        eStructFraming,
        eStructBeam, BEAM = eStructBeam, Beam = eStructBeam,
        eStructColumn, COLUMN = eStructColumn, Column = eStructColumn,
    }

    public enum EMaterial
    {
        eNone, UNKNOWN = eNone, Undefined = eNone,
        eSteelS235, STEEL = eSteelS235, Steel = eSteelS235,
        eConcrete, CONCRETE = eConcrete, Concrete = eConcrete,
        eRebar, WOOD = eRebar, Wood = eRebar,
        eAluminium, ALUMINIUM = eAluminium, Aluminium = eAluminium,
    }

    /// <summary>Section shapes; each also carries the name of its SMX section type, by which the two are converted.</summary>
    public enum ESectionType
    {
        eUNKNOWN, UNKNOWN = eUNKNOWN, Undefined = eUNKNOWN, Unknown = eUNKNOWN,
        eIShape, IShape = eIShape,
        eIShapeDOUBLET, IShapeDOUBLET = eIShapeDOUBLET,
        eTShape, TShape = eTShape,
        eTSection, TSection = eTSection,
        eCSection, CSection = eCSection,
        eDoubleC, Double_C = eDoubleC,
        eHatSection, HatSection = eHatSection,
        eBox, Box = eBox,
        eRectangular, Rectangular = eRectangular,
        eRBRectangular, RBRectangular = eRBRectangular,
        eDoubleRectangular, DoubleRectangular = eDoubleRectangular,
        eCircular, Circular = eCircular,
        eCHS, CHS = eCHS,
        eCross, Cross = eCross,
        ePolygon, Polygon = ePolygon,
        ePolygonHollow, PolygonHollow = ePolygonHollow,
        eLSection, L_section = eLSection,
        eU180, U_180 = eU180,
        eU90, U_90 = eU90,
        eZSection, Z_section = eZSection,
        eZako, Zako = eZako,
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
