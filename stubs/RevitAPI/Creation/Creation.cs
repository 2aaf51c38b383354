// Stand-in for the CAD host's creation objects (Autodesk.Revit.Creation): family instances, groups, boundary conditions, reference planes, plain containers.
using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;

namespace Autodesk.Revit.Creation
{
    public class Application
    {
        internal Application() { }

        public CategorySet NewCategorySet() => new CategorySet();

        public ElementSet NewElementSet() => new ElementSet();

        public CurveArray NewCurveArray() => new CurveArray();

        public Options NewGeometryOptions() => new Options();

        public IntersectionResultArray NewIntersectionResultArray() => new IntersectionResultArray();

        public InstanceBinding NewInstanceBinding(CategorySet categories) => new InstanceBinding(categories);
    }

    public class Document
    {
        private readonly Autodesk.Revit.DB.Document _document;

        internal Document(Autodesk.Revit.DB.Document document)
        {
            _document = document;
        }

        /// <summary>A group of the given elements, of a new group type.</summary>
        public Group NewGroup(ICollection<ElementId> elementIds) => Group.Create(_document, elementIds);

        public FamilyInstance NewFamilyInstance(XYZ location, FamilySymbol symbol, Level level, StructuralType structuralType) =>
            FamilyInstance.Create(_document, symbol, level, structuralType, location, null);

        public FamilyInstance NewFamilyInstance(Curve curve, FamilySymbol symbol, Level level, StructuralType structuralType) =>
            FamilyInstance.Create(_document, symbol, level, structuralType, null, curve);

        public BoundaryConditions NewPointBoundaryConditions(Reference reference,
            TranslationRotationValue xTranslation, double xTranslationSpringModulus,
            TranslationRotationValue yTranslation, double yTranslationSpringModulus,
            TranslationRotationValue zTranslation, double zTranslationSpringModulus,
            TranslationRotationValue xRotation, double xRotationSpringModulus,
            TranslationRotationValue yRotation, double yRotationSpringModulus,
            TranslationRotationValue zRotation, double zRotationSpringModulus) =>
            BoundaryConditions.Create(_document, reference, BoundaryConditionsType.Point,
                new[] { xTranslation, yTranslation, zTranslation, xRotation, yRotation, zRotation },
                new[] { xTranslationSpringModulus, yTranslationSpringModulus, zTranslationSpringModulus, xRotationSpringModulus, yRotationSpringModulus, zRotationSpringModulus });

        public BoundaryConditions NewLineBoundaryConditions(Reference reference,
            TranslationRotationValue xTranslation, double xTranslationSpringModulus,
            TranslationRotationValue yTranslation, double yTranslationSpringModulus,
            TranslationRotationValue zTranslation, double zTranslationSpringModulus,
            TranslationRotationValue xRotation, double xRotationSpringModulus) =>
            BoundaryConditions.Create(_document, reference, BoundaryConditionsType.Line,
                new[] { xTranslation, yTranslation, zTranslation, xRotation },
                new[] { xTranslationSpringModulus, yTranslationSpringModulus, zTranslationSpringModulus, xRotationSpringModulus });

        public BoundaryConditions NewAreaBoundaryConditions(Reference reference,
            TranslationRotationValue xTranslation, double xTranslationSpringModulus,
            TranslationRotationValue yTranslation, double yTranslationSpringModulus,
            TranslationRotationValue zTranslation, double zTranslationSpringModulus) =>
            BoundaryConditions.Create(_document, reference, BoundaryConditionsType.Area,
                new[] { xTranslation, yTranslation, zTranslation },
                new[] { xTranslationSpringModulus, yTranslationSpringModulus, zTranslationSpringModulus });

        /// <summary>
        /// pView is ignored in this stub; the host uses it as the view the reference plane is
        /// created in.
        /// </summary>
        public ReferencePlane NewReferencePlane2(XYZ bubbleEnd, XYZ freeEnd, XYZ thirdPnt, View pView)
        {
            if (bubbleEnd.IsAlmostEqualTo(freeEnd) || (freeEnd - bubbleEnd).CrossProduct(thirdPnt - bubbleEnd).IsZeroLength())
                throw new Autodesk.Revit.Exceptions.ArgumentException("The three points do not define a plane.");
            return _document.AddElement(new ReferencePlane { BubbleEnd = bubbleEnd, FreeEnd = freeEnd, ThirdPoint = thirdPnt });
        }
    }
}
