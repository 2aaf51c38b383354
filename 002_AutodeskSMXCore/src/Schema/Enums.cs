/*
 * Declares the enumerations that the schema types write as XML attributes, all in the 0.2
 * namespace. An alias takes the number of the name it points to, and a following member without a
 * value counts on from that alias. The order of the groups therefore fixes each value's number,
 * while XML holds the name. For a number with several names, which name ToString returns is not
 * fixed, so code should compare values rather than their text.
 */
namespace Autodesk.SMX.Core.Schema
{
    // The parts spell several values in more than one way; each enum carries every spelling its callers use,
    // as aliases of one value (canonical name first), so that writer and reader agree.

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    public enum BoundaryConditionsDegreesOfFreedom
    {
        /// <summary>
        /// Fixed, FIXED and kRigid are all 0, the Free group is 1 and the Spring group is 2.
        /// </summary>
        Fixed, FIXED = Fixed, kRigid = Fixed,
        Free, FREE = Free, kReleased = Free,
        Spring, WITH_SPRING = Spring, kFlexible = Spring,
    }

    /// <summary>
    /// Numbered BoundaryCondition 0, contourline 1, Added 2 and Imported 3, with each alias sharing
    /// its group's number.
    /// </summary>
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    public enum BoundaryConditionOrigin
    {
        // a boundary condition of the source model
        BoundaryCondition, Native = BoundaryCondition, Stored = BoundaryCondition, kUserDefined = BoundaryCondition,
        // detected where a selection was cut
        contourline,
        // generated under a footing
        Added, Calculated = Added,
        // taken over from a connected element; skipped on import
        Imported, ConnectedElement = Imported,
    }

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    public enum MaterialType
    {
        /// <summary>
        /// UNKNOWN (0) and Undefined (1) are distinct values here, unlike the Unknown alias in
        /// other enums. The named groups follow as Steel 2, Concrete 3, Aluminium 4, Wood 5, and
        /// Other ends at 9.
        /// </summary>
        UNKNOWN,
        Undefined, None = Undefined,
        Steel, S235 = Steel, STEEL = Steel,
        Concrete, C = Concrete, CONCRETE = Concrete,
        Aluminium, A = Aluminium, ALUMINIUM = Aluminium,
        Wood, Timber = Wood,
        R,
        Fabric,
        MetalWire,
        Other, Others = Other, OTHER = Other,
    }

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    public enum SectionType
    {
        /// <summary>
        /// UNKNOWN is 0 and the Par_ names count from Par_Undefined at 1 up to Par_SteelFrame at
        /// 21.
        /// </summary>
        UNKNOWN, Unknown = UNKNOWN,
        /// <summary>
        /// Inserting a name inside this run shifts the number of every later member, including the
        /// content generator's shapes.
        /// </summary>
        Par_Undefined, Par_Angle, Par_AngleDf, Par_Channel, Par_IBeam, Par_Zee, Par_SteelPipe, Par_HollowRectangle, Par_Rectangle,
        Par_Circle, Par_RRectangle, Par_SquareFrame, Par_Trapezoidal, Par_Tee, Par_Trapecia, Par_SteelSection, Par_Z, Par_Wall,
        Par_ColdFormedShape, Par_Timber, Par_SteelFrame,
        // the content generator's section shapes (converted by name)
        IShape, Double_C, CSection, Cross, DoubleRectangular, Box, IShapeDOUBLET, L_section, Polygon, PolygonHollow, Rectangular,
        /// <summary>
        /// IShape is 22, and the names continue up to HatSection at 42.
        /// </summary>
        RBRectangular, Circular, U_180, U_90, TShape, TSection, CHS, Z_section, Zako, HatSection,
    }

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    public enum BarStructuralType
    {
        /// <summary>
        /// Undefined and Unknown are 0; Beam to Pure_Bending are 1 to 4, and Free with its alias
        /// FixedBar is 5.
        /// </summary>
        Undefined, Unknown = Undefined,
        Beam,
        Column,
        Brace,
        Pure_Bending,
        // a frame member whose role is decided on import
        Free, FixedBar = Free,
        BeamThreeNodes,
        ColumnPerimetralThreeNodes,
        Rod,
        Generic,
        Other,
        Collinear,
    }

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    public enum StructuralInstanceUsage
    {
        /// <summary>
        /// Numbered Undefined 0, Column 1, Brace 2 and Other 3, so Girder starts the plain names at
        /// 4.
        /// </summary>
        Undefined, NotDefined = Undefined,
        Column, GravityColumn = Column, BearingColumn = Column,
        Brace, Bracing = Brace, VerticalBracing = Brace,
        Other, General = Other,
        Girder, HorizontalBracing, KBracing, KickerBracing, Joist, Purlin, TrussChord, TrussWeb, Automatic, Wall,
        Guide, LateralForceResisting, RigidFrame, Roof, Rough, Spanner, Support,
    }

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    public enum AnalyzeAs
    {
        /// <summary>
        /// The aliased groups run from Undefined 0 to Mesh 8, and SUPPORT continues at 9. This
        /// Column and Wall are values of this enum only and do not equal the same names in other
        /// enums.
        /// </summary>
        Undefined, UNDEFINED = Undefined,
        Lateral, SECTION_PROPERTY = Lateral, FourNodeShell = Lateral,
        Slab, CONTOUR = Slab, Ridge = Slab,
        Hanger, BEAM = Hanger,
        Analytical1DFrame, SURFACE = Analytical1DFrame,
        ThreeNodePanel, MATERIAL_PROPERTY = ThreeNodePanel,
        Hip, SPRING = Hip,
        Truss, MEMBRANE = Truss,
        Mesh, LOAD_CASE = Mesh,
        SUPPORT,
        RIGID_LINK,
        FourNodePanel,
        Rigid,
        DiagonalStrut,
        Column,
        Wall,
        Other,
    }

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    public enum PanelStructuralType
    {
        /// <summary>
        /// Unknown is 0, and Floor and Slab share 1.
        /// </summary>
        Unknown,
        Floor, Slab = Floor,
        Wall,
        Shell,
        Cladding,
        CurtainWall,
        Panel,
    }

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    public enum LoadCaseNature
    {
        /// <summary>
        /// Each line is one value: DEAD is 0, counting up to ACCIDENTAL at 7.
        /// </summary>
        DEAD, N_DEAD_ADD_NONMASS = DEAD,
        LIVE, N_LIVE_NO_STOREY = LIVE,
        ROOF_LIVE, N_MASS_CONTRIBUTION = ROOF_LIVE,
        SEISM, N_SLOPE = SEISM,
        SNOW, N_SNOW = SNOW,
        TEMPERATURE, N_USER_DEF = TEMPERATURE,
        WIND, N_WIND = WIND,
        ACCIDENTAL, N_DEAD_ADD_MASS = ACCIDENTAL,
    }

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    public enum CombinationState
    {
        /// <summary>
        /// The four aliased groups are 0 to 3, STRENGTH_MAX follows at 4, and the later names count
        /// on to 9.
        /// </summary>
        SERVICEABILITY_MAX, STATE_DESIGN_ALS_ENVELOPE = SERVICEABILITY_MAX,
        SERVICEABILITY_MIN, STATE_DESIGN_SLS_CHARACT_COMB = SERVICEABILITY_MIN,
        ULTIMATE_MAX, STATE_ALS = ULTIMATE_MAX,
        ULTIMATE_MIN, STATE_SLS_QUASI_PERMANENT = ULTIMATE_MIN,
        STRENGTH_MAX,
        STRENGTH_MIN,
        USER_DEFINED,
        STATE_SLS_CHARACTERISTIC,
        STATE_SLS_FREQUENT,
        STATE_DESIGN_SLS_FREQ_COMB,
    }

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    public enum LoadOrientation
    {
        /// <summary>
        /// GLOBAL is 0, the same value Load sets as its default Orientation.
        /// </summary>
        GLOBAL, LO_GLOBAL = GLOBAL,
        LOCAL, LO_LOCAL = LOCAL,
        PROJECT,
    }
}
