namespace Nortavex.Business.Finance.Dunning
{
    /// <summary>
    /// Implementations are responsible for creating <see cref="DunningNotice"/> from given values. Provides the possibility of implement other dunning notice export data generation
    /// </summary>
    public interface IDunningNoticeCreator
    {
        /// <summary>
        /// Builds the dunning result for a single group, using the shared dunning parameters.
        /// </summary>
        DunningResults CreateDunningNotice(DunningParameters dunningParameters, DocumentsToDunGroup documentsToDunGroup);
    }
}
