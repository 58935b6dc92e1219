/*
 * Mapping item that fills two shop fields, a discount type and a discount code, from the account
 * discount group dimension id in the current table row. Load must run first, because it supplies
 * both destination field names used by Execute.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    #region Usings

    using System;
    using System.Collections.Generic;
    using System.Xml.Linq;
    using OblaTec.BW2Browser.Tools;

    #endregion

    public class ExportAccountDiscountType : MappingItem
    {
        #region Properties

        public string ShopAccountDiscountType
        {
            get;
            private set;
        }

        public string ShopAccountDiscountCode
        {
            get;
            private set;
        }

        #endregion

        public override void Load(XElement element)
        {
            ShopAccountDiscountType = LoadOutArgument(element, "shopAccountDiscountType", true);
            ShopAccountDiscountCode = LoadOutArgument(element, "shopAccountDiscountCode", true);
        }

        #region Implementation of MappingItem

        public override IEnumerable<string> DestinationProperties
        {
            // Lists both field names that Execute writes. Both are null if Load has not run.
            get { return new []{ShopAccountDiscountType, ShopAccountDiscountCode}; }
        }

        public override void Execute(Table table, int index, IShopData data, ExecutionContext context)
        {
            var discountId = Convert.ToInt64(table.GetValue(index, "Discount_Account_Sales_DiscountGroup_Dimension_ID"));
            // An id of 0 means the account has no discount group: a fixed literal is written as
            // the type and the code is empty. Any other id writes the group literal, with the
            // dimension's short text from the portal cache as the code.
            if (discountId == 0)
            {
                data[ShopAccountDiscountType] = "Alle Debitoren";
                data[ShopAccountDiscountCode] = String.Empty;
            }
            else
            {
                data[ShopAccountDiscountType] = "Debitorenrabattgruppe";
                data[ShopAccountDiscountCode] = Portal.Cache.GetItemTextShort(discountId);
            }
        }

        #endregion
    }
}
