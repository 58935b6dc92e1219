/*
 * Loads a whole XML file into memory and serves every element named ElementName, at any depth, as
 * one record in document order. Read pre-increments the index from -1, so the first call returns
 * element 0, and calls past the end return null.
 */
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Nortavex.Connectivity.EShop.PhpepperShop.ImportReaders
{
   public abstract class XmlFileReader : ImportReader<XElement>
   {
      IList<XElement> m_Elements;

      protected abstract string ElementName { get; }

      public XmlFileReader(string path)
      {
         m_Path = path;
      }

      public override void Open()
      {
         base.Open();

         XDocument docOrders = XDocument.Load(m_Path);

         m_Elements = docOrders.Descendants(ElementName).ToList();
         m_TotalCount = m_Elements.Count();

         ts.TraceEvent(TraceEventType.Information, 0, "Importing {0} records from file {1}", m_TotalCount, Path.GetFileName(m_Path));
      }

      public override XElement Read()
      {
         ++m_CurrentIndex;
         if (m_CurrentIndex < m_Elements.Count)
            return m_Elements[m_CurrentIndex];
         else    
            return null;
      }
   } 
}
