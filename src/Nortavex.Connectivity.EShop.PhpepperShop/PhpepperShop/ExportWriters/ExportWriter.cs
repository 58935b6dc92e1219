/*
 * Collects shop rows into a text buffer: the first Write puts a header line before the first row,
 * and each row ends with a newline. Subclasses decide in Flush where the buffer goes and report
 * progress through ProgressChanged.
 */
using System;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Text;

namespace Nortavex.Connectivity.EShop.PhpepperShop.ExportWriters
{
    [SuppressMessage("Microsoft.Design", "CA1063:ImplementIDisposableCorrectly", Justification = "Sealed class, so no issue")]
    public abstract class ExportWriter : IDisposable
    {
        public event EventHandler<ProgressEventArgs> OnProgressChanged;
        protected StringBuilder m_Content;

        public ExportWriter()
        {
            m_Content = new StringBuilder();
        }

        public virtual void Write(ShopData data)
        {
            // An empty buffer marks the first row, so the header is written once per writer, taken
            // from the first row's data.
            if (m_Content.Length == 0)
            {
                data.AppendHeader(m_Content);
                m_Content.Append("\n");
            }

            data.Append(m_Content);
            m_Content.Append("\n");
        }

        public virtual void Flush()
        {
        }

        #region Diagnostics

        protected static readonly TraceSource ts = new TraceSource("Connectivity.EShop");

        #endregion

        protected void ProgressChanged(ProgressEventArgs args)
        {
            if (this.OnProgressChanged != null)
            {
                OnProgressChanged(this, args);
            }
        }

        public virtual void Dispose()
        {
           
        }
    }
}
