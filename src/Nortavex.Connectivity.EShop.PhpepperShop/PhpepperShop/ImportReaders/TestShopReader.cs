/*
 * Plain CSV reader over a given local file path that adds nothing else.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.ImportReaders
{
   public class TestShopReader : CsvFileReader
   {
      public TestShopReader(string path) : base(path)
      {

      }
   }
}
