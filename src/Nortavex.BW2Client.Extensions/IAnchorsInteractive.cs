/*
 * Interactive contract that builds an anchor name from a dictionary of anchors and deletes
 * anchors, returning a set of strings.
 */
using System.Collections.Generic;

namespace Nortavex.BW2Client.Extensions
{
    public interface IAnchorsInteractive : OblaTec.BW2Browser.IInteractive
    {
        string CreateAnchorName(IDictionary<string, string> anchors);
        
        HashSet<string> DeleteAnchors(IDictionary<string, string> anchors);
    }
}
