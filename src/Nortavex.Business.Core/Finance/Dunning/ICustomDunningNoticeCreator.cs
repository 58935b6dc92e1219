namespace Nortavex.Business.Finance.Dunning
{
    /// <summary>
    /// A dunning notice creator registered by a customisation; where one is registered, it is used
    /// in place of the standard creator.
    /// </summary>
    public interface ICustomDunningNoticeCreator : IDunningNoticeCreator
    {
    }
}
