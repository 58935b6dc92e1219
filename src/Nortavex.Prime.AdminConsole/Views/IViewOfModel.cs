/*
 * Typed view contract whose Init hands the view a model of type TModel.
 */
namespace Nortavex.Prime.AdminConsole.Views
{
    public interface IView<TModel> : IView
    {
        void Init(TModel model);
    }
}
