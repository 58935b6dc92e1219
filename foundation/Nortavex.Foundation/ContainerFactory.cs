using System;
using System.Collections.Generic;
using Autofac;

namespace Nortavex
{
    /// <summary>
    /// The application's service container (Autofac). Parts register their services from their
    /// <see cref="IStartup.Init"/>, which runs whenever a part's assembly loads, so registrations
    /// keep arriving after the first resolve: they are collected and added to the live container
    /// before the next resolve. The last registration for a service wins; all of them are served
    /// as <c>IEnumerable&lt;T&gt;</c>.
    /// </summary>
    public static class ContainerFactory
    {
        private static readonly object Sync = new object();
        private static readonly List<Action<ContainerBuilder>> Pending = new List<Action<ContainerBuilder>>();
        private static IContainer container;

        /// <summary>
        /// Resolves <typeparamref name="T"/>; with a <paramref name="name"/>, the registration
        /// made under that name. Throws when nothing serves it.
        /// </summary>
        public static T GetItem<T>(string name = null)
        {
            return new ContainerContext(GetContainer()).GetItem<T>(name);
        }

        /// <summary>
        /// Registers <typeparamref name="TImplementation"/> as itself; each resolve creates a new
        /// instance, its constructor's parameters resolved from the container.
        /// </summary>
        public static void Register<TImplementation>()
            where TImplementation : class
        {
            Add(builder => builder.RegisterType<TImplementation>().AsSelf());
        }

        /// <summary>
        /// Registers <typeparamref name="TImplementation"/> for <typeparamref name="TService"/>;
        /// each resolve creates a new instance.
        /// </summary>
        public static void Register<TImplementation, TService>()
            where TImplementation : class, TService
        {
            Add(builder => builder.RegisterType<TImplementation>().As<TService>());
        }

        /// <summary>
        /// Registers <typeparamref name="TImplementation"/> for <typeparamref name="TService"/>
        /// under <paramref name="name"/>, resolved by <c>GetItem&lt;TService&gt;(name)</c>.
        /// </summary>
        public static void Register<TImplementation, TService>(string name)
            where TImplementation : class, TService
        {
            Add(builder => builder.RegisterType<TImplementation>().Named<TService>(name));
        }

        /// <summary>
        /// Registers a factory for <typeparamref name="TService"/>, called on every resolve.
        /// </summary>
        public static void Register<TService>(Func<IContainerContext, TService> factory)
        {
            Add(builder => builder.Register(c => factory(CreateContext(c))).As<TService>());
        }

        /// <summary>
        /// Registers a factory for <typeparamref name="TService"/> that is called on the first
        /// resolve; its result is then handed out to every caller.
        /// </summary>
        public static void RegisterInstance<TService>(Func<IContainerContext, TService> factory)
        {
            Add(builder => builder.Register(c => factory(CreateContext(c))).As<TService>().SingleInstance());
        }

        private static IContainerContext CreateContext(IComponentContext resolveContext)
        {
            // The context Autofac hands to a factory is only valid during that resolve; the
            // lifetime scope behind it stays valid.
            return new ContainerContext(resolveContext.Resolve<ILifetimeScope>());
        }

        private static void Add(Action<ContainerBuilder> registration)
        {
            lock (Sync)
            {
                Pending.Add(registration);
            }
        }

        /// <summary>
        /// Adds the registrations made since the last resolve to the container.
        /// </summary>
        internal static void ApplyPendingRegistrations()
        {
            GetContainer();
        }

        private static IContainer GetContainer()
        {
            lock (Sync)
            {
                if (container == null || Pending.Count > 0)
                {
                    var builder = new ContainerBuilder();
                    foreach (var registration in Pending)
                    {
                        registration(builder);
                    }

                    Pending.Clear();
                    if (container == null)
                    {
                        container = builder.Build();
                    }
                    else
                    {
#pragma warning disable CS0618 // registrations arrive while the container is in use
                        builder.Update(container);
#pragma warning restore CS0618
                    }
                }

                return container;
            }
        }
    }
}
