using System.Collections.Generic;
using Autodesk.SMX.Core;

namespace Autodesk.Revit.DB
{
    /// <summary>
    /// A list of XYZ points with array-style helpers.
    /// </summary>
    internal class XYZArray : List<XYZ>
    {
        public XYZArray()
        {
        }

        public XYZArray(IList<XYZ> array)
        {
            AddRange(array);
        }

        public XYZ First
        {
            get { return this[0]; }
            set { this[0] = value; }
        }

        public XYZ Last
        {
            get { return this[Count - 1]; }

            set { this[Count - 1] = value; }
        }

        public virtual void Append(XYZ item)
        {
            Add(item);
        }

        new public void Clear()
        {
            base.Clear();
        }

        public virtual void Insert(XYZ item, int index)
        {
            Insert(index, item);
        }

        public virtual bool IsEmpty
        {
            get { return Count == 0; }
        }

        public virtual int Size
        {
            get { return Count; }
        }

        public virtual XYZ get_Item(int index)
        {
            return this[index];
        }

        public virtual void set_Item(int index, XYZ item)
        {
            this[index] = item;
        }

        //=======================================================

        /// <summary>
        /// Sort the XYZ elements from smallest to highest value on the axis of X
        /// </summary>
        public void SortByX()
        {
            Sort(
                (a, b) =>
                    (REXGeometry.IsEqual(a.X, b.X)) ? 0 :
                        ((a.X < b.X) ? -1 : 1)
            );
        }

        /// <summary>
        /// Sort the XYZ elements from smallest to highest value on the axis of Y
        /// </summary>
        public void SortByY()
        {
            Sort(
                (a, b) =>
                    (REXGeometry.IsEqual(a.Y, b.Y)) ? 0 :
                        ((a.Y < b.Y) ? -1 : 1)
            );
        }

        /// <summary>
        /// Sort the XYZ elements from smallest to highest value on the axis of Z
        /// </summary>
        public void SortByZ()
        {
            Sort(
                (a, b) =>
                    (REXGeometry.IsEqual(a.Z, b.Z)) ? 0 :
                        ((a.Z < b.Z) ? -1 : 1)
            );
        }
    }
}
