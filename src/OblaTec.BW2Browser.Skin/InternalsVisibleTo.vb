' The part's tests reach its Friend members (My.Resources).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("OblaTecBW2BrowserSkin.Tests")>
