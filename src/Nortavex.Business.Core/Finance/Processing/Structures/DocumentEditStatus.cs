namespace Nortavex.Business.Finance.Processing.Structures
{
    public enum DocumentEditStatus : byte
    {
        /// <summary>
        /// Byte-backed; InProcess is 0, the default value.
        /// </summary>
        InProcess,
        Released,
        Checking,
        Closed,
        ReadOnly,
        AcceptedByDebtor,

        // The closed edit status, as the data loader names it.
        Final = Closed,
    }
}
