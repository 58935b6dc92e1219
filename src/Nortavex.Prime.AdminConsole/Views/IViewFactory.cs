/*
 * Factory that returns a view by its interface type, restricted to IView types.
 */
namespace Nortavex.Prime.AdminConsole.Views
{
    public interface IViewFactory
    {
        TView GetView<TView>()
            where TView : IView;
    }
}
