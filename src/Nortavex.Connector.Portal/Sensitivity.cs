/*
 * Privacy level with explicit values: Public 0, Private 1.
 */
namespace Nortavex.Connector.Portal
{
    public enum Sensitivity
    {
        Public = 0,
        Private = 1,
    };

}
