namespace Nortavex.WS.Entities
{
    /// <summary>
    /// Id and modification stamp of a record after it was saved.
    /// </summary>
    public class ModificationResult
    {
        public long id;
        public long date;
    }
}
