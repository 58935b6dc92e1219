/*
 * XML file reader whose records are all the BESTELLUNG elements in the file.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.ImportReaders
{
   public class FileSalesDocumentReader : XmlFileReader
   {
      public FileSalesDocumentReader(string path) : base(path)
      {
         
      }

      protected override string ElementName => "BESTELLUNG";
   }

}
