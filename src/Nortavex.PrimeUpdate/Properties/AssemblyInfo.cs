using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

[assembly: AssemblyTitle("Nortavex.PrimeUpdate")]
[assembly: AssemblyProduct("Nortavex.PrimeUpdate")]
[assembly: ComVisible(false)]
[assembly: AssemblyVersion("1.0.0.0")]
[assembly: AssemblyFileVersion("1.0.0.0")]
[assembly: InternalsVisibleTo("Nortavex.PrimeUpdate.Tests")]
