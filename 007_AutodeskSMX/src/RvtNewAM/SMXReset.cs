/*
 * Checks for and removes the SMX model stored in the project's extensible storage, which is the
 * data the exporter and importer read and write.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.SMX.Core;
using System;


namespace Autodesk.SMX.RvtNewAM
{
    public class SMXReset : RevitAccess
    {

        public SMXReset(Document document, IObserver observer)
            : base(document, observer)
        {

        }

        public Boolean IsEmbededSMXData()
        {
             return ProjectInfo.IsRevitExtensibleStorageParameter();
        }

        public void  RemoveEmbededSMXData()
        {
            ProjectInfo.RemoveRevitExtensibleStorageParameter(); 
        }

    }
}
