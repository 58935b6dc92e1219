
/*
 * CSV reader whose file comes from an IRetrieveDataFile instead of a fixed path, and which can
 * chain through several stored exchange files. Open loads the data before base.Open, because
 * base.Open needs m_Path. When Read reaches the end of a file that was stored or already waiting
 * on the server, and every record was confirmed, it moves to the next exchange and keeps reading.
 * A freshly requested file ends the chain. Close confirms the exchange only when all records were
 * confirmed.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.ImportReaders
{
#pragma warning disable 0618
   public class ShopCustomerReader : CsvFileReader
   {
      IRetrieveDataFile m_RetrieveShopData ;

      public ShopCustomerReader(EShopConnectorHelper connection, string remoteFileName, DataExchangeRecord state)
         : this(new RetrieveDataFile(connection, state, remoteFileName, ".csv"))
      {
      }

      public ShopCustomerReader(IRetrieveDataFile retrieveDataFile)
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

      public override IShopData Read()
      {
         var shopData = base.Read();

         // Read next file
         if (shopData == null && m_RetrieveShopData.ReadExistingData && AllDataConfirmed) 
         {
            ProgressChanged(new ProgressEventArgs(0, new LocalizableMessage("ShopServerProcessesData", "Retrieving shop data ...")));
            // base.Close only closes the CSV reader; LoadNext does the confirming itself.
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

#pragma warning restore 0618
}
