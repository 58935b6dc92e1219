/*
 * Defines the design-time properties of the syntax text editor edit item in the same order as the
 * RTF item. TextFormat comes first, as an integer with a choice list seeded from
 * SyntaxTextEditorControl.FormatType.Text, followed by the bound property name, caption key and
 * caption width. SyntaxEditorControl writes its format as one byte from layout version 4 on.
 */
using System;
using System.Windows.Forms;

using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;

namespace OblaTec.BW2Browser.Controls.Design
{
	/// <summary>
	/// SyntaxTextEditorEditControlItem.
	/// </summary>
	public sealed class SyntaxTextEditorEditControlItem : EditControlItem
	{

		#region "Events"
		#endregion
		
		#region "Methods"

		/// <summary>
		/// add properties in oncreate
		/// </summary>
		protected override void OnCreate()
		{
			// text format
			// constructor note
			// passing NoticeOfNoObs=true then the value provided must be valid
			Tools.ListItems objListItems = new Tools.ListItems(Nortavex.Controls.SyntaxTextEditorControl.FormatType.Text, true);

			this.Properties.Add("TextFormat", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0);
			// This relies on the Add above having created the entry, so keep the two lines in this
			// order.
			this.Properties["TextFormat"].ListItems = objListItems;

			// add properties
			this.Properties.Add("PropertyName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, PropertyInfo.ContentType.ctNormal, 0);
            this.Properties.Add("CaptionKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, PropertyInfo.ContentType.ctNormal, 0);
            this.Properties.Add("CaptionWidth", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0);
        }

		#endregion

		#region "Helpers"
		#endregion

	}
}
