// Replacement of the extension framework's content-generator family types, CAD side: the category of a family, its description, material families.
namespace REX.ContentGenerator.Families
{
    public partial class REXFamilyType
    {
        /// <summary>Kind of the family: database section, parametric section or material.</summary>
        public ECategoryType CategoryType =>
            this is REXFamilyType_ParamSection ? ECategoryType.eParametric
            : this is REXFamilyType_Material ? ECategoryType.MATERIAL_BASED
            : ECategoryType.eDB_System;

        /// <summary>The database record behind the family (for materials a REXMaterialDBDescription).</summary>
        public object Description { get; set; }
    }

    /// <summary>A material: its database name and record, and its characteristics.</summary>
    public class REXFamilyType_Material : REXFamilyType
    {
        public REXFamilyType_Material()
        {
            Description = new REXMaterialDBDescription(Parameters.Description);
        }

        public REXMaterialParameters Parameters { get; } = new REXMaterialParameters();
    }

    public class REXMaterialParameters
    {
        public string NAME { get; set; } = "";
        public string DBName { get; set; } = "";
        public REXMaterialProperties Description { get; } = new REXMaterialProperties();
        public REXMaterialCharacteristics Characteristics { get; } = new REXMaterialCharacteristics();
    }

    public class REXMaterialDBDescription
    {
        public REXMaterialDBDescription(REXMaterialProperties description)
        {
            Description = description;
        }

        public REXMaterialProperties Description { get; }
    }

    public class REXMaterialProperties
    {
        /// <summary>Thermal class of the material.</summary>
        public int THERM { get; set; }
    }

    /// <summary>Mechanical characteristics of a material (SI units); the names are the SMX ones.</summary>
    public class REXMaterialCharacteristics
    {
        public double E { get; set; }
        public double NU { get; set; }
        public double KIRCHOFF { get; set; }
        public double RO { get; set; }
        public double LX { get; set; }
        public double DAMPCOEF { get; set; }
        public double RE { get; set; }
        public double RT { get; set; }
        public double CS { get; set; }
        public double GMEAN { get; set; }
        public double RE_AXCOMP { get; set; }
        public double RE_AXTENS { get; set; }
        public double RE_BENDING { get; set; }
        public double RE_SHEAR { get; set; }
        public double RE_TRCOMPR { get; set; }
        public double RE_TRTENS { get; set; }
    }
}
