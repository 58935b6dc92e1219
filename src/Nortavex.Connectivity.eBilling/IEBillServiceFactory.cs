namespace Nortavex.Connectivity.eBilling
{
    /// <summary>
    /// Creates the e-bill service configured for a company and provider.
    /// </summary>
    public interface IEBillServiceFactory
    {
        EBillService CreateEBillService(long Company_ID, long provider_ID);
    }
}
