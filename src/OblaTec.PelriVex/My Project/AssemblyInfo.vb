Imports System.Runtime.CompilerServices

<Assembly: InternalsVisibleTo("OblaTecPelriVex.Tests")>
