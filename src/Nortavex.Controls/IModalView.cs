namespace Nortavex.Controls
{
	/// <summary>
	/// The modal view.
	/// </summary>
	public interface IModalView
	{
		/// <summary>
		/// Shows modal window.
		/// </summary>
		void ShowModal();
	}

	/// <summary>
	/// The modal view.
	/// </summary>
	/// <typeparam name="TLayout">Type of view layout.</typeparam>
	/// <typeparam name="TItem">Type of data item.</typeparam>
	/// <typeparam name="TModel">Type of view model.</typeparam>
	public interface IModalView<TLayout, TItem, TModel> : IModalView
	where TLayout : ModalViewModelLayout
	where TModel : ModalViewModel<TLayout, TItem>
	{
		/// <summary>
		/// Initializes the view whith the provided <paramref name="model"/>.
		/// </summary>
		/// <param name="model">View model.</param>
		void Init(TModel model);
	}
}
