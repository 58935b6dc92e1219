/*
 * Gives the HTML text editor edit item the smallest property set of these items. OnCreate adds
 * only the bound property name, caption key and caption width, with no read-only, spellchecker or
 * format entry, and the Events and Helpers regions hold no code.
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
	/// HTMLTextEditorControlEditControlItem.
	/// </summary>
	public sealed class HTMLTextEditorControlEditControlItem : EditControlItem
	{

		#region "Events"
		#endregion
		
		#region "Methods"

		/// <summary>
		/// add properties in oncreate
		/// </summary>
		protected override void OnCreate()
		{
			// add properties
			
			this.Properties.Add("PropertyName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, PropertyInfo.ContentType.ctNormal, 0);
			this.Properties.Add("CaptionKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, PropertyInfo.ContentType.ctNormal, 0);
			// The caption width is the only integer here; the other two entries are strings.
			this.Properties.Add("CaptionWidth", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0);
		}

		#endregion

		#region "Helpers"
		#endregion

	}
}
