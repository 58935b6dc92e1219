' The unit tests reach the Friend helpers (table internals, caches, script commands).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("OblaTecBW2Browser.Tests")>
