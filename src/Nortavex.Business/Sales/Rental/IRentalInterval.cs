/*
 * Exposes the date-time interval of a rental item.
 */
using OblaTec.BW2Browser;

namespace Nortavex.Business.Sales.Rental
{
   public interface IRentalInterval
   {
      DateTimeInterval Interval { get; }
   }
}
