using Autodesk.SMX.RSA.ElementUtils;
using Autodesk.SMX.Core.Schema;
using RobotOM;
using System;

namespace Autodesk.SMX.RSA
{
    internal class SMXStrategy
    {
        protected RobotAccess _robotAccess;

        #region Public members

        public const string SchemaNameSMX = "SMXParametersSchema";
        public const string SchemaParamNameSessionData = "SessionData";
        public const string SchemaParamNameImportedSmx = "ImportedSmx";

        /// <summary>
        /// Observer is notified of any shortcoming during the transfer process.
        /// </summary>
        public Core.IObserver Observer { get; private set; }

        /// <summary>
        /// Access to the awaiting Robot API.
        /// </summary>
        public RobotAccess RobotAccess { get { return _robotAccess; } }

        public RobotNodes Nodes { get; private set; }
        public RobotBars Bars { get; private set; }
        public RobotPanels Panels { get; private set; }
        public RobotLevels Levels { get; private set; }
        public RobotLabels Labels { get; private set; }
        public RobotSupports Supports { get; private set; }
        public RobotSections Sections { get; private set; }
        public RobotMaterials Materials { get; private set; }
        public RobotLoads Loads { get; private set; }
        public RobotRigidLinks RigidLinks { get; private set; }

        #endregion

        #region Constructors

        /// <summary>
        /// A constructor for use on existing running instance of RSA.
        /// Does not open any application.
        /// </summary>
        /// <param name="robotAccess">RobotAccess for RobotApp creation.</param>
        /// <param name="observer">Description of import results and problems will be delivered here.</param>
        public SMXStrategy(RobotAccess robotAccess, Core.IObserver observer)
        {
            _robotAccess = robotAccess;
            Observer = observer;

            Nodes = new RobotNodes(this);
            Bars = new RobotBars(this);
            Panels = new RobotPanels(this);
            Levels = new RobotLevels(this);
            Labels = new RobotLabels(this);
            Supports = new RobotSupports(this);
            Sections = new RobotSections(this);
            Materials = new RobotMaterials(this);
            Loads = new RobotLoads(this);
            RigidLinks = new RobotRigidLinks(this);
        }

        #endregion Constructors

        #region Private members

        internal IRobotStructure Structure { get { return _robotAccess.Structure; } }
        internal IRobotComponentFactory CmpntFactory { get { return _robotAccess.CmpntFactory; } }

        #endregion Private members


        #region Methods

        /// <summary>
        /// Retrieves the last imported smx model from the Robot parameters.
        /// </summary>
        public Core.Model GetEmbededSmxFromParams()
        {
            string smxXml = _robotAccess.GetRobotParameter(SchemaParamNameImportedSmx);

            Core.Model smx;
            if (smxXml != null && smxXml.Length > 0)
            {
                // Import to SMX model
                try
                {
                    smx = Autodesk.SMX.Core.Model.ImportFromXmlString(smxXml);
                }
                catch
                {
                    smx = null;
                }
            }
            else
            {
                return null;
            }
            return smx;
        }

        /// <summary>
        /// Retrieves the last smx session data from the Robot parameters.
        /// </summary>
        /// <returns></returns>
        internal SessionData GetSessionDataFromParams()
        {
            string sessionDataXml = _robotAccess.GetRobotParameter(SchemaParamNameSessionData);
            SessionData sessionData;
            if (sessionDataXml != null && sessionDataXml.Length > 0)
            {
                // Import session data
                try
                {
                    sessionData = SessionData.ImportFromXml(sessionDataXml);
                }
                catch
                {
                    sessionData = null;
                }
            }
            else
            {
                return null;
            }
            return sessionData;
        }
        #endregion
    }
}
