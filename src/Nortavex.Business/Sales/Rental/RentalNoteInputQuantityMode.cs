/*
 * How a rental note quantity is entered: none, start and end, or quantity.
 */
namespace Nortavex.Business.Sales.Rental
{
   public enum RentalNoteInputQuantityMode
   {
      None = 0,

      StartEnd = 1,

      Quantity = 2,
   }
}
