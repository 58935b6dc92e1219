/*
 * Fills the option lists of a rent type settings item. On create, a custom integer dimension takes
 * its choices from the RentalNoteInputQuantityMode enum. On layout, a custom text dimension
 * becomes a drop-down of the concrete invoicing strategy class names found among the application's
 * business item types.
 */
namespace Nortavex.Business.Sales.Rental
{
    using OblaTec.BusinessSuite;
    using OblaTec.BW2Browser.BusinessObjects;
    using OblaTec.BW2Browser.Controls;
    using OblaTec.BW2Browser.Tools;
    using System;

    public class RentTypeSettings : BusinessSuiteBase
    {
        protected override void OnCreate()
        {
            base.OnCreate();
            base.Properties["Dimension_CustomInteger01"].SetListItemsFromEnum(typeof(RentalNoteInputQuantityMode), "RentalNoteInputQuantityMode_");
        }

        protected override void OnLayout()
        {
            base.OnLayout();
            this.FillOutInvoicingPolicies();
        }

        private void FillOutInvoicingPolicies()
        {
            BusinessProperty property = base.Properties["Dimension_CustomVarchar01"];
            // Nothing happens when the property or its input control is missing.
            InputControl control = (property == null) ? null : (property.FindControl() as InputControl);
            if (control != null)
            {
                control.ListAsDropDown = true;
                // The current value is kept before the list is replaced and written back
                // afterwards. ListStrict false lets a stored name that is absent from the new list
                // remain.
                object currentValue = property.Value;
                ListItems items = new ListItems(false);
                foreach (Type type in base.Application.BusinessItems().GetTypes())
                {
#pragma warning disable CS0618
                    if (typeof(IRentalInvoicingStrategy).IsAssignableFrom(type) && !type.IsAbstract)
#pragma warning restore CS0618
                    {
                        items.Add(type.Name, type.Name);
                    }
                }
                property.ListItems = items;
                property.ListStrict = false;
                property.Value = currentValue;
            }
        }
    }
}
