namespace Nortavex.Connectivity.eBilling.Interfaces
{
    /// <summary>
    /// Kind of an electronic sales document.
    /// </summary>
    public enum EBillingDocumentType
    {
        Invoice,
        CreditNote
    }
}
