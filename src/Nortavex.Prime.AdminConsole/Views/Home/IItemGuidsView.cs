/*
 * Contract for a dialog with an untyped model whose ShowDialog returns a collection of strings.
 */
using System.Collections.Generic;
namespace Nortavex.Prime.AdminConsole.Views.Home
{
    public interface IItemGuidsView : IView<object>
    {
        ICollection<string> ShowDialog();
    }
}
