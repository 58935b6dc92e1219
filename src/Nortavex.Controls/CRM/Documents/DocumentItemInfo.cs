using System.Drawing;

namespace Nortavex.Controls.CRM.Documents
{
	/// <summary>
	/// The information about document item in CYRIVO.
	/// </summary>
	public class DocumentItemInfo
	{
		/// <summary>
		/// Text that will displayed as view control node text
		/// </summary>
		public string Text { get; set; }

		/// <summary>
		/// Indicates whether the title will be shown or not.
		/// </summary>
		public bool IsVisible { get; set; }

		/// <summary>
		/// The item UID.
		/// </summary>
		public ObjectModel.ItemUniqueId ItemId { get; set; }

		/// <summary>
		/// Document Title.
		/// </summary>
		public string Title { get; set; }

		/// <summary>
		/// Item description.
		/// </summary>
		public string Description { get; set; }

		/// <summary>
		/// The small (16x16) image.
		/// </summary>
		public Image SmallImage { get; set; }

		/// <summary>
		/// The medium (24x24) image.
		/// </summary>
		public Image MediumImage { get; set; }

		/// <summary>
		/// The large (32x32) image.
		/// </summary>
		public Image LargeImage { get; set; }

		/// <summary>
		/// extra large (64x64) image
		/// </summary>
		public Image ExtraLargeImage { get; set; }

		/// <summary>
		/// Determines whether the item selected or not.
		/// </summary>
		public bool Selected { get; set; }

		/// <summary>
		/// Document text.
		/// </summary>
		public string DocumentText { get; set; }

		/// <summary>
		/// Document type.
		/// </summary>
		public string DocumentType { get; set; }

		/// <summary>
		/// Indicates whether it's Folder or not.
		/// </summary>
		public bool IsFolder { get; set; }

		/// <summary>
		/// Document size.
		/// </summary>
		public long Size { get; set; }

		/// <summary>
		/// Document WriteTime property.
		/// </summary>
		public System.DateTime WriteTime { get; set; }

		/// <summary>
		/// Allows the current item to be selected.
		/// </summary>
		public bool Enabled { get; set; } = true;

		/// <summary>
		/// Hash code of data row which was used to create the <see cref="DocumentItemInfo"/>
		/// </summary>
		public int? SourceDataRowHashCode { get; set; }
	}
}
