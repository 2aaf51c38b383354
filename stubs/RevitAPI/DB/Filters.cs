// Stand-in for the CAD host's element collectors and filters.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public abstract class ElementFilter
    {
        public abstract bool PassesFilter(Element element);
    }

    /// <summary>Elements of the class or of a class derived from it.</summary>
    public class ElementClassFilter : ElementFilter
    {
        private readonly Type _type;
        private readonly bool _inverted;

        public ElementClassFilter(Type type) : this(type, false) { }

        public ElementClassFilter(Type type, bool inverted)
        {
            _type = type;
            _inverted = inverted;
        }

        public override bool PassesFilter(Element element) => element != null && _type.IsInstanceOfType(element) != _inverted;
    }

    /// <summary>Element types, or with inverted all other elements.</summary>
    public class ElementIsElementTypeFilter : ElementClassFilter
    {
        public ElementIsElementTypeFilter(bool inverted) : base(typeof(ElementType), inverted) { }
    }

    public class ElementCategoryFilter : ElementFilter
    {
        private readonly ElementId _categoryId;

        public ElementCategoryFilter(BuiltInCategory category) : this(new ElementId((long)category)) { }

        public ElementCategoryFilter(ElementId categoryId)
        {
            _categoryId = categoryId;
        }

        public override bool PassesFilter(Element element) => element?.Category != null && element.Category.Id == _categoryId;
    }

    public class ElementDesignOptionFilter : ElementFilter
    {
        private readonly ElementId _designOptionId;

        public ElementDesignOptionFilter(ElementId designOptionId)
        {
            _designOptionId = designOptionId;
        }

        public override bool PassesFilter(Element element) => element != null && element.DesignOptionId == _designOptionId;
    }

    public abstract class ElementLogicalFilter : ElementFilter
    {
        protected IList<ElementFilter> Filters { get; }

        protected ElementLogicalFilter(IList<ElementFilter> filters)
        {
            Filters = new List<ElementFilter>(filters);
        }
    }

    public class LogicalOrFilter : ElementLogicalFilter
    {
        public LogicalOrFilter(IList<ElementFilter> filters) : base(filters) { }

        public LogicalOrFilter(ElementFilter filter1, ElementFilter filter2) : base(new[] { filter1, filter2 }) { }

        public override bool PassesFilter(Element element) => Filters.Any(f => f.PassesFilter(element));
    }

    /// <summary>The elements of a document passing all the filters applied to the collector, in id order.</summary>
    public class FilteredElementCollector : IEnumerable<Element>
    {
        private readonly Document _document;
        private readonly List<ElementFilter> _filters = new List<ElementFilter>();

        public FilteredElementCollector(Document document)
        {
            // A null document gives an ArgumentException here, where Revit throws its
            // ArgumentNullException.
            _document = document ?? throw new Exceptions.ArgumentException("The document is null.");
        }

        /// <summary>The elements shown in a view: model elements (not types, not views); a plan shows those on its level and those on no level.</summary>
        public FilteredElementCollector(Document document, ElementId viewId) : this(document)
        {
            // Only the element's kind and level decide what this stub collects for a view, while
            // Revit collects what the view actually shows, taking visibility, cropping and
            // view-specific elements into account.
            if (!(document.GetElement(viewId) is View view))
                throw new Exceptions.ArgumentException("The view " + viewId + " is not in the document.");
            Level level = view.GenLevel;
            WherePasses(new ElementClassFilter(typeof(ElementType), true));
            WherePasses(new ElementClassFilter(typeof(View), true));
            if (level != null)
                WherePasses(new PredicateFilter(e => e.LevelId == ElementId.InvalidElementId || e.LevelId == level.Id));
        }

        private sealed class PredicateFilter : ElementFilter
        {
            private readonly Func<Element, bool> _test;

            public PredicateFilter(Func<Element, bool> test)
            {
                _test = test;
            }

            public override bool PassesFilter(Element element) => element != null && _test(element);
        }

        public FilteredElementCollector OfClass(Type type) => WherePasses(new ElementClassFilter(type));

        public FilteredElementCollector WherePasses(ElementFilter filter)
        {
            _filters.Add(filter);
            return this;
        }

        public FilteredElementCollector WhereElementIsNotElementType() => WherePasses(new ElementClassFilter(typeof(ElementType), true));

        public IList<Element> ToElements() => this.ToList();

        public ICollection<ElementId> ToElementIds() => this.Select(e => e.Id).ToList();

        public int GetElementCount() => this.Count();

        /// <summary>
        /// With no filter applied, every element of the document passes here, whereas Revit throws
        /// when a collector without any filter is iterated.
        /// </summary>
        public IEnumerator<Element> GetEnumerator() =>
            _document.Elements.Where(e => _filters.All(f => f.PassesFilter(e))).ToList().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
