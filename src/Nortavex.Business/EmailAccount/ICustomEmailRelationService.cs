namespace Nortavex.Business.EmailAccountInfos
{
    /// <summary>A customer's own IEmailRelationService that another part registers in the container; when one is
    /// registered, Startup serves IEmailRelationService with it in place of the built-in one.</summary>
    public interface ICustomEmailRelationService : IEmailRelationService
    {
    }
}
