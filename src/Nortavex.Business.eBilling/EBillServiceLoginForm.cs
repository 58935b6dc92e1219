/*
 * Defines a business item that, when created, registers the company and provider ID properties and
 * the username and password string properties for an e-bill service login.
 */
using System;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.Business.eBilling
{
	/// <summary>
	/// Login form holding the company, provider and credentials for the e-bill service.
	/// </summary>
    [Obsolete("CR 41494")]
	internal class EBillServiceLoginForm : BusinessItem
    {
        #region Business Item Overrides

        /// <summary>
        /// Properties are added to the base item's collection, and their string names are the keys
        /// used to reach them.
        /// </summary>
        protected override void OnCreate()
        {
            // Company and provider are typed tID, while username and password are plain tString
            // values; all four share the same flag, content type and trailing 0.
            base.Properties.Add("EBillServiceLoginForm_Company_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, true, default(PropertyInfo.ContentType), 0);
            base.Properties.Add("EBillServiceLoginForm_EBillProvider_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, true, default(PropertyInfo.ContentType), 0);
            base.Properties.Add("EBillServiceLoginForm_Username", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, default(PropertyInfo.ContentType), 0);
            base.Properties.Add("EBillServiceLoginForm_Password", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, default(PropertyInfo.ContentType), 0);
        }

        #endregion
    }
}
