namespace Nortavex.Business.Erp.Services
{
    /// <summary>
    /// Service that creates time records.
    /// </summary>
    public interface ITimeRecordCreator
    {
        /// <summary>
        /// Creates one time record from the given source.
        /// </summary>
        void CreateTimeRecord(ITimeRecordSource source);
    }
}
