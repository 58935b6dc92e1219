namespace Nortavex.Business.Finance.Processing
{
    // ReSharper disable once InconsistentNaming
    public enum BookingDateProcessingMode
    {
        /// <summary>
        /// UseValueDate is the first member, so it is the default value 0.
        /// </summary>
        UseValueDate, // Default
        UseBookingDate
    }
}
