namespace Nortavex
{
    /// <summary>
    /// The container as a registration's factory sees it: it resolves further services while the
    /// factory runs (and later, for factories that hand out delegates).
    /// </summary>
    public interface IContainerContext
    {
        /// <summary>
        /// Resolves <typeparamref name="T"/>; with a <paramref name="name"/>, the registration
        /// made under that name.
        /// </summary>
        T GetItem<T>(string name = null);

        /// <summary>
        /// True when some registration serves <typeparamref name="T"/>.
        /// </summary>
        bool IsRegistered<T>();

        /// <summary>
        /// True when a registration made under <paramref name="name"/> serves <typeparamref name="T"/>.
        /// </summary>
        bool IsRegistered<T>(string name);
    }
}
