/*
 * One imported record whose fields are read or set by name or by index.
 */
using LumenWorks.Framework.IO.Csv;

namespace Nortavex.Connectivity.EShop.PhpepperShop
{
   public interface IShopData
   {
      string this[string name] { get; set; }
      string this[int i] { get; set; }
   }
}
