using OblaTec.BW2Browser;

namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// Represent synonoms for specific form
    /// </summary>
    public interface ISingleView : IFormHost
    {
        /// <summary>
        /// Initializes the view.
        /// </summary>
        /// <param name="info">View information.</param>
        void Init(SingleView.SingleViewInfo info);
    }
}
