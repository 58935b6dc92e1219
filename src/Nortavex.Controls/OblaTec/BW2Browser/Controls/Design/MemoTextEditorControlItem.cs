/*
 * Declares the editable design-time properties of a memo text editor item. OnCreate adds five
 * entries to the inherited Properties collection: the bound property name, the caption key, the
 * caption width and two boolean switches for read-only mode and the spellchecker.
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
	/// MemoTextEditorControlItem.
	/// </summary>
	public sealed class MemoTextEditorControlItem : EditControlItem
    {
        /// <summary>
        /// add properties in oncreate
        /// </summary>
        protected override void OnCreate()
        {
            // add properties
            this.Properties.Add("PropertyName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, PropertyInfo.ContentType.ctNormal, 0);
            this.Properties.Add("CaptionKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, PropertyInfo.ContentType.ctNormal, 0);
            // The caption width is the only integer entry; the name and caption key are strings.
            this.Properties.Add("CaptionWidth", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0);
            // These two booleans come after the three shared entries and are all that separate
            // this item from the HTML and syntax editor items.
            this.Properties.Add("ReadOnly", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, true, PropertyInfo.ContentType.ctNormal, 0);
            this.Properties.Add("SpellcheckerActive", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, true, PropertyInfo.ContentType.ctNormal, 0);
		}
	}
}
