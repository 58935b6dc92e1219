// The unit tests reach the internal S/MIME helper.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Nortavex.Connectivity.Mime.Tests")]
