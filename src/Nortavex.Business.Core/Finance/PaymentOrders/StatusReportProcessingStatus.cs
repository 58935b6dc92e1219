namespace Nortavex.Business.Finance.PaymentOrders
{
    /// <summary>
    /// Byte-backed; NotFound and Interrupted are distinct failure outcomes.
    /// </summary>
    public enum StatusReportProcessingStatus : byte
    {
        Completed,
        NotFound,
        Interrupted,

        // Names under which callers know the same outcomes.
        Success = Completed,
        FailedToFindOrder = NotFound,
        ProcessingException = Interrupted
    }
}
