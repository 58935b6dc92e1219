/*
 * Assertions on rental intervals for a rental note and a rental object. They cover the note's
 * interval, the absence of sub rental notes within it, and a pause's start date and optional end
 * date against the rental interval.
 */
namespace Nortavex.Business.Sales.Rental
{
   using System;

   using OblaTec.BW2Browser.Database;

   using OblaTec.BW2Browser.BusinessObjects;

   public interface IRentalIntervalValidator
   {
      void AssertRentalNoteInterval(long rentalNoteId, long rentalObjectId, DateTimeInterval rentalInterval);

      void AssertRentalNoteHasNoSubRentalNotes(long rentalNoteId, long rentalObjectId, DateTimeInterval rentalInterval);

      void AssertRentalPauseInterval(long rentalNoteId, long rentalObjectId, DateTimeInterval rentalInterval, long rentalPauseId, DateTime startDate, DateTime? endDate);
   }
}
