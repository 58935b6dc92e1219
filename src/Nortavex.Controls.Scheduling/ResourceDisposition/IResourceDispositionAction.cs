/*
 * A view action that Init binds to a ribbon and a business item, exposing its bar item through
 * Item.
 */
using DevExpress.XtraBars;
using DevExpress.XtraBars.Ribbon;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Controls.ResourceDisposition
{
	internal interface IResourceDispositionAction : IViewAction
	{
		/// <summary>
		/// Инициализация
		/// </summary>
		void Init(RibbonControl ribbon, BusinessItem businessItem);

		/// <summary>
		/// элемент
		/// </summary>
		BarItem Item { get; }
	}
}
