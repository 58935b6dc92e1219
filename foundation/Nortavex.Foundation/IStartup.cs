namespace Nortavex
{
    /// <summary>
    /// A part's start-up hook: the client creates every concrete implementation while the part's
    /// assembly loads, calls <see cref="Init"/> (where the part registers its services with
    /// <see cref="ContainerFactory"/>) and then <see cref="Dispose"/>.
    /// </summary>
    public interface IStartup
    {
        void Init();

        void Dispose();
    }
}
