/*
 * Writes the buffered CSV rows to a local file on Flush instead of sending them to the shop; an
 * empty buffer creates no file and only logs.
 */
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.IO;

namespace Nortavex.Connectivity.EShop.PhpepperShop.ExportWriters
{
    [SuppressMessage("Microsoft.Design", "CA1063:ImplementIDisposableCorrectly", Justification = "Sealed class, so no issue")]
    public class TestWriter : ExportWriter
    {
        private string m_Path;

        public TestWriter(string path)
        {
            m_Path = path;
        }

        public override void Flush()
        {
            if (m_Content.Length > 0)
            {
                // WriteAllText replaces any existing file at the path.
                File.WriteAllText(m_Path, m_Content.ToString());
            }
            else
            {
                ts.TraceEvent(TraceEventType.Information, 0, "There are no data to export. File {0} has not been created", m_Path);
            }
        }
    }
}
