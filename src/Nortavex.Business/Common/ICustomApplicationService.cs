namespace Nortavex.Business.Common
{
    /// <summary>A customer's own IApplicationService that another part registers in the container; when one is
    /// registered, Startup serves IApplicationService with it in place of the built-in one.</summary>
    public interface ICustomApplicationService : IApplicationService
    {
    }
}
