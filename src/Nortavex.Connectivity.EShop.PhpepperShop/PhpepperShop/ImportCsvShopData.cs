/*
 * Read-only IShopData view over a CSV reader. Every read goes live to the reader's current record,
 * so values change as the caller advances the reader. Both setters throw NotSupportedException.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop
{
    using System;

    using LumenWorks.Framework.IO.Csv;

    public class ImportCsvShopData : IShopData
    {
        private CsvReader m_Reader;

        public ImportCsvShopData(CsvReader reader)
        {
            m_Reader = reader;
        }

        #region Implementation of IShopData

        /// <summary>
        /// Set or Get the data value by index
        /// </summary>
        public string this[int i]
        {
            get
            {
                // The index goes straight to the reader, so range checking is left to the reader.
                return m_Reader[i];
            }
            set
            {
                throw new NotSupportedException();
            }
        }

        /// <summary>
        /// Set or Get the data value by the name
        /// </summary>
        public string this[string name]
        {
            get
            {
                // The name is checked first, so a missing column gives an ArgumentException that
                // names the column and the field count.
                if (m_Reader.GetFieldIndex(name) < 0)
                {
                    throw new ArgumentException(
                        String.Format("Name [{0}] is not found in the imported collection. Collection has [{1}] elements.",
                                      name, m_Reader.FieldCount));
                }
                return m_Reader[name];
            }
            set
            {
                throw new NotSupportedException();
            }
        }

        #endregion
    }
}
