using System;
using System.Linq;
using System.Collections.Generic;
using Autodesk.SMX.RSA.ElementUtils;
using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Schema;
using System.Windows.Media.Media3D;

namespace Autodesk.SMX.RSA
{
    public class SMXImporter : RobotAccess
    {
        #region Public interface

        /// <summary>SMX importer strategy.</summary>
        internal SMXImportStrategy ImportStrategy { get { return (SMXImportStrategy)_strategy; } }

        private bool _old_RSA_Interactive = true;

        /// <summary>A constructor for case when the model has to be set in another way (from SMX ie.).</summary>
        /// <param name="smxInput">An imported model.</param>
        /// <param name="robotApp">Initialized Robot application.</param>
        /// <param name="observer">Returned result observer.</param>
        public SMXImporter(Core.Model smxInput, RobotOM.RobotApplication robotApp, Core.IObserver observer) : base(robotApp)
        {
            _old_RSA_Interactive = RSA_Interactive; RSA_Interactive = false;
            Init(smxInput, false, observer);
        }

        #endregion Public interface
        #region Implementation

        private void Init(Core.Model smxInput, bool clearAllRsaLabels, Core.IObserver observer)
        {
            _strategy = new SMXImportStrategy(smxInput, new SessionData(), this, observer, clearAllRsaLabels);
        }

        public override void Dispose()
        {
            RSA_Interactive = _old_RSA_Interactive;
            base.Dispose();
        }

        #endregion Implementation
        #region Import

        /// <summary>
        /// Imports the SMX model into RSA.
        /// </summary>
        /// <param name="ignoreIncomingUserIds">User IDs will be ignored in favor of the RSA IDs when set to 'true'.</param>
        /// <param name="nodesNumbersDestinationRestriction">List of nodes that should be updated. If null, anything may be updated.</param>
        /// <param name="objNumbersDestinationRestriction">List of bars that should be updated. If null, anything may be updated.</param>
        public ETransferResult ImportFromSMX(bool ignoreIncomingUserIds = false,
                                             List<long>? nodesNumbersDestinationRestriction = null,
                                             List<long>? objNumbersDestinationRestriction = null,
                                             UpdateAspectSelection? aspectSelection = null)
        {
            return ImportStrategy.ImportFromSMX(ignoreIncomingUserIds, nodesNumbersDestinationRestriction, objNumbersDestinationRestriction, aspectSelection);
        }

        #endregion Import
    }
}
