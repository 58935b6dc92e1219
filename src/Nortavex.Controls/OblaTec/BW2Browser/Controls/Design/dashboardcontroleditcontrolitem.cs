/*
 * Registers the design-time properties of a dashboard control edit item when OnCreate runs: the
 * shared bound property name, caption key and caption width, then one boolean, DesignerActive,
 * that no other edit item in these files declares.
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
	/// DashboardControlEditControlItem.
	/// </summary>
	public sealed class DashboardControlEditControlItem : EditControlItem
	{

        /// <summary>
        /// add properties in oncreate
        /// </summary>
        protected override void OnCreate()
		{
			// add properties
            this.Properties.Add("PropertyName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, PropertyInfo.ContentType.ctNormal, 0);
            this.Properties.Add("CaptionKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, PropertyInfo.ContentType.ctNormal, 0);
			this.Properties.Add("CaptionWidth", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0);
			// Every entry here uses the same flag, content type and trailing zero; only the name
			// and data type vary.
			this.Properties.Add("DesignerActive", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, true, PropertyInfo.ContentType.ctNormal, 0);
		}
	}
}
