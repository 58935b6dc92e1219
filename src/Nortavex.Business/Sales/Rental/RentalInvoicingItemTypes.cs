/*
 * Int codes for rental invoicing item types, from 0 for none up to 5; as constants rather than an
 * enum, they pass as plain ints.
 */
namespace Nortavex.Business.Sales.Rental
{
   public static class RentalInvoicingItemTypes
   {
      public const int None = 0;

      public const int Rent = 1;

      public const int Provision = 2;

      public const int Transportation = 3;

      public const int FuelRefill = 4;

      public const int TransportationFlatRate = 5;
   }
}
