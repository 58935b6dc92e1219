/*
 * XML counterpart of the customer reader: each BESTELLUNG element is a record, the file is
 * supplied by an IRetrieveDataFile, and Open loads it before the base class parses it. At the end
 * of a file, if the data was stored or already waiting on the server and every element was
 * confirmed, Read confirms that exchange, loads the next one and reads on recursively. Dispose
 * runs through Close, so a fully confirmed exchange is confirmed there as well.
 */
using System.Xml.Linq;

namespace Nortavex.Connectivity.EShop.PhpepperShop.ImportReaders
{
   public class ShopSalesDocumentReader : FileSalesDocumentReader
   {
      IRetrieveDataFile m_RetrieveShopData;

      public ShopSalesDocumentReader(EShopConnectorHelper connection, string remoteFileName, DataExchangeRecord state)
         : this(new RetrieveDataFile(connection, state, remoteFileName, ".xml"))
      {
      }

      public ShopSalesDocumentReader(IRetrieveDataFile retrieveDataFile)
         : base(null)
      {
         m_RetrieveShopData = retrieveDataFile;
      }

      public override void Open()
      {
         ProgressChanged(new ProgressEventArgs(0, new LocalizableMessage("ShopServerProcessesData", "Retrieving shop data ...")));

         m_RetrieveShopData.Load();
         m_Path = m_RetrieveShopData.TemporaryFilePath;
         base.Open();
      }

      public override void Close()
      {
         base.Close();

         if (AllDataConfirmed)
            m_RetrieveShopData.Confirm();
      }

      public override XElement Read()
      {
         var shopData = base.Read();

         // Read next file
         if (shopData == null && m_RetrieveShopData.ReadExistingData && AllDataConfirmed)
         {
            ProgressChanged(new ProgressEventArgs(0, new LocalizableMessage("ShopServerProcessesData", "Retrieving shop data ...")));
            base.Close();
            m_RetrieveShopData.LoadNext();
            m_Path = m_RetrieveShopData.TemporaryFilePath;
            base.Open();
            shopData = Read();
         }
         return shopData;
      }

      public override void Dispose()
      {
         base.Dispose();
         m_RetrieveShopData?.Dispose();
      }
   }
}
