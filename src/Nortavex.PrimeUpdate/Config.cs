/*
 * Extension methods that register the updater's components in an Autofac container, each as a
 * single instance. RegisterHotFixService takes a ready-made IUpdateContext. RegisterItems instead
 * registers the version provider and the connection info, and has Autofac build UpdateContext
 * through RegisterUpdateContext. Both register HotFixUpdateService and CportalUpdateService, whose
 * constructors depend on IUpdateContext. If both are called on one builder, IUpdateContext is
 * registered twice, and Autofac resolves the later registration by default.
 */
namespace Nortavex.PrimeUpdate
{
	using System.Xml.Serialization;

	using Autofac;

	using Nortavex.ConsoleClient.Strategies;
	using Nortavex.PrimeUpdate.Services;
	using Nortavex.PrimeUpdate.Services.HotFix;

	/// <summary>
	/// Autofac dependency injection container
	/// </summary>
	// ReSharper disable once CheckNamespace
	public static class Config
	{
		/// <summary>
		/// Registers new build services in container
		/// </summary>
		public static void RegisterHotFixService(this ContainerBuilder builder, IUpdateContext context)
		{
			// The lambda returns the captured instance, so every resolution yields the caller's
			// object and never a new one.
			builder
				.Register<IUpdateContext>(_ => context)
				.SingleInstance();

			builder
				.RegisterType<HotFixUpdateService>()
				.As<IHotFixUpdateService>()
				.SingleInstance();

			builder
				.RegisterType<CportalUpdateService>()
				.As<ICportalUpdateService>()
				.SingleInstance();
		}

		/// <summary>
		/// Registers new build services in container
		/// </summary>
		public static void RegisterItems(this ContainerBuilder builder, PortalConnectionInfo portalConnection, string ftpUpdateVersionUri,
			string customPackage, string primeUpdaterVersionUri)
		{
			// The three strings are captured by the factory registered there and passed to
			// NewVersionProvider on first resolution.
			RegisterNewVersionProvider(builder, ftpUpdateVersionUri, customPackage, primeUpdaterVersionUri);
			RegisterUpdateContext(builder, portalConnection);

			builder
				.RegisterType<HotFixUpdateService>()
				.As<IHotFixUpdateService>()
				.SingleInstance();

			builder
				.RegisterType<CportalUpdateService>()
				.As<ICportalUpdateService>()
				.SingleInstance();

		}

		public static void RegisterUpdateContext(this ContainerBuilder builder, PortalConnectionInfo portalConnection)
        {
			// Registered under its own type, so any component whose constructor takes
			// PortalConnectionInfo receives this exact instance.
			builder
				.Register(_ => portalConnection)
				.SingleInstance();

			builder.RegisterType<PortalConfigurationProvider>()
				.As<IPortalConfigurationProvider>()
				.SingleInstance();

			builder
				.RegisterType<UpdateContext>()
				.As<IUpdateContext>()
				.SingleInstance();
		}

		public static void RegisterNewVersionProvider(this ContainerBuilder builder,
			string ftpUpdateVersionUri, string customPackage, string primeUpdaterVersionUri)
		{
			// A factory lambda is used because the constructor takes plain strings, which Autofac
			// cannot resolve by type.
			builder
				.Register(_ => new NewVersionProvider(ftpUpdateVersionUri, customPackage, primeUpdaterVersionUri))
				.As<INewVersionProvider>()
				.SingleInstance();
		}

	}
}
