namespace Nortavex.Business.License
{
    /// <summary>
    /// A licence contract client that another part registers in the container; when one is registered, it serves
    /// <see cref="ILicenseContractClientService"/> in place of the built-in one.
    /// </summary>
    public interface ICustomLicenseContractClientService : ILicenseContractClientService
    {
    }
}
