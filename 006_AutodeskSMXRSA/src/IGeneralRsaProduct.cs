using System;
using RobotOM;

namespace Autodesk.SMX.RSA
{
    /// <summary>
    /// Allows the driver to work with any of the RSA products.
    /// </summary>
    interface IGeneralRsaProduct : IDisposable
    {
        RobotProjectPreferences ProjectPreferences { get; }

        string ExeDirectory { get; }

        IRobotStructure Structure { get; }

        IRobotComponentFactory CmpntFactory { get; }

        IRobotCalcEngine CalcEngine { get; }

        bool Interactive { get; set; }

        bool SupportsRdim { get; }

        void NewProject();

        void LoadRtd(string rtdFile);

        void SaveRtdAs(string rtdFile);

        string GetProgramVersion();
    }
}
