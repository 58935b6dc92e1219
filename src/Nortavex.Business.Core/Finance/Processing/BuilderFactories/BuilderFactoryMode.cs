namespace Nortavex.Business.Finance.Processing.BuilderFactories
{
    public enum BuilderFactoryMode
    {
        /// <summary>
        /// Automatic and manual modes; the mode controls how builders are used.
        /// </summary>
        Automatic,
        Manual,

        // Manual mode links no cleared document to an existing payment.
        SkipLinkToCleared = Manual
    }
}
