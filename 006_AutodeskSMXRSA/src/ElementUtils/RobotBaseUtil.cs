using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Schema;
using RobotOM;
using System.Windows.Media.Media3D;

namespace Autodesk.SMX.RSA.ElementUtils
{
    /// <summary>
    /// Base of the element utilities: access to the running strategy, progress messages to the observer
    /// (with abort) and conversions shared by the utilities.
    /// </summary>
    internal abstract class RobotBaseUtil
    {
        public const double FEET2METERS = 0.3048;

        /// <summary>Minimal time between two progress messages of one stage [ms].</summary>
        private const int PROGRESS_STEP_INTERVAL = 100;

        protected SMXStrategy _strategy;

        private int declaredTransferElementsCount;
        private int curTickValue;
        private int skippedSteps;

        protected RobotBaseUtil(SMXStrategy strategy)
        {
            _strategy = strategy;
        }

        /// <summary>The strategy when importing.</summary>
        protected SMXImportStrategy Import { get { return (SMXImportStrategy)_strategy; } }

        /// <summary>The strategy when exporting.</summary>
        protected SMXExportStrategy Export { get { return (SMXExportStrategy)_strategy; } }

        #region Progress

        /// <summary>
        /// Tells the observer that the transfer of elements of a type starts; MessageProcessElement may follow.
        /// </summary>
        protected void MessageStartElementsProcess(Type elementType, int count)
        {
            declaredTransferElementsCount = count;
            curTickValue = Environment.TickCount - PROGRESS_STEP_INTERVAL;
            skippedSteps = 0;

            IObserver observer = _strategy.Observer;
            if (observer == null)
                return;
            if (!observer.ShouldContinue())
                throw new ExceptionProcessAbort();
            if (declaredTransferElementsCount > 0)
                observer.Message(ProgressMessage.MessageStartElementsProcess(elementType, count, MessageOriginContext.RobotModification));
        }

        /// <param name="name">A name by which the user can find the element.</param>
        protected void MessageProcessElement(Type elementType, string name)
        {
            IObserver observer = _strategy.Observer;
            if (observer == null)
                return;
            if (!observer.ShouldContinue())
                throw new ExceptionProcessAbort();

            if (Environment.TickCount < curTickValue + PROGRESS_STEP_INTERVAL)
            {
                skippedSteps++;
                return;
            }
            curTickValue = Environment.TickCount;
            observer.Message(ProgressMessage.MessageProcessElement(elementType, name, skippedSteps + 1));
            skippedSteps = 0;
        }

        protected void MessageProcessElement(Type elementType, long id)
        {
            MessageProcessElement(elementType, id.ToString());
        }

        /// <summary>Tells the observer that the transfer of elements of a type is finished.</summary>
        protected void MessageEndElementsProcess(Type elementType)
        {
            IObserver observer = _strategy.Observer;
            if (observer == null)
                return;
            if (!observer.ShouldContinue())
                throw new ExceptionProcessAbort();

            curTickValue = 0;
            skippedSteps = 0;
            if (declaredTransferElementsCount > 0)
                observer.Message(ProgressMessage.MessageEndElementsProcess(elementType));
        }

        #endregion

        #region Conversions

        /// <summary>Moves the coordinates by the offset between the two models.</summary>
        public static void OffsetWithVector(Node node, Point3D offset, ref double[] xyz)
        {
            OffsetWithVector(SMXModel.Node2Point3D(node), offset, ref xyz);
        }

        /// <summary>Moves the coordinates by the offset between the two models.</summary>
        public static void OffsetWithVector(Point3D point, Point3D offset, ref double[] xyz)
        {
            xyz[0] += offset.X;
            xyz[1] += offset.Y;
            xyz[2] += offset.Z;
        }

        public static IEnumerable<T> RobotCollection2Enumerable<T>(IRobotCollection collection)
        {
            for (int i = 1; i <= collection.Count; i++)
                yield return (T)collection.Get(i);
        }

        /// <returns>The items with their 1-based index.</returns>
        public static IEnumerable<Tuple<T, int>> RobotCollection2EnumerableWithIndex<T>(IRobotCollection collection)
        {
            for (int i = 1; i <= collection.Count; i++)
                yield return Tuple.Create((T)collection.Get(i), i);
        }

        public static IEnumerable<string> RobotNamesArray2Enumerable(RobotNamesArray names)
        {
            for (int i = 1; i <= names.Count; i++)
                yield return names.Get(i);
        }

        public static Point3D Node2Point3D(RobotNode node)
        {
            return new Point3D(node.X, node.Y, node.Z);
        }

        public static Point3D RobotGeoPoint3D2Point3D(RobotGeoPoint3D point)
        {
            return new Point3D(point.X, point.Y, point.Z);
        }

        /// <summary>The name without the characters that separate ids in a list (an id is one token).</summary>
        public static string TrimNameToId(string name)
        {
            return new string((name ?? "").Where(c => !char.IsWhiteSpace(c) && !ExternalParameters.ExternalAttributeListSeparators.Contains(c.ToString())).ToArray());
        }

        #endregion
    }
}
