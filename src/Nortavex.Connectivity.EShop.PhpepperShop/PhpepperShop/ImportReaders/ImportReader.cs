/*
 * Base for record readers that track progress. Open resets the counters and requires a path, Read
 * advances m_CurrentIndex, and Confirm marks the current record as done. Dispose runs through the
 * virtual Close, so a subclass's Close logic also runs on dispose.
 */
using System;
using System.Diagnostics;

namespace Nortavex.Connectivity.EShop.PhpepperShop.ImportReaders
{
   public abstract class ImportReader<T> : IDisposable
      where T : class
   {
      protected string m_Path;
      
      protected int m_TotalCount;
      protected int m_CurrentIndex;
      protected int m_ConfirmedIndex;

      public abstract T Read();

      public event EventHandler<ProgressEventArgs> OnProgressChanged;

      protected void ProgressChanged(ProgressEventArgs args)
      {
         OnProgressChanged?.Invoke(this, args);
      }

      public virtual void Open()
      {
         m_TotalCount = 0;
         m_ConfirmedIndex = -1;
         m_CurrentIndex = -1;

         if (string.IsNullOrEmpty(m_Path))
            throw new InvalidOperationException("Reader requires a valid file name");

         ProgressChanged(new ProgressEventArgs(0.0, new LocalizableMessage("DateProcessing", "Parsing data...")));
      }

      public virtual void Close()
      {
      }

      public virtual int TotalCount
      {
         get { return m_TotalCount; }
      }

      public virtual void Confirm()
      {
         m_ConfirmedIndex = m_CurrentIndex;
      }

      /// <summary>
      /// True once the last record is confirmed: with 3 records, confirming index 2 gives 2 == 3-1.
      /// With no records it is true right after Open, since -1 == 0-1.
      /// </summary>
      public bool AllDataConfirmed
      {
         get { return m_ConfirmedIndex == m_TotalCount-1; }
      }

      public virtual void Dispose()
      {
         Close();
      }

      protected static TraceSource ts = new TraceSource("Connectivity.EShop");
   }
}
