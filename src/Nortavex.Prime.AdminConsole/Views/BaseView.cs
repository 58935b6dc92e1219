/*
 * Base form for views: Init stores the model and sets the window icon, and derived views call
 * base.Init before building their layout.
 */
using System.Windows.Forms;
using DevExpress.XtraEditors;

namespace Nortavex.Prime.AdminConsole.Views
{
    abstract class BaseView<TModel> : XtraForm, IView<TModel>
    {
        protected TModel Model { get; private set; }

        public virtual Form GetForm() => this;

        public virtual void Init(TModel model)
        {
            this.Model = model;
            Icon = Properties.Resources.ServicePackInstaller;
        }
    }
}
