namespace Nortavex.Business.Finance.Processing.BuilderFactories
{
    public enum BuilderFactoryMode
    {
        /// <summary>
        /// Automatic and manual modes; the mode controls how builders are used.
        /// </summary>
        Automatic,
        Manual
    }
}
