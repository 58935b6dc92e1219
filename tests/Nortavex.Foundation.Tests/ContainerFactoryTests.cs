using System;
using System.Collections.Generic;
using System.Linq;
using Xunit;

namespace Nortavex.Foundation.Tests
{
    public class ContainerFactoryTests
    {
        public interface IClock
        {
            DateTime Now { get; }
        }

        public interface IGreeter
        {
            string Greet();
        }

        public interface ITitle
        {
        }

        public interface ICustomTitle : ITitle
        {
        }

        public interface IPreviewer
        {
            string Name { get; }
        }

        [Fact]
        public void StartupRegistrationsAreResolvedWithTheirDependencies()
        {
            IStartup startup = new GreeterStartup();
            startup.Init();
            startup.Dispose();

            var greeter = ContainerFactory.GetItem<IGreeter>();

            Assert.Equal("Hello at 2026-01-02", greeter.Greet());
            Assert.Same(ContainerFactory.GetItem<IClock>(), ContainerFactory.GetItem<IClock>(null));
            Assert.NotSame(greeter, ContainerFactory.GetItem<IGreeter>());
        }

        [Fact]
        public void RegistrationsAfterTheFirstResolveAreSeenAndTheLastWins()
        {
            ContainerFactory.Register<DefaultTitle>();
            ContainerFactory.Register<ITitle>(context =>
                context.IsRegistered<ICustomTitle>() ? context.GetItem<ICustomTitle>() : (ITitle)context.GetItem<DefaultTitle>());
            Assert.IsType<DefaultTitle>(ContainerFactory.GetItem<ITitle>());

            // A part loaded later supplies a custom title; the factory registered earlier picks it
            // up when it runs.
            ContainerFactory.Register<CustomTitle, ICustomTitle>();
            Assert.IsType<CustomTitle>(ContainerFactory.GetItem<ITitle>());

            ContainerFactory.Register<ITitle>(context => new LastTitle());
            Assert.IsType<LastTitle>(ContainerFactory.GetItem<ITitle>());
            Assert.Equal(2, ContainerFactory.GetItem<IEnumerable<ITitle>>().Count());
        }

        [Fact]
        public void NamedRegistrationsAreResolvedByNameAndThroughAHeldFactory()
        {
            ContainerFactory.RegisterInstance((Func<IContainerContext, Func<string, IPreviewer>>)(context => name => context.GetItem<IPreviewer>(name)));
            ContainerFactory.Register<GridPreviewer, IPreviewer>("ViewGridInfo");
            var factory = ContainerFactory.GetItem<Func<string, IPreviewer>>();
            ContainerFactory.Register<CardPreviewer, IPreviewer>("ViewCardInfo");

            Assert.Equal("grid", factory("ViewGridInfo").Name);
            Assert.Equal("card", factory("ViewCardInfo").Name);
        }

        [Fact]
        public void UnregisteredServiceThrows()
        {
            Assert.ThrowsAny<Exception>(() => ContainerFactory.GetItem<IDisposable>());
        }

        public sealed class GreeterStartup : IStartup
        {
            public void Init()
            {
                ContainerFactory.RegisterInstance<IClock>(context => new FixedClock());
                ContainerFactory.Register<DefaultGreeter, IGreeter>();
            }

            public void Dispose()
            {
            }
        }

        public sealed class FixedClock : IClock
        {
            public DateTime Now => new DateTime(2026, 1, 2);
        }

        public sealed class DefaultGreeter : IGreeter
        {
            private readonly IClock clock;

            public DefaultGreeter(IClock clock)
            {
                this.clock = clock;
            }

            public string Greet() => "Hello at " + this.clock.Now.ToString("yyyy-MM-dd");
        }

        public sealed class DefaultTitle : ITitle
        {
        }

        public sealed class CustomTitle : ICustomTitle
        {
        }

        public sealed class LastTitle : ITitle
        {
        }

        public sealed class GridPreviewer : IPreviewer
        {
            public string Name => "grid";
        }

        public sealed class CardPreviewer : IPreviewer
        {
            public string Name => "card";
        }
    }
}
