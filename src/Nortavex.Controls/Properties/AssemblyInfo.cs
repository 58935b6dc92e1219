using System.Runtime.CompilerServices;

// The tests drive the internal list views (grid, tree, cards) as the explorer does.
[assembly: InternalsVisibleTo("Nortavex.Controls.Tests")]
