// The unit tests reach the internal scheduler manager, which the calendar control builds on.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Nortavex.Controls.Scheduling.Tests")]
