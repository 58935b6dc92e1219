/*
 * Reads a semicolon-separated file with a header row and hands out each record as an
 * ImportCsvShopData built on the shared CsvReader. Open must run before Read. Close disposes the
 * reader and can be called more than once.
 */
using LumenWorks.Framework.IO.Csv;
using System.Diagnostics;
using System.IO;
using System.Linq;

namespace Nortavex.Connectivity.EShop.PhpepperShop.ImportReaders
{   
	public class CsvFileReader : ImportReader<IShopData>
	{
      protected const char CsvSeparator = ';';
      protected const char CsvTextQualifier = '"';
      protected const char CsvEscape = '\\';
      protected const char CsvComment = '#';

      protected CsvReader m_CsvReader;

      public CsvFileReader(string path)
      {
         m_Path = path;
      }
   
      public override void Open()
      {
         base.Open();

         // The total is the count of physical lines minus the header, so it equals the record
         // count only when each record fills one line.
         m_TotalCount = File.ReadLines(m_Path).Count() - 1; // -1 for header
         ts.TraceEvent(TraceEventType.Information, 0, "Importing {0} records from file {1}", m_TotalCount, Path.GetFileName(m_Path));
         m_CsvReader = new CsvReader(new StreamReader(m_Path), 
                                     true, 
                                     CsvSeparator, 
                                     CsvTextQualifier, CsvEscape,CsvComment,
                                     ValueTrimmingOptions.None);
      }
 
      public override void Close()
      {
         if(m_CsvReader != null)
         {
            m_CsvReader.Dispose();
            m_CsvReader = null;
         }
      }

      /// <summary>
      /// Returns null once the file is exhausted; each record read advances the index that Confirm
      /// later records.
      /// </summary>
      public override IShopData Read()
      {
         if (m_CsvReader.ReadNextRecord())
         {
            ++m_CurrentIndex;
            return new ImportCsvShopData(m_CsvReader);
         }
         else
            return null;
      }
   }
}
