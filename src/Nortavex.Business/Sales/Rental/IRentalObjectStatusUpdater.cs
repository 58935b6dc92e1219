/*
 * A single call that updates a rental object's status.
 */
namespace Nortavex.Business.Sales.Rental
{
   public interface IRentalObjectStatusUpdater
   {
      void UpdateStatus();
   }
}
