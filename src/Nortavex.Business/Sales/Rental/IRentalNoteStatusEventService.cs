/*
 * Handles the start and the finish of a rental note within a DB script, given the event source.
 */
namespace Nortavex.Business.Sales.Rental
{
   using OblaTec.BW2Browser.Database;

   public interface IRentalNoteStatusEventService
   {
      void OnRentStartedToDBScript(DBScript dbs, RentalNoteStatusEventSource source);

      void OnRentFinishedToDBScript(DBScript dbs, RentalNoteStatusEventSource source);
   }
}
