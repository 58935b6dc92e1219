/*
 * Base view contract: each view exposes a Windows Forms Form and is disposable.
 */
using System;
using System.Windows.Forms;
namespace Nortavex.Prime.AdminConsole.Views
{
    public interface IView : IDisposable
    {
        Form GetForm();
    }
}
