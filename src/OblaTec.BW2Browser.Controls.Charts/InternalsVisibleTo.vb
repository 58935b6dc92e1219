' The part's tests reach its Friend members (node values, draw areas).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("OblaTecBW2BrowserControlsCharts.Tests")>
