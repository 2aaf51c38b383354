// Replacement of the extension framework's content-generator family types (database and parametric sections).
using System;
using System.Collections.Generic;
using System.Linq;

namespace REX.ContentGenerator.Families
{
    public partial class REXFamilyType
    {
        public EElementType ElementType { get; set; }
        public EMaterial Material { get; set; }
        public string TypeName { get; set; } = "";

        /// <summary>True for a family taken from a database.</summary>
        public bool Certified { get; set; }
    }

    /// <summary>A section of a section database.</summary>
    public class REXFamilyType_DBSection : REXFamilyType
    {
        public REXSectionDBParameters Parameters { get; } = new REXSectionDBParameters();
    }

    public class REXSectionDBParameters
    {
        /// <summary>The database the section belongs to.</summary>
        public string DBName { get; set; } = "";
        public REXSectionDBDescription Description { get; } = new REXSectionDBDescription();
    }

    /// <summary>The database record: name, main dimensions (height, width, web thickness in m) and the CAD name.</summary>
    public class REXSectionDBDescription
    {
        public string GetName() => NAME;

        public string NAME { get; set; } = "";
        public double DIM1 { get; set; }
        public double DIM2 { get; set; }
        public double DIM3 { get; set; }
        public string NAME_REVIT { get; set; } = "";
    }

    /// <summary>A section given by its shape and dimensions.</summary>
    public class REXFamilyType_ParamSection : REXFamilyType
    {
        public REXSectionParamParameters Parameters { get; } = new REXSectionParamParameters();
    }

    public class REXSectionParamParameters
    {
        public ESectionType SectionType { get; set; }

        /// <summary>True when the section changes along the bar from Dimensions to DimensionsEnd.</summary>
        public bool Tapered { get; set; }

        public REXSectionParamDimensions Dimensions { get; } = new REXSectionParamDimensions();
        public REXSectionParamDimensions DimensionsEnd { get; } = new REXSectionParamDimensions();
        public REXSectionParamCharacteristics Characteristics { get; } = new REXSectionParamCharacteristics();
        public REXSectionParamCharacteristics CharacteristicsEnd { get; } = new REXSectionParamCharacteristics();

        /// <summary>
        /// Computes the area and the second moments about the centroid (Iy about the horizontal axis, Iz about the
        /// vertical one) from the dimensions, at the start and, when tapered, at the end. A shape it cannot compute
        /// keeps the characteristics it has.
        /// </summary>
        public void CalculataMainAxisAndCharacteristics()
        {
            Calculate(SectionType, Dimensions, Characteristics);
            if (Tapered)
                Calculate(SectionType, DimensionsEnd, CharacteristicsEnd);
        }

        private static void Calculate(ESectionType type, REXSectionParamDimensions d, REXSectionParamCharacteristics c)
        {
            double r, ri;
            switch (type)
            {
                case ESectionType.eCircular:
                    r = d.d / 2;
                    c.A = Math.PI * r * r;
                    c.Iy = c.Iz = Math.PI * Math.Pow(r, 4) / 4;
                    return;
                case ESectionType.eCHS:
                    r = d.d / 2;
                    ri = r - d.t;
                    c.A = Math.PI * (r * r - ri * ri);
                    c.Iy = c.Iz = Math.PI * (Math.Pow(r, 4) - Math.Pow(ri, 4)) / 4;
                    return;
            }
            List<double[]> rects = Rectangles(type, d);
            if (rects == null)
                return;
            // each rectangle: centre y, centre z, width (along y), height (along z)
            c.A = rects.Sum(q => q[2] * q[3]);
            if (c.A <= 0)
                return;
            double yc = rects.Sum(q => q[0] * q[2] * q[3]) / c.A, zc = rects.Sum(q => q[1] * q[2] * q[3]) / c.A;
            c.Iy = rects.Sum(q => q[2] * Math.Pow(q[3], 3) / 12 + q[2] * q[3] * Math.Pow(q[1] - zc, 2));
            c.Iz = rects.Sum(q => q[3] * Math.Pow(q[2], 3) / 12 + q[2] * q[3] * Math.Pow(q[0] - yc, 2));
        }

        /// <summary>The shape as rectangles, or null for a shape not made of rectangles here.</summary>
        private static List<double[]> Rectangles(ESectionType type, REXSectionParamDimensions d)
        {
            double web = d.h - 2 * d.tf;
            switch (type)
            {
                case ESectionType.eIShape:
                    return new List<double[]> { new[] { 0, (d.h - d.tf) / 2, d.b, d.tf }, new[] { 0, -(d.h - d.tf) / 2, d.b, d.tf }, new[] { 0, 0, d.tw, web } };
                case ESectionType.eIShapeDOUBLET:
                    return new List<double[]> { new[] { 0, (d.h + d.tf1) / 2, d.b1, d.tf1 }, new[] { 0, -(d.h + d.tf2) / 2, d.b2, d.tf2 }, new[] { 0, 0, d.tw, d.h } };
                case ESectionType.eTShape:
                case ESectionType.eTSection:
                    return new List<double[]> { new[] { 0, d.h - d.tf / 2, d.b, d.tf }, new[] { 0, (d.h - d.tf) / 2, d.tw, d.h - d.tf } };
                case ESectionType.eCSection:
                    return new List<double[]> { new[] { d.b / 2, (d.h - d.tf) / 2, d.b, d.tf }, new[] { d.b / 2, -(d.h - d.tf) / 2, d.b, d.tf }, new[] { d.tw / 2, 0, d.tw, web } };
                case ESectionType.eBox:
                    return new List<double[]> { new[] { 0, (d.h - d.tf) / 2, d.b, d.tf }, new[] { 0, -(d.h - d.tf) / 2, d.b, d.tf },
                        new[] { (d.b - d.tw) / 2, 0, d.tw, web }, new[] { -(d.b - d.tw) / 2, 0, d.tw, web } };
                case ESectionType.eRectangular:
                    return new List<double[]> { new[] { 0, 0, d.b, d.h } };
                case ESectionType.eRBRectangular:
                    return d.t <= 0 ? new List<double[]> { new[] { 0, 0, d.b, d.h } }
                        : new List<double[]> { new[] { 0, (d.h - d.t) / 2, d.b, d.t }, new[] { 0, -(d.h - d.t) / 2, d.b, d.t },
                            new[] { (d.b - d.t) / 2, 0, d.t, d.h - 2 * d.t }, new[] { -(d.b - d.t) / 2, 0, d.t, d.h - 2 * d.t } };
                default:
                    return null;
            }
        }
    }

    /// <summary>How a parametric section stands in its type: its rotation about the bar axis [rad].</summary>
    public class REXSectionParamDescription
    {
        public double Angle { get; set; }
    }

    /// <summary>Dimensions of a parametric section [m]; the names are the SMX ones.</summary>
    public class REXSectionParamDimensions
    {
        public double h { get; set; }
        public double b { get; set; }
        public double tw { get; set; }
        public double tf { get; set; }
        public double d { get; set; }
        public double t { get; set; }
        public double b1 { get; set; }
        public double b2 { get; set; }
        public double tf1 { get; set; }
        public double tf2 { get; set; }
        public double h1 { get; set; }
        public double h2 { get; set; }
        public double l1 { get; set; }
        public double l2 { get; set; }
        public double P1_L { get; set; }
        public double P1_T { get; set; }
        public double P2_L { get; set; }
        public double P2_T { get; set; }
        public double P3_L { get; set; }
        public double P3_T { get; set; }
        public double P4_L { get; set; }
        public double P4_T { get; set; }
    }

    /// <summary>Characteristics of a section: area [m2], torsion constant and second moments [m4].</summary>
    public class REXSectionParamCharacteristics
    {
        public double A { get; set; }
        public double Ix { get; set; }
        public double Iy { get; set; }
        public double Iz { get; set; }
    }
}
