/*
 * Lets the current user choose create-event subscriptions per business object and assignment
 * subscriptions per business object and property. The choices are shown in two tree grids with a
 * boolean Enabled column. The stored subscriptions are loaded from two tables in OnCreate, and the
 * grids are filled from them after layout. On Save, the selected sets are compared with the stored
 * sets, and only the differences are deleted or inserted as subscription items. Closing in any
 * other way goes through OnCheckForSave, which asks about unsaved changes.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Windows.Forms;
using static OblaTec.BW2Browser.Cache;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.Reports;
using OblaTec.BW2Global;
using OblaTec.BusinessSuite.Search;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Common.Groups;
using static Nortavex.Business.Constants.Common.Objects;

namespace Nortavex.Business.Common.ItemFollowing
{
    public class UserEventSubscriptionsOverview : BusinessSuiteBase
    {
        /// <summary>
        /// Like the other Runtime_ columns, this column is added to the grid tables in code rather
        /// than read from a table.
        /// </summary>
        private const string EnabledColumnName = "Runtime_Enabled";

        private const string CreateSubscriptionsTreeGridName = "TGCreate";
        private const string AssignmentSubscriptionsTreeGridName = "TGAssignment";

        private const string SaveActionKey = "SaveSubscriptions";
        private const string CancelActionKey = "Cancel";

        private TreeGrid? CreateSubscriptionsTreeGrid;
        private TreeGrid? AssignmentSubscriptionsTreeGrid;

        /// <summary>
        /// Holds the business-object ids stored for the user. Process replaces it after each save,
        /// so later comparisons are against what was last written.
        /// </summary>
        private HashSet<long> userCreateSubscriptions;
        /// <summary>
        /// Stored assignment subscriptions, keyed by the pair of business-object id and property
        /// name. The same pair can therefore appear for several objects or several properties.
        /// </summary>
        private HashSet<(long Boid, string PropertyName)> userAssignmentSubscriptions;

        protected override void OnCreate()
        {
            base.OnCreate();

            Menus.Add(SaveActionKey, "Save", "disk");
            Menus.Add(CancelActionKey, CancelActionKey);

            userCreateSubscriptions = GetUserCreateSubscriptions();
            userAssignmentSubscriptions = GetUserAssignmentSubscriptions();

            // None marks the dialog as not yet closed through Save or Cancel. OnCheckForSave
            // only asks about unsaved changes while it is still None.
            DialogResult = BW2DialogResult.None;
        }

        protected override void OnFillToolBar()
        {
            base.OnFillToolBar();

            // Looks up the menu items registered under these keys in OnCreate.
            Host.ToolBar.Add(Menus[SaveActionKey], true);
            Host.ToolBar.AddSeparator();

            Host.ToolBar.Add(Menus[CancelActionKey], true);
            Host.ToolBar.AddSeparator();
        }

        protected override void OnLayoutComplete()
        {
            base.OnLayoutComplete();
            // A layout without one of these grids leaves the field null. Every method that uses
            // the grids then skips it and treats its stored choices as unchanged.
            CreateSubscriptionsTreeGrid = Host[CreateSubscriptionsTreeGridName] as TreeGrid;
            AssignmentSubscriptionsTreeGrid = Host[AssignmentSubscriptionsTreeGridName] as TreeGrid;

            InitCreateSubscriptionsTreeGrid();
            InitAssignmentSubscriptionsTreeGrid();
        }

        private void InitCreateSubscriptionsTreeGrid()
        {
            if (CreateSubscriptionsTreeGrid == null)
            {
                return;
            }

            var table = CreateSubscriptionsTreeGrid.InnerTable;
            table.Columns.Add("Runtime_BusinessObject_ID", DataTypeEnum.tLong);
            table.Columns.Add(EnabledColumnName, DataTypeEnum.tBoolean);

            foreach (var boid in GetPossibleCreateSubscriptions())
            {
                // Rows.Add(1) appends one row, and RowCount - 1 addresses it for the following
                // SetValue calls. A row starts enabled only if its id is in the stored set.
                table.Rows.Add(1);
                table.SetValue(table.RowCount - 1, "Runtime_BusinessObject_ID", boid);
                table.SetValue(table.RowCount - 1, EnabledColumnName, userCreateSubscriptions.Contains(boid));
            }
        }

        private HashSet<long> GetUserCreateSubscriptions()
        {
            var sql = $@"SELECT UserCreateEventSubscription_BusinessObject_ID 
FROM terpUserCreateEventSubscriptions 
WHERE UserCreateEventSubscription_User_ID = {Portal.User.ID}";

            // Duplicate stored rows for the same business object collapse into one entry in the
            // HashSet.
            return Portal.GetTableNoCacheUpdate(sql).GetTableRows().Select(r =>
                Convert.ToInt64(r["UserCreateEventSubscription_BusinessObject_ID"])).ToHashSet();
        }

        private HashSet<long> GetSelectedCreateSubscriptions()
        {
            if (CreateSubscriptionsTreeGrid == null)
            {
                // Returns a copy of the stored set, so it compares equal and no row of this kind
                // is deleted or inserted.
                return new HashSet<long>(userCreateSubscriptions);
            }

            // Only rows whose Enabled value is true contribute, and only their business-object ids
            // are kept.
            return CreateSubscriptionsTreeGrid.InnerTable.GetTableRows().Select(r 
                => new ValueTuple<long, bool>(Convert.ToInt64(r["Runtime_BusinessObject_ID"]), 
                    Convert.ToBoolean(r[EnabledColumnName]))).Where(x => x.Item2).Select(x => x.Item1).ToHashSet();
        }

        private IEnumerable<long> GetPossibleCreateSubscriptions()
        {
            return UserCreateEventSubscriptionObjects.MemberIds;
        }

        private void InitAssignmentSubscriptionsTreeGrid()
        {
            if (AssignmentSubscriptionsTreeGrid == null)
            {
                return;
            }

            var table = AssignmentSubscriptionsTreeGrid.InnerTable;
            table.Columns.Add("Runtime_BusinessObject_ID", DataTypeEnum.tLong);
            table.Columns.Add("Runtime_PropertyName", DataTypeEnum.tString);
            table.Columns.Add("Runtime_PropertyName_Caption", DataTypeEnum.tString);
            table.Columns.Add(EnabledColumnName, DataTypeEnum.tBoolean);

            foreach (var entry in GetPossibleAssignmentSubscriptions())
            {
                table.Rows.Add(1);
                table.SetValue(table.RowCount - 1, "Runtime_BusinessObject_ID", entry.Boid);
                table.SetValue(table.RowCount - 1, "Runtime_PropertyName", entry.PropertyName);
                table.SetValue(table.RowCount - 1, "Runtime_PropertyName_Caption", GetCaptionByKey(entry.Caption!));
                // A row is enabled only when both its business-object id and its property name
                // match a stored pair.
                table.SetValue(table.RowCount - 1, EnabledColumnName, userAssignmentSubscriptions.Contains((entry.Boid, entry.PropertyName)));
            }
        }

        private HashSet<(long Boid, string PropertyName)> GetUserAssignmentSubscriptions()
        {
            var sql = $@"SELECT UserItemAssignmentSubscription_Item_BusinessObject_ID, UserItemAssignmentSubscription_Item_PropertyName 
FROM terpUserItemAssignmentSubscriptions 
WHERE UserItemAssignmentSubscription_User_ID = {Portal.User.ID}";

            return Portal.GetTableNoCacheUpdate(sql).GetTableRows().Select(r
                => new ValueTuple<long, string>(Convert.ToInt64(r["UserItemAssignmentSubscription_Item_BusinessObject_ID"]),
                    Convert.ToString(r["UserItemAssignmentSubscription_Item_PropertyName"]))).ToHashSet();
        }

        private HashSet<(long Boid, string PropertyName)> GetSelectedAssignmentSubscriptions()
        {
            if (AssignmentSubscriptionsTreeGrid == null)
            {
                return new HashSet<(long Boid, string PropertyName)>(userAssignmentSubscriptions);
            }

            return AssignmentSubscriptionsTreeGrid.InnerTable.GetTableRows().Select(r
                    => new ValueTuple<long, string, bool>(Convert.ToInt64(r["Runtime_BusinessObject_ID"]),
                        Convert.ToString(r["Runtime_PropertyName"]), Convert.ToBoolean(r[EnabledColumnName])))
                .Where(x => x.Item3).Select(x => new ValueTuple<long, string>(x.Item1, x.Item2)).ToHashSet();
        }

        private IEnumerable<ItemAssignmentEntry> GetPossibleAssignmentSubscriptions()
        {
            // The possible assignment entries come from a provider resolved through
            // ContainerFactory, not from this form.
            var provider = ContainerFactory.GetItem<IItemAssignmentEntryProvider>();
            return provider.GetEntries();
        }

        protected override void OnControlEvent(OblaTec.BW2Browser.Forms.Control sender, OblaTec.BW2Browser.Forms.ControlEventArg e)
        {
            base.OnControlEvent(sender, e);
            if (e.Name == "BeforeEditCell")
            {
                var beforeEditCell = (TreeGrid.BeforeEditCell) e;
                // Handled is set for every column before the column check. Only the Enabled column
                // then has its value changed here, toggled from its current value; a click on
                // false gives true.
                beforeEditCell.Handled = true;
                if (beforeEditCell.ColumnName != EnabledColumnName)
                {
                    return;
                }

                var currentValue = ((TreeGrid) sender).InnerTable.GetValueAsBoolean(beforeEditCell.RowIndex, EnabledColumnName);
                ((TreeGrid) sender).InnerTable.SetValue(beforeEditCell.RowIndex, EnabledColumnName, !currentValue);
            }
        }

        protected override void OnMenuItemClick(string Key, MouseButtons button)
        {
            base.OnMenuItemClick(Key, button);
            if (Key == SaveActionKey)
            {
                // Changes are written before the result is set to OK. Once it is OK,
                // OnCheckForSave no longer asks on close.
                Process();
                DialogResult = BW2DialogResult.OK;
                Close();
            }
            else if (Key == CancelActionKey)
            {
                DialogResult = BW2DialogResult.Cancel;
                Close();
            }
        }

        private void Process()
        {
            var selectedCreateSubscriptions = GetSelectedCreateSubscriptions();
            var selectedAssignmentSubscriptions = GetSelectedAssignmentSubscriptions();

            // SetEquals ignores order, so nothing is written unless at least one set differs from
            // what was stored.
            if (!userCreateSubscriptions.SetEquals(selectedCreateSubscriptions) || 
                !userAssignmentSubscriptions.SetEquals(selectedAssignmentSubscriptions))
            {
                ProcessDifference(selectedCreateSubscriptions, selectedAssignmentSubscriptions);
            }

            // Taking the selected sets as the new stored state means a later OnCheckForSave sees
            // no difference.
            userCreateSubscriptions = selectedCreateSubscriptions;
            userAssignmentSubscriptions = selectedAssignmentSubscriptions;
        }

        private void ProcessDifference(HashSet<long> selectedCreateSubscriptions, HashSet<(long Boid, string PropertyName)> selectedAssignmentSubscriptions)
        {
            ProcessCreateSubscriptionsDifference(selectedCreateSubscriptions);
            ProcessAssignmentSubscriptionsDifference(selectedAssignmentSubscriptions);
        }

        private void ProcessCreateSubscriptionsDifference(HashSet<long> selectedCreateSubscriptions)
        {
            // For example, a stored set {10, 20} and a selection {20, 30} delete the subscription
            // for 10 and insert one for 30.
            var toDelete = userCreateSubscriptions.Except(selectedCreateSubscriptions);
            var toInsert = selectedCreateSubscriptions.Except(userCreateSubscriptions);

            if (toDelete.Any())
            {
                // Resolves the item ids of the user's stored subscriptions for the removed
                // business objects. Each one is then deleted through Portal.DeleteItem.
                var sql =
$@"SELECT UserCreateEventSubscription_ID 
FROM terpUserCreateEventSubscriptions 
WHERE UserCreateEventSubscription_User_ID = {Portal.User.ID}
AND UserCreateEventSubscription_BusinessObject_ID IN ({string.Join(",", toDelete)})";

                var idsToDelete = Portal.GetTableNoCacheUpdate(sql).GetTableRows().Select(r =>
                    Convert.ToInt64(r["UserCreateEventSubscription_ID"]));
                foreach (var idToDelete in idsToDelete)
                {
                    Portal.DeleteItem(idToDelete, Constants.Common.Objects.CreateObjectSubscription.Id);
                }
            }

            foreach (var boid in toInsert)
            {
                BusinessItem? userCreateEventSubscription = null;
                // The finally block closes the item even if setting a property or saving throws.
                try
                {
                    userCreateEventSubscription = Portal.CreateItem(Constants.Common.Objects.CreateObjectSubscription.Guid);
                    userCreateEventSubscription.Properties["UserCreateEventSubscription_BusinessObject_ID"].ManagedValue = boid;
                    userCreateEventSubscription.Properties["UserCreateEventSubscription_User_ID"].ManagedValue = Portal.User.ID;
                    userCreateEventSubscription.SaveAndClose();
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(userCreateEventSubscription);
                }
            }
        }

        private void ProcessAssignmentSubscriptionsDifference(HashSet<(long Boid, string PropertyName)> selectedAssignmentSubscriptions)
        {
            var toDelete = userAssignmentSubscriptions.Except(selectedAssignmentSubscriptions);
            var toInsert = selectedAssignmentSubscriptions.Except(userAssignmentSubscriptions);

            if (toDelete.Any())
            {
                // Builds one parenthesized clause per removed pair, joined with OR. For example,
                // pairs (5, "Owner") and (7, "Agent") give two clauses. Each clause matches both
                // the id and the property name, which is passed through CDBStr before being placed
                // in the query.
                var sql =
$@"SELECT UserItemAssignmentSubscription_ID 
FROM terpUserItemAssignmentSubscriptions 
WHERE UserItemAssignmentSubscription_User_ID = {Portal.User.ID}
AND ({string.Join(" OR ", toDelete.Select(x => $"(UserItemAssignmentSubscription_Item_BusinessObject_ID = {x.Boid} AND UserItemAssignmentSubscription_Item_PropertyName = {x.PropertyName.CDBStr()})"))})";

                var idsToDelete = Portal.GetTableNoCacheUpdate(sql).GetTableRows().Select(r =>
                    Convert.ToInt64(r["UserItemAssignmentSubscription_ID"]));
                foreach (var idToDelete in idsToDelete)
                {
                    Portal.DeleteItem(idToDelete, Constants.Common.Objects.ItemAssignmentSubscription.Id);
                }
            }

            foreach (var entry in toInsert)
            {
                BusinessItem? userItemAssignmentSubscription = null;
                try
                {
                    userItemAssignmentSubscription = Portal.CreateItem(Constants.Common.Objects.ItemAssignmentSubscription.Guid);
                    userItemAssignmentSubscription.Properties["UserItemAssignmentSubscription_Item_BusinessObject_ID"].ManagedValue = entry.Boid;
                    userItemAssignmentSubscription.Properties["UserItemAssignmentSubscription_Item_PropertyName"].ManagedValue = entry.PropertyName;
                    userItemAssignmentSubscription.Properties["UserItemAssignmentSubscription_User_ID"].ManagedValue = Portal.User.ID;
                    userItemAssignmentSubscription.SaveAndClose();
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(userItemAssignmentSubscription);
                }
            }
        }

        protected override void OnCheckForSave(ref bool DontSave, ref bool Cancel)
        {
            // Asks only while no result has been set. Save and Cancel set it before closing, so
            // they skip the question. When CheckSaveLocal returns false, Cancel is set before the
            // base call.
            if (DialogResult == BW2DialogResult.None && !CheckSaveLocal())
            {
                Cancel = true;
            }

            base.OnCheckForSave(ref DontSave, ref Cancel);
        }

        /// <summary>
        /// Returns true when closing may go ahead. It first sets DialogResult to Cancel when
        /// nothing changed or the user declines to save, and to OK after the changes are written.
        /// It returns false only when the user cancels the question.
        /// </summary>
        private bool CheckSaveLocal()
        {
            var selectedCreateSubscriptions = GetSelectedCreateSubscriptions();
            var selectedAssignmentSubscriptions = GetSelectedAssignmentSubscriptions();

            if (userCreateSubscriptions.SetEquals(selectedCreateSubscriptions) &&
                userAssignmentSubscriptions.SetEquals(selectedAssignmentSubscriptions))
            {
                DialogResult = BW2DialogResult.Cancel;
                return true;
            }

            // Cancel is passed as the default result, and a Cancel answer keeps the form open.
            var res = Ask<IInteractive>(YesNoCancelResult.Cancel, "ItemChangedSave", "ItemSave");

            if (res == YesNoCancelResult.Cancel)
            {
                return false;
            }
            else if (res == YesNoCancelResult.No)
            {
                DialogResult = BW2DialogResult.Cancel;
                return true;
            }

            // The Yes answer writes the differences directly through ProcessDifference. The stored
            // sets are not replaced here.
            ProcessDifference(selectedCreateSubscriptions, selectedAssignmentSubscriptions);

            DialogResult = BW2DialogResult.OK;
            return true;
        }
    }
}
