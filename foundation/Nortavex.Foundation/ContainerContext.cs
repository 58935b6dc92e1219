using Autofac;

namespace Nortavex
{
    /// <summary>
    /// <see cref="IContainerContext"/> over an Autofac component context. It is built on the
    /// container's own lifetime scope, so it stays usable after the resolve that created it ended;
    /// registrations made since are added before it resolves.
    /// </summary>
    internal sealed class ContainerContext : IContainerContext
    {
        private readonly IComponentContext context;

        public ContainerContext(IComponentContext context)
        {
            this.context = context;
        }

        public T GetItem<T>(string name = null)
        {
            ContainerFactory.ApplyPendingRegistrations();
            return name == null ? this.context.Resolve<T>() : this.context.ResolveNamed<T>(name);
        }

        public bool IsRegistered<T>()
        {
            ContainerFactory.ApplyPendingRegistrations();
            return this.context.IsRegistered<T>();
        }

        public bool IsRegistered<T>(string name)
        {
            ContainerFactory.ApplyPendingRegistrations();
            return this.context.IsRegisteredWithName<T>(name);
        }
    }
}
