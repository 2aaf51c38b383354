using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("Autodesk.SMX")]
[assembly: InternalsVisibleTo("Autodesk.SMX.RvtNewAM")]
