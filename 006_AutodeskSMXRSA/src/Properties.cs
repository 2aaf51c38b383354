using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("Autodesk.SMX.RSA.Tests")]
