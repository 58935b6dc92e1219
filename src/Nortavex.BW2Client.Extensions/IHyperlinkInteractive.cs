/*
 * Interactive contract for choosing a hyperlink from a request and changing an existing one,
 * reporting success as a bool.
 */
using OblaTec.BW2Browser;

namespace Nortavex.BW2Client.Extensions
{
    public interface IHyperlinkInteractive : IInteractive
    {
        HyperlinkInfo SelectHyperlink(SelectHyperlinkRequest request);

        bool ChangeHyperlink(SelectHyperlinkRequest request, HyperlinkInfo info);
    }
}
