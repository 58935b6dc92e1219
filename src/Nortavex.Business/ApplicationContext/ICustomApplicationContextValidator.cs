namespace Nortavex.Business.ApplicationContext
{
    /// <summary>A customer's own IApplicationContextValidator that another part registers in the container; when one is
    /// registered, Startup serves IApplicationContextValidator with it in place of the built-in one.</summary>
    public interface ICustomApplicationContextValidator : Nortavex.BW2Client.Extensions.IApplicationContextValidator
    {
    }
}
