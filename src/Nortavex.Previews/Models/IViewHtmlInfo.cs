namespace Nortavex.Previews.Models
{
    /// <summary>
    /// Common contract of the Razor and custom HTML views.
    /// </summary>
    public interface IViewHtmlInfo
    {
        /// <summary>
        /// The print preview cached action name.
        /// </summary>
        string PrintPreviewActionName { get; }

        IViewHtmlTitleInfo Title { get; }
    }
}
