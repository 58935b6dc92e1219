namespace Nortavex.PrimeUpdate.Services.HotFix
{
    /// <summary>
    /// Imports a hotfix's exported items into the portal's solutions (see HotFixUpdateService).
    /// </summary>
    public interface IHotFixUpdateService : IUpdateService<HotFixUpdateDataInfo>
    {
    }
}
