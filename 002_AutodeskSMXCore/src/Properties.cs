using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("Autodesk.SMX")]
[assembly: InternalsVisibleTo("Autodesk.SMX.RST")]
[assembly: InternalsVisibleTo("Autodesk.SMX.RvtNewAM")]
[assembly: InternalsVisibleTo("Autodesk.SMX.Core.Tests")]
