using Nortavex.PrimeUpdate.Services.HotFix;

namespace Nortavex.PrimeUpdate.Services
{
    /// <summary>
    /// Installs a hotfix's web application distributive next to the running one (see
    /// CportalUpdateService).
    /// </summary>
    public interface ICportalUpdateService : IUpdateService<HotFixUpdateDataInfo>
    {
    }
}
