/*
 * Defines the design-time properties of the RTF text editor edit item. OnCreate first registers
 * TextFormat as an integer property with a list of choices built from
 * RTFTextEditorControl.FormatType, then adds the bound property name, caption key and width, and
 * three booleans for read-only mode, URL detection and the spellchecker. RichTextControl, which
 * derives from RTFTextEditorControl, stores a similarly named text format, caption key, caption
 * width and spellchecker flag in its layout stream, writing the format as a single byte.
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
	/// RTFTextEditorControlEditControlItem.
	/// </summary>
	public sealed class RTFTextEditorControlEditControlItem : EditControlItem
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
			Tools.ListItems objListItems = new Tools.ListItems(Nortavex.Controls.RTFTextEditorControl.FormatType.Plain, true);

			this.Properties.Add("TextFormat", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0);
			// This looks up the entry added just above by name, so that Add must stay before this
			// line.
			this.Properties["TextFormat"].ListItems = objListItems;
			
			// add properties
			this.Properties.Add("PropertyName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, PropertyInfo.ContentType.ctNormal, 0);
			this.Properties.Add("CaptionKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, PropertyInfo.ContentType.ctNormal, 0);
			this.Properties.Add("CaptionWidth", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0);
			this.Properties.Add("ReadOnly", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, true, PropertyInfo.ContentType.ctNormal, 0);
			this.Properties.Add("DetectUrls", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, true, PropertyInfo.ContentType.ctNormal, 0);
            this.Properties.Add("SpellcheckerActive", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, true, PropertyInfo.ContentType.ctNormal, 0);
		}

		#endregion

		#region "Helpers"
		#endregion

    }
}
