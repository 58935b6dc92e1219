using System;
using System.Drawing;
using System.Threading.Tasks;
using System.Windows.Forms;
using OblaTec.BW2Browser;

namespace Nortavex.Controls
{
	/// <summary>
	/// Groups view actions into New, Data and View.
	/// </summary>
	public enum Category
	{
		New,

		Data,

		View
	}

	/// <summary>
	/// A command that a view exposes. The Action receives the interactive context and runs
	/// asynchronously.
	/// </summary>
	public interface IViewAction
	{
		/// <summary>
		/// Заголовок
		/// </summary>
		string Caption { get; set; }

		/// <summary>
		/// Изображение
		/// </summary>
		Image Image { get; set; }

		/// <summary>
		/// Большое изображение
		/// </summary>
		Image LargeImage { get; set; }

		/// <summary>
		/// Признак доступности
		/// </summary>
		bool Enabled { get; set; }

		/// <summary>
		/// Действие
		/// </summary>
		Func<IInteractive, Task> Action { get; set; }
	}

	public interface IViewButtonAction : IViewAction
	{
		/// <summary>
		/// Действие вызывающее popup список
		/// </summary>
		ViewPopupActionInfo PopupAction { get; set; }
	}

	public interface IViewSpinEditAction : IViewEditAction<int>
	{
		/// <summary>
		/// Минимальное значение
		/// </summary>
		int Min { get; set; }

		/// <summary>
		/// Максимальное значение
		/// </summary>
		int Max { get; set; }
	}

	public interface IViewEditAction<TValue> : IViewAction
	{
		/// <summary>
		/// Значение
		/// </summary>
		TValue Value { get; set; }
	}

	public interface IViewDateEditAction : IViewEditAction<DateTime?>
	{
		/// <summary>
		/// Признак разрешения пустого значения
		/// </summary>
		bool IsAllowNull { get; set; }
	}

	/// <summary>
	/// CalendarAction receives a long value and a time interval. CalendarActionEnabled decides with
	/// the same arguments whether all calendar items are enabled.
	/// </summary>
	public interface IViewCalendarAction : IViewButtonAction
	{
		/// <summary>
		/// Действие для календаря
		/// </summary>
		Func<IInteractive, long, DateTimeInterval, Task> CalendarAction { get; set; }

		/// <summary>
		/// Функция определяющая доступность всех пунктов календаря
		/// </summary>
		Func<long, DateTimeInterval, bool> CalendarActionEnabled { get; set; }
	}

	public interface IView<TModel, TConfig> where TConfig : ViewConfig
	{
		Control Control { get; }

		TModel Model { get; set; }

		void Init(TConfig config);

		/// <summary>
		/// The caller supplies initAction to fill in an action instance of the requested type, and
		/// the category decides where that action is grouped.
		/// </summary>
		void AddAction<TViewAction>(Category category, Action<TViewAction> initAction)
			where TViewAction : IViewAction;
	}
}
