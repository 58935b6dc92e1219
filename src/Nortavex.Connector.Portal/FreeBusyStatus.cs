/*
 * Availability states; NoData is zero and therefore the default value.
 */
namespace Nortavex.Connector.Portal
{
    public enum FreeBusyStatus
    {
        NoData,
        Free,
        Tentative,
        Busy,
        OutOfOffice,
    }
}
