/*
 * Takes a rental note through Init and handles form control events with a bool result.
 */
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;

namespace Nortavex.Business.Sales.Rental
{
   public interface IRentalNotePauseController
   {
      void Init(RentalNote rentalNote);

      bool HandleControlEvent(Control sender, ControlEventArg e);
   }
}
