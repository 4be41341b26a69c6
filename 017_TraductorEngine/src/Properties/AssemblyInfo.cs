using System.Reflection;

// TradEngine's constructor traces the version and this copyright.
[assembly: AssemblyTitle("TraductorEngine")]
[assembly: AssemblyCopyright("Copyright © 2020")]
[assembly: AssemblyVersion("1.0.0.0")]
