/*
 * A validation message pairs a Messages code and an inherited severity Type with the elements it
 * concerns. It renders as e.g. "Error: ZeroLenBar: SMX:Bar(12),Panel(7)".
 */
using Autodesk.SMX.Core;
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.SMX.Core.Schema;

namespace Autodesk.SMX.Tools.Validation
{
    public class ValidatorMessage : Message
    {
        public List<Element> SmxElements { get; private set; }
        public Messages Message { get; private set; }

        public ValidatorMessage(Messages message, MessageType messageType, IEnumerable<Element> smxElements)
        {
            Message = message;
            Type = messageType;
            // The sequence is copied into a new list, so later changes to the source collection do
            // not alter the message.
            SmxElements = new List<Element>(smxElements);
        }

        public ValidatorMessage(Messages message, MessageType messageType)
            : this(message, messageType, new Element[0])
        {
        }

        public override string ToString()
        {
            return $"{Type}: {Message}: SMX:{GetElemsDesc()}";
        }

        private object GetElemsDesc()
        {
            // Aggregate starts from an empty string and adds a comma only once the accumulator is
            // non-empty. An empty list gives "", and two elements give "Bar(1),Bar(2)".
            return SmxElements.Select(e => GetElemDesc(e)).Aggregate("", (acc, s) => acc + (acc == "" ? "" : ",") + s);
        }

        private object GetElemDesc(Element e)
        {
            return $"{e.GetType().Name}({e.Id})";
        }

        public enum Messages
        {
            NoMaterialAssignedForBar,
            IncorrectMaterialAssignedForBar,
            IncorrectMaterialAssignedForPanel,
            OverlappingBars,
            NoPanelSectionAssignedForPanel,
            NoSectionAssignedForBar,
            IncorrectSectionAssignedForBar,
            ZeroLenBar,
            ZeroPanelThickness,
            WrongMaterialPoissonCoefficient,
            WrongMaterialYoungModulus,
            NoLoads,
            NoLoadCases,
            ZeroLenLinearLoad,
            UnsupportedStructure,
            UnsupportedPartOfStructure,
            NoAnalyticalModel,
            IncorrectAreaLoadBoundary,
            IncorrectPanelArea,
            TaperedSectionTransferedAsNonTapered,
            NonSupportedSectionAssignedForBar,
            SectionWithIncompletedInformationIsAssignedForBar,
            SectionWithNoPropertiesIsAssignedForBar,
            IncorrectPanelSectionAssignedForPanel,
            IncorrectThicknessInPanelSection
        }
    }
}
