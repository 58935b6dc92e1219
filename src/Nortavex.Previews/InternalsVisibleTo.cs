// The unit tests reach the internal previewers.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Nortavex.Previews.Tests")]
