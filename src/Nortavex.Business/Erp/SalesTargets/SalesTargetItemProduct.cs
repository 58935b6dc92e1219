/*
 * Business object for a product row of a sales target item. A new row created under a parent that
 * has SalesTargetItem_ID copies that id into its own link, which attaches the children created by
 * SalesTargetItem.AddProductsToSalesItem.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using OblaTec.BusinessSuite;

namespace Nortavex.Business.ERP.SalesTargets
{
    public class SalesTargetItemProduct : BusinessSuiteBase
    {
        protected override void OnCreate()
        {
            base.OnCreate();
            if (ID == 0L && Parent != null && Parent != null && Parent.Properties.Exists("SalesTargetItem_ID"))
            {
                Properties["SalesTargetItemProduct_SalesTargetItem_ID"].Value = Parent.Properties["SalesTargetItem_ID"].ValueAsInt64;
            }
        }
    }
}
