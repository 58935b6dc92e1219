/*
 * Resolves views from the Autofac component context on demand, so each view's registered lifetime
 * applies.
 */
using Autofac;

namespace Nortavex.Prime.AdminConsole.Views
{
    class ViewFactory : IViewFactory
    {
        private readonly IComponentContext context;
        public ViewFactory(IComponentContext context) => this.context = context;

        public TView GetView<TView>() where TView : IView => context.Resolve<TView>();
    }
}
