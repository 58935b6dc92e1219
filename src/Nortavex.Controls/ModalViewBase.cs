/*
 * Base for modal forms built from a model. Init stores the model, binds the interactive context to
 * the form and builds the controls through the abstract hooks. ShowModal opens the dialog and, on
 * OK, runs the model's Action on GetItem's result inside that context. Init must come before
 * ShowModal.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using OblaTec.BW2Browser;

using DevExpress.XtraEditors;
using DevExpress.XtraLayout;

using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Helpers;

namespace Nortavex.Controls
{
	internal abstract class ModalViewBase<TLayout, TItem, TModel> : XtraForm, IModalView<TLayout, TItem, TModel>
		where TLayout : ModalViewModelLayout
		where TModel : ModalViewModel<TLayout, TItem>
	{
		public ModalViewBase()
		{
			// Each form resolves its own context, and Init ties its disposal to the form's.
			this.InteractiveContext = ContainerFactory.GetItem<IInteractiveContext>();
		}
		
		protected TModel Model { get; private set; }
		
		protected IInteractiveContext InteractiveContext { get; }
		
		/// <summary>
		/// A null model throws before any state changes.
		/// </summary>
		public void Init(TModel model)
		{
			if (model == null)
			{
				throw new ArgumentNullException(nameof(model));
			}
			
			this.Model = model;
			
			this.InteractiveContext.SetComponent(this);
			this.Disposed += (s, e) => this.InteractiveContext.Dispose();
			
			this.InitControls();
		}
		
		public void ShowModal()
		{
			if (this.ShowDialog() == DialogResult.OK)
			{
				this.InteractiveContext.ExecuteAsInteractive(i => this.Model.Action(this.GetItem()));
			}

			this.Close();
		}
		
		protected abstract TItem GetItem();
		
		protected abstract Size GetFormSize();

		protected abstract Icon GetFormIcon();

		protected abstract DevExpress.XtraLayout.BaseLayoutItem GetLayoutItem(LayoutControl layoutControl);

		private void InitControls()
		{
			this.BackColor = Model.Layout.BackColor;
			
			// Form
			this.CloseBox = false;
			this.Text = this.Model.Layout.Title;
			
			var icon = this.GetFormIcon();
			this.Icon = icon;
			// A null icon hides the title-bar icon.
			this.ShowIcon = icon != null;
			
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.StartPosition = FormStartPosition.CenterParent;
			
			var size = this.GetFormSize();
			this.Width = size.Width;
			this.Height = size.Height;
			
			var layoutControl = this.AddLayoutControl();
			var layoutItem = this.GetLayoutItem(layoutControl);

			// With no validation function, no OK action is passed; otherwise a failed check sets
			// DialogResult to None, so the dialog stays open.
			Action okAction = this.Model.ValidationFunc == null ? (Action)null : () =>
			{
				if (!this.Model.ValidationFunc(this.GetItem()))
				{
					this.DialogResult = DialogResult.None;
				}
				else
				{
					this.DialogResult = DialogResult.OK;
				}
			};
			
			// The OK and Cancel buttons are added next to the subclass's layout item, with
			// captions from the model layout.
			layoutControl.AddModalButtons(layoutItem,
			                              this.Model.Layout.OkCaption,
			                              this.Model.Layout.CancelCaption,
			                              okAction: okAction);
		}
	}
}
