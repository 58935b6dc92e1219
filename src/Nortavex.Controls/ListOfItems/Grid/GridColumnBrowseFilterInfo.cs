namespace Nortavex.Controls.ListOfItems.Grid
{
	/// <summary>
	/// Информация о фильтре поля типа ссылки 
	/// </summary>
	public class GridColumnBrowseFilterInfo : BaseGridColumnFilterInfo
	{
		/// <summary>
		/// The identifier of the object type the field refers to.
		/// </summary>
		public string BusinessObjectGuid { get; set; }

		public string RestrictionSQL { get; set; }
	}
}
