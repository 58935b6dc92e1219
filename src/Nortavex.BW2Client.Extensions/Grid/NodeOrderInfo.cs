/*
 * Holds the name of the property that a node order refers to.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.BW2Client.Extensions.Grid
{
    public class NodeOrderInfo
    {
        public NodeOrderInfo(string propertyName)
        {
            PropertyName = propertyName;
        }

        public string PropertyName { get; }
    }
}
