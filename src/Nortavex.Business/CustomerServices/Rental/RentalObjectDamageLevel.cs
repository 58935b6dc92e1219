/*
 * Damage level of a rental object, with explicit values 0, 1 and 2.
 */
namespace Nortavex.Business.CustomerServices.Rental
{
   public enum RentalObjectDamageLevel
   {
      None = 0,

      Damaged = 1,

      RequiresRepair = 2
   }
}
