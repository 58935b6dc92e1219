/*
 * Holds the documents of one product together with its key and product code; exporters enumerate
 * it, and read the code for CSV rows and log messages and the key for image file names.
 */
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;

namespace Nortavex.Connectivity.EShop.PhpepperShop.Documents
{
    public class ProductDocuments : IEnumerable<Document>
    {
        protected List<Document> documents;

        public ProductKey ProductKey { get; private set; }
        public string ProductCode { get; private set; }
        
        public ProductDocuments(ProductKey productKey, string productCode)
        {
            this.ProductKey = productKey;
            this.ProductCode = productCode;
            this.documents = new List<Document>();
        }
        
        public void Add(Document document)
        {
            this.documents.Add(document);
        }

        /// <summary>
        /// Reads the list size directly; the LINQ Count() that exporters call walks the enumerator
        /// and yields the same number.
        /// </summary>
        public int Count
        {
            get
            {
                return this.documents.Count;
            }
        }

        /// <summary>
        /// Hands out the list's own enumerator, so adding a document while it is being enumerated
        /// makes the List throw.
        /// </summary>
        public IEnumerator<Document> GetEnumerator()
        {
            return this.documents.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return this.documents.GetEnumerator();
        }

        protected static readonly TraceSource ts = new TraceSource("Connectivity.EShop");
    }
}
