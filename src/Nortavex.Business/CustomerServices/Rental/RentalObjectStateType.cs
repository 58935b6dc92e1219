/*
 * Kind of rental object state, stored in a byte with values 0 to 2.
 */
namespace Nortavex.Business.CustomerServices.Rental
{
   public enum RentalObjectStateType : byte
   {
      CheckUp = 0,

      RentingOut = 1,

      RentingIn = 2
   }
}
