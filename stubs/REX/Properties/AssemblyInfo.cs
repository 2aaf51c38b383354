// The framework replacement's version: its major number is the framework version the parts are dedicated to.
[assembly: System.Reflection.AssemblyVersion("2027.0.0.0")]
