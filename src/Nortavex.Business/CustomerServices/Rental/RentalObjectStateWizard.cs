/*
 * Builds an editing form for rental object states. On creation it copies each property definition
 * of the RentalObjectState business object into its own Properties, skipping names that start with
 * Item_. A click on btnOk checks every property for missing data and sets DialogResult to OK only
 * if none is missing. The copy methods move values between the form and a RentalObjectState, in
 * either direction, through CopyFrom.
 */
using System;
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.Business.CustomerServices.Rental
{
    public class RentalObjectStateWizard : BusinessSuiteBase
    {
        /// <summary>
        /// Properties whose names begin with this prefix are not copied into the form.
        /// </summary>
        const string SystemTablePrefix = "Item_";

        #region Methods

        protected override void OnCreate()
        {
            base.OnCreate();
            CreateRentalObjectStateProperies();
        }

        protected virtual void CreateRentalObjectStateProperies()
        {
            var businessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos[Constants.CustomerServices.Objects.RentalObjectState.Guid];

            for (int i = 0; i < businessObjectInfo.PropertyInfos.Count; i++)
            {
                var propertyInfo = businessObjectInfo.PropertyInfos[i];

                // The comparison ignores case, so a name starting with "ITEM_" is skipped too.
                if (!propertyInfo.Name.StartsWith(SystemTablePrefix, StringComparison.InvariantCultureIgnoreCase))
                {
                    Properties.Add(propertyInfo.Name, propertyInfo.DataType, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
                }
            }

            // The type property is given the same enum choices that RentalObjectState.OnCreate
            // assigns.
            Properties["RentalObjectState_Type"].SetListItemsFromEnum(typeof(RentalObjectStateType));
        }

        protected override void OnControlEvent(OblaTec.BW2Browser.Forms.Control sender, OblaTec.BW2Browser.Forms.ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            // Only a Click raised by the control named btnOk is handled, and both names are
            // matched without regard to case.
            if (String.Equals(
                e.Name, "Click", StringComparison.InvariantCultureIgnoreCase) && String.Equals(
                sender.Name, "btnOk", StringComparison.InvariantCultureIgnoreCase))
            {
                try
                {
                    // The first property with missing data throws, so a single click reports at
                    // most one of them. DialogResult is then left as it was.
                    foreach (var property in Properties.GetProperties())
                    {
                        if (property.IsDataMissing)
                            throw new BW2DataMissingException(property, property.FindControl(), null);
                    }
                    DialogResult = BW2DialogResult.OK;
                }
                catch (BW2DataException exc)
                {
                    OnDataException(exc, false);
                }
            }
        }

        #endregion Methods 


        #region Methods

        public virtual void CopyFromRentalObjectState(RentalObjectState rentalObjectState)
        {
            // Fills this form from an existing state record.
            base.CopyFrom(rentalObjectState);
        }

        public virtual void CopyToRentalObjectState(RentalObjectState rentalObjectState)
        {
            // Writes the form's values back into the given state record.
            rentalObjectState.CopyFrom(this);
        }

        #endregion Methods 
    }
}
