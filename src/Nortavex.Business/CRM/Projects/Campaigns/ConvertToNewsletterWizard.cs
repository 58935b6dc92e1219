/*
 * Dialog item that collects the parameters for converting to a newsletter: a subscription type,
 * plus a mapping from each grid row to a target subscription status. It adds two runtime integer
 * properties filled from enums and looks up the mapping grid once layout is complete. Status cells
 * are edited through one shared property: the cell value is copied into it when editing starts and
 * written back when editing stops. Pressing OK packs the chosen type and the grid's
 * Dimension_ID-to-status pairs into ConversionParameters and closes the dialog with OK.
 */
using System.Collections.Generic;
using System.Linq;
using Nortavex.Utils;

using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;

using Nortavex.BW2Client.Extensions;

namespace Nortavex.Business.CRM.Projects.Campaigns
{
    /// <summary>
    /// This is the result handed out of the wizard. The statusMapping keys are the grid's
    /// Dimension_ID values.
    /// </summary>
    public class ConvertToNewsletterParameters
    {
        public CampaignSubscriptionType campaignSubscriptionType;
        public Dictionary<long, CampaignTargetSubscriptionStatus> statusMapping;
    }
    public class ConvertToNewsletterWizard : BusinessItem
    {
        private const string SubscriptionTypePropertyName = "Runtime_CampaignSubscriptionType";

        /// <summary>
        /// One property serves every status cell, because it is loaded from the cell each time
        /// editing starts.
        /// </summary>
        private const string EditTargetSubscriptionStatusPropertyName = "Runtime_TargetSubscriptionStatus";
        private const string TargetSubscriptionStatusColumnName = "TargetSubscriptionStatus";

        private TreeGrid statusMappingTreeGrid;

        /// <summary>
        /// Stays null until OK is clicked, since it is set only in that branch.
        /// </summary>
        public ConvertToNewsletterParameters ConversionParameters { get; private set; }

        private BusinessProperty EditTargetSubscriptionStatusProperty => Properties[EditTargetSubscriptionStatusPropertyName];
        
        protected override void OnCreate()
        {
            base.OnCreate();

            Properties.Add(SubscriptionTypePropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal)
                .SetListItemsFromEnum(typeof(CampaignSubscriptionType), "CampaignSubscriptionType_");

            var editProperty = Properties.Add(EditTargetSubscriptionStatusPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal);
            editProperty.SetListItemsFromEnum(typeof(CampaignTargetSubscriptionStatus), "CampaignTargetSubscriptionStatus_");

            // Inactive and Bounced are removed from the editor's choices, so a grid edit cannot
            // select them. Values already in the table are left as they are.
            var excludedItems = new[]
            {
                CampaignTargetSubscriptionStatus.Inactive, CampaignTargetSubscriptionStatus.Bounced
            };

            foreach (var item in excludedItems)
            {
                editProperty.ListItems.Remove(editProperty.ListItems.get_GetItem(item));
            }
        }

        protected override void OnLayoutComplete()
        {
            base.OnLayoutComplete();
            // The grid is found by its host control name, and the event handler compares senders
            // against this reference.
            statusMappingTreeGrid = (TreeGrid)Host["TGStatusMapping"];
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            if (ReferenceEquals(sender, statusMappingTreeGrid))
            {
                if (e is TreeGrid.BeforeEditCell editCellArgs)
                {
                    // Marking the event handled and supplying EditProperty makes the grid edit
                    // through the shared property.
                    editCellArgs.Handled = true;
                    editCellArgs.EditProperty = EditTargetSubscriptionStatusProperty;
                    // Copies the row's current status into the shared property before the editor
                    // opens, so the cell's existing choice starts out selected.
                    EditTargetSubscriptionStatusProperty.Value = statusMappingTreeGrid.InnerTable.GetValueAsInt32(editCellArgs.RowIndex, TargetSubscriptionStatusColumnName);
                }

                if (e is TreeGrid.BeforeStopEdit stopCellEditArgs)
                {
                    stopCellEditArgs.Handled = true;
                    stopCellEditArgs.EditProperty = null;
                    // Writes the chosen value back into the row, then refreshes the grid locally
                    // so the new value shows without reloading.
                    statusMappingTreeGrid.InnerTable.SetValue(stopCellEditArgs.RowIndex, TargetSubscriptionStatusColumnName, EditTargetSubscriptionStatusProperty.ValueAsInt32);
                    statusMappingTreeGrid.RefreshDataLocal();
                }
            }
            else if (sender.Name.EqualsIgnoreCase("btnOk") && e.Name.EqualsIgnoreCase("Click"))
            {
                ConversionParameters = new ConvertToNewsletterParameters
                {
                    campaignSubscriptionType = (CampaignSubscriptionType)Properties[SubscriptionTypePropertyName].ValueAsInt32,
                    statusMapping = statusMappingTreeGrid.InnerTable.GetTableRows()
                        .ToDictionary(r => r.AsInt64("Dimension_ID"), r => (CampaignTargetSubscriptionStatus)r.AsInt32(TargetSubscriptionStatusColumnName))
                };
                DialogResult = BW2DialogResult.OK;
            }
        }
    }
}
