using System.Reflection;
using System.Runtime.InteropServices;

[assembly: AssemblyTitle("WinSocket")]
[assembly: AssemblyProduct("fenvaLio WinSocket")]
[assembly: AssemblyCopyright("Copyright © fenvaLio")]
[assembly: ComVisible(false)]
[assembly: AssemblyVersion("1.5.0.0")]
[assembly: AssemblyFileVersion("1.5.0.0")]
