namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// A tag folder provider that a customization registers to replace the standard one; the
    /// business part's Startup resolves it first.
    /// </summary>
    public interface ICustomTagFolderStructureProvider : ITagFolderStructureProvider
    {
    }
}
