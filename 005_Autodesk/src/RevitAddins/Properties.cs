namespace RevitAddins {

    /// <summary>
    /// Versioning properties.
    /// </summary>
    internal class Properties {
        /// <summary>
        /// Version - Major
        /// </summary>
        public const string Major = "2027";
        /// <summary>
        /// Version - Minor
        /// </summary>
        public const string Minor = "0";
        /// <summary>
        /// Version - Patch
        /// </summary>
        public const string Patch = "0";
        /// <summary>
        /// Version - Compilation
        /// </summary>
        public const string Compilation = "5400";
        /// <summary>
        /// Version - Version (Major.Minor.Patch.Compilation)
        /// </summary>
        public const string Version = "2027.0.0.5400";
        /// <summary>
        /// Version - AssemblyVersion (Major.0.0.0)
        /// </summary>
        public const string AssemblyVersion = "2027.0.0.0";
        /// <summary>
        /// Copyright - Company
        /// </summary>
        public const string Company = "Autodesk, Inc.";
        /// <summary>
        /// Copyright - Copyright
        /// </summary>
        public const string Copyright = "Copyright © 2026 Autodesk, Inc. All rights reserved.";
        /// <summary>
        /// Copyright - Trademark
        /// </summary>
        public const string Trademark = "Autodesk, Inc.";
    }    
}
