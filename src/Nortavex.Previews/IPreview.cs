namespace Nortavex.Previews
{
    /// <summary>
    /// What the preview pane and each of its previewers are: the common base of
    /// <see cref="IPreviewManager"/> and <see cref="IPreviewer"/>, which declare their own members.
    /// </summary>
    public interface IPreview
    {
    }
}
