using System;
using System.IO;
using Xunit;

// The update services read and write the working directory (version folders, Portals.xml,
// version.txt), so the tests that move it run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Nortavex.PrimeUpdate.Tests
{
    /// <summary>
    /// A fresh temporary folder made the working directory; the old one comes back on Dispose.
    /// </summary>
    internal sealed class TestFolder : IDisposable
    {
        private readonly string previous;

        public TestFolder()
        {
            previous = Directory.GetCurrentDirectory();
            Path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "primeupdate-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path);
            Directory.SetCurrentDirectory(Path);
        }

        public string Path { get; }

        public string Combine(params string[] parts)
        {
            var full = Path;
            foreach (var part in parts)
            {
                full = System.IO.Path.Combine(full, part);
            }

            return full;
        }

        public string Write(string relativePath, string text)
        {
            var full = Combine(relativePath.Split('/'));
            Directory.CreateDirectory(System.IO.Path.GetDirectoryName(full));
            File.WriteAllText(full, text);
            return full;
        }

        public void Dispose()
        {
            Directory.SetCurrentDirectory(previous);
            try
            {
                Directory.Delete(Path, true);
            }
            catch (IOException)
            {
            }
        }
    }
}
