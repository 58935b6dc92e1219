namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// An explorer skin that a host registers to replace the default <see cref="ExplorerSkin"/>;
    /// the explorer asks for it first (see Browser.Init).
    /// </summary>
    public interface ICustomExplorerSkin : IExplorerSkin
    {
    }
}
