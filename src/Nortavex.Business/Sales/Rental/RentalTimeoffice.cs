/*
 * Two immutable rental interval types. One ties a date-time interval to a rental note, and the
 * other ties a pause interval to its rental note and its own pause id. Both expose the interval
 * through IRentalInterval.
 */
namespace Nortavex.Business.Sales.Rental
{
    public class RentalNoteInterval : IRentalInterval
    {
        public Nortavex.DateTimeInterval Interval { get; }
        public long RentalNoteId { get; }

        public RentalNoteInterval(Nortavex.DateTimeInterval interval, long rentalNoteId)
        {
            Interval = interval;
            RentalNoteId = rentalNoteId;
        }
    }

    public class RentalPauseInterval : IRentalInterval
    {
        public Nortavex.DateTimeInterval Interval { get; }
        public long RentalNoteId { get; }
        public long RentalPauseId { get; }

        public RentalPauseInterval(Nortavex.DateTimeInterval interval, long rentalNoteId, long rentalPauseId)
        {
            Interval = interval;
            RentalNoteId = rentalNoteId;
            RentalPauseId = rentalPauseId;
        }
    }
}
