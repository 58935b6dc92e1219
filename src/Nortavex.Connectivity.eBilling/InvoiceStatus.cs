namespace Nortavex.Connectivity.eBilling
{
    /// <summary>
    /// The state of an invoice at the e-bill service provider. The values are stored as a byte
    /// (EBillServiceInvoice_Status); 0 to 4 are the states that may still change.
    /// </summary>
    public enum InvoiceStatus : byte
    {
        Created = 0,
        Sent = 1,
        Signed = 2,
        Returned = 3,
        Delivered = 4,
        Rejected = 5,
        Confirmed = 6,
        Faulted = 7
    }
}
