/*
 * Manages a sales target header and the budget-calculation grid that summarises it. On create it
 * adds runtime properties for a filter date range, an employee filter and an aggregate-by-employee
 * flag, and sets defaults for status and company. Validation keeps the target period under a year
 * and holds the filter dates to whole months inside that period; changes to the target dates pull
 * the filter dates back inside it. Changing any filter or the status refreshes the grid, and the
 * grid's refreshing event hands its table to an aggregator. The status actions each set the status
 * dimension, recompute read-only state and save.
 */
using System;
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite.Financials.Budgets;
using static OblaTec.BW2Browser.BusinessObjects.BusinessProperty;
using Nortavex.Business.ERP.SalesTargets.Aggregation;
using Nortavex.Utils;
using Constants = Nortavex.Business.Constants;

namespace Nortavex.Business.ERP.SalesTargets
{
    public class SalesTarget : BusinessSuiteBase
    {
        /// <summary>
        /// Adds the filter and runtime properties before defaults are applied, because the
        /// validation, change and aggregation handlers below read them by name.
        /// </summary>
        protected override void OnCreate()
        {
            base.OnCreate();
            Properties.Add( Constants.Sales.Fields.SalesTarget.Filter_DateFrom, BusinessPropertyDataTypeEnum.tDate, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0 );
            Properties.Add( Constants.Sales.Fields.SalesTarget.Filter_DateTo, BusinessPropertyDataTypeEnum.tDate, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0 );
            Properties.Add( Constants.Sales.Fields.SalesTarget.Runtime_AggregateByEmployee, BusinessPropertyDataTypeEnum.tBoolean, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0 );

            // The employee filter gets a browse GUID for the employees group, so it is chosen from
            // that list.
            Properties.Add( Constants.Sales.Fields.SalesTarget.Filter_Personnel_ID, BusinessPropertyDataTypeEnum.tInteger, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0 ).BrowseGUID = Constants.Organization.Groups.Employees.Guid;
            
            SetDefaultValues();
        }

        private void SetDefaultValues()
        {
            // Set default values only after creation (not after SaveAndNew)
            if (ID == 0 )
            {
                // A new target starts in the in-process status, which ProcessAggregationTable
                // skips and SetReadOnly leaves editable.
                Properties["SalesTarget_Status_Dimension_ID"].ManagedValue = Constants.Sales.Dimensions.SalesTargetStatusInProcess.Id;
            }

            SetDefaultCompany();
        }

        /// <summary>
        /// Presets the company on new objects only, and only when the company selector cache is
        /// enabled. The company is set only if the user holds permission for it in the sales
        /// cluster; otherwise the field stays as it was.
        /// </summary>
        private void SetDefaultCompany()
        {
            if (ID != 0)
                return; // Skip if not newly created object

            if (!OblaTec.BusinessSuite.KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.Enabled)
                return; // Skip if company cluster module is not active
            
            try
            {
                var cache = OblaTec.BusinessSuite.KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance;
                var currentCompanyId = cache.CurrentUserCompany;
                if (cache.DoesUserHaveCompanyPermission(currentCompanyId, Constants.Companies.Clusters.Sales))
                {
                    Properties["SalesTarget_Company_ID"].Value = currentCompanyId;
                }
            }
            catch (Exception ex)
            {
                // Any failure while reading the cache is logged and swallowed, so creation goes on
                // without a default company.
                Portal.Trace.Log(ex, "Failed to load user setting for a dialog");
            }
        }

        /// <summary>
        /// Seeds the filter range from the target period on every layout.
        /// </summary>
        protected override void OnLayout()
        {
            base.OnLayout();

            // In the object definition the Filter_DateFrom and Filter_DateTo properties are bound to some DB fields to avoid "IsNull" issues.
            var previous = Properties.SuppressPropertyChanged;
            try
            {
                // Notifications are suppressed so that this copy does not run the
                // OnPropertyChanged clamping or a grid refresh. The earlier flag is restored in
                // finally, so an outer suppression survives and an exception cannot leave
                // notifications switched off.
                Properties.SuppressPropertyChanged = true;
                Properties[Constants.Sales.Fields.SalesTarget.Filter_DateFrom].ManagedValue = Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_DateFrom].Value;
            }
            finally
            {
                Properties.SuppressPropertyChanged = previous;
            }

            // For a target that has already started, filter-to is set to the current time. For a
            // target that starts in the future, it is set to the start date. Both assignments go
            // through OnPropertyValidate, which snaps filter-to to month end and caps it at the
            // target end.
            if (Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_DateFrom].ValueAsDateTime < DateTime.Now)
            {
                // Set to today if the Sales target date period overlaps.
                Properties[Constants.Sales.Fields.SalesTarget.Filter_DateTo].ManagedValue = DateTime.Now;
            }
            else
            {
                Properties[Constants.Sales.Fields.SalesTarget.Filter_DateTo].ManagedValue = Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_DateFrom].Value;
            }
        }

        protected override void OnPropertyValidate( BusinessProperty sender, ref object NewValue, ref bool cancel )
        {
            base.OnPropertyValidate( sender, ref NewValue, ref cancel );

            switch ( sender.Name )
            {
                case Constants.Sales.Fields.SalesTarget.SalesTarget_DateFrom :
                    // The range check runs only when both ends are known; a null new value or an
                    // empty opposite date skips it.
                    if ( NewValue == null || Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_DateTo].IsEmpty )
                        break;
                    DateTime dFrom = Convert.ToDateTime( NewValue );
                    DateTime dTo = Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_DateTo].ValueAsDateTime;
                    // The helper shows its own message, so this case only turns its result into a
                    // cancel.
                    cancel = !SalesTargetDatesRangeIsValid( dFrom, dTo );
                    break;
                case Constants.Sales.Fields.SalesTarget.SalesTarget_DateTo :
                    if ( NewValue == null || Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_DateFrom].IsEmpty )
                        break;
                    DateTime dTo2 = Convert.ToDateTime( NewValue );
                    DateTime dFrom2 = Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_DateFrom].ValueAsDateTime;
                    cancel = !SalesTargetDatesRangeIsValid( dFrom2, dTo2 );
                    break;
                // Filter-from is snapped to the first day of its month but never earlier than the
                // target start. Example: a target starting on the 15th with a pick of the 20th of
                // that month gives a first-of-month before the start, so the start date (15th) is
                // used. A pick in the next month becomes the 1st of that month.
                case Constants.Sales.Fields.SalesTarget.Filter_DateFrom :
                    if ( NewValue == null )
                    {
                        if ( Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_DateFrom].IsEmpty )
                        {
                            // do not allow to set it to empty
                            cancel = true;
                        }
                        else
                        {
                            // automatically adjust to start date
                            NewValue = Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_DateFrom].ValueAsDateTime;
                        }
                    }
                    if ( !cancel )
                    {
                        DateTime month = DateTimeExtensions.FirstDayOfMonth( Convert.ToDateTime( NewValue ) );
                        if ( month < Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_DateFrom].ValueAsDateTime )
                            NewValue = Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_DateFrom].Value;
                        else
                            NewValue = month;
                        // The range check runs on the adjusted value, so a date past the target
                        // end still cancels after snapping.
                        cancel = !FilterDateValueIsInValidRange( Convert.ToDateTime( NewValue ) );
                    }                   
                    // One message covers both reasons for cancelling: an empty value with no
                    // target start, and a date outside the period.
                    if ( cancel )
                        GetInteractive<IInteractive>().ShowInformation( new ShowInformationInfo { Message = "DateNotWithinPeriod", IsExclamation = true } );
                    break;
                case Constants.Sales.Fields.SalesTarget.Filter_DateTo :
                    // A cleared filter-to falls back to the current time before snapping.
                    DateTime month2 = DateTime.Now;              
                    if ( NewValue != null )
                    {
                        month2 = Convert.ToDateTime( NewValue );
                    }                   
                    
                    // Find the last day of the month
                    month2 = DateTimeExtensions.LastDayOfMonth( month2 );

                    // restrict to end date
                    if ( month2 > Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_DateTo].ValueAsDateTime)
                    {
                        // Set to the end date 
                        month2 = Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_DateTo].ValueAsDateTime;
                    }

                    // NewValue is overwritten even when cancelled, but cancelling still rejects
                    // the change.
                    cancel = !FilterDateValueIsInValidRange( month2 );
                    NewValue = month2;
                    if ( cancel )
                        GetInteractive<IInteractive>().ShowInformation( new ShowInformationInfo { Message = "DateNotWithinPeriod", IsExclamation = true } );
                    break;
            }
        }

        /// <summary>
        /// Dates are compared by calendar day, so times of day are ignored and equal dates pass.
        /// The second check rejects any end on or after the start plus one year, so the longest
        /// allowed period is one year minus a day. Example: start on day D gives a latest allowed
        /// end of D plus one year minus one day.
        /// </summary>
        private bool SalesTargetDatesRangeIsValid( DateTime dateFrom, DateTime dateTo )
        {
            // from-date before to-date
            if ( dateFrom.Date > dateTo.Date )
            {
                GetInteractive<IInteractive>().ShowInformation( new ShowInformationInfo { Message = "DateFromSmallerDateTo", IsExclamation = true } );
                return false;
            }

            // max one year
            // result: from-date equals 01.04 and to-date equals 1.4 should be invalid
            if ( (dateFrom.AddYears( 1 ).Date <= dateTo.Date))          
            {
                GetInteractive<IInteractive>().ShowInformation( new ShowInformationInfo { Message = "PeriodMaxOneYear", IsExclamation = true } );
                return false;
            }

            return true;
        }

        /// <summary>
        /// Bounds are inclusive and compare full DateTime values, including time. Both validation
        /// paths for filter dates share this check.
        /// </summary>
        private bool FilterDateValueIsInValidRange( DateTime value )
        {
            // if Period is not set yet, allow anything
            return Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_DateFrom].IsEmpty ||
                   Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_DateTo].IsEmpty ||
                   Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_DateFrom].ValueAsDateTime <= value &&
                   value <= Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_DateTo].ValueAsDateTime;
        }

        /// <summary>
        /// Keeps the filter dates inside the target period after it changes, then refreshes the
        /// grid when a property that affects aggregation changed.
        /// </summary>
        protected override void OnPropertyChanged( BusinessProperty sender, object OldValue )
        {
            base.OnPropertyChanged( sender, OldValue );

            switch ( sender.Name )
            {
                case Constants.Sales.Fields.SalesTarget.SalesTarget_DateFrom :
                    DateTime dFrom = Convert.ToDateTime( sender.Value );

                    // restrict filter date from
                    if ( (Properties[Constants.Sales.Fields.SalesTarget.Filter_DateFrom].ValueAsDateTime < dFrom) )
                    {
                        // Filter dates are moved with Value rather than ManagedValue, so the
                        // filter properties take their own change handling, which in turn
                        // refreshes the grid.
                        Properties[Constants.Sales.Fields.SalesTarget.Filter_DateFrom].Value = dFrom;
                    }
                    // restrict filter date to
                    if ( (Properties[Constants.Sales.Fields.SalesTarget.Filter_DateTo].ValueAsDateTime < dFrom) )
                    {
                        Properties[Constants.Sales.Fields.SalesTarget.Filter_DateTo].Value = dFrom;
                    }
                    break;
                case Constants.Sales.Fields.SalesTarget.SalesTarget_DateTo :
                    DateTime dTo = Convert.ToDateTime( sender.Value );

                    // restrict filter date from
                    if ( (Properties[Constants.Sales.Fields.SalesTarget.Filter_DateFrom].ValueAsDateTime > dTo) )
                    {
                        Properties[Constants.Sales.Fields.SalesTarget.Filter_DateFrom].Value = dTo;
                    }
                    // restrict filter date to
                    if ( (Properties[Constants.Sales.Fields.SalesTarget.Filter_DateTo].IsEmpty || Properties[Constants.Sales.Fields.SalesTarget.Filter_DateTo].ValueAsDateTime > dTo) )
                    {
                        Properties[Constants.Sales.Fields.SalesTarget.Filter_DateTo].Value = dTo;
                    }
                    break;
            }

            if ( sender.Name == Constants.Sales.Fields.SalesTarget.Filter_DateFrom 
                 || sender.Name == Constants.Sales.Fields.SalesTarget.Filter_DateTo
                 || sender.Name == Constants.Sales.Fields.SalesTarget.Filter_Personnel_ID
                 || sender.Name == Constants.Sales.Fields.SalesTarget.SalesTarget_Status_Dimension_ID
                 || sender.Name == Constants.Sales.Fields.SalesTarget.Runtime_AggregateByEmployee)
            {
                // The null-conditional skips the refresh when no form host exists, for example
                // before layout.
                Host?[ Constants.Sales.Controls.SalesTargets.TreeGridBudgetCalculation ].RefreshData();
            }
        }

        protected override void OnControlEvent( Control sender, ControlEventArg e )
        {
            base.OnControlEvent( sender, e );

            switch ( sender.Name )
            {
                case Constants.Sales.Controls.SalesTargets.TreeGridBudgetCalculation :
                    switch ( e.Name )
                    {
                        // The budget grid raises this event while refreshing; its table is filled
                        // here instead of from a query.
                        case OblaTec.BW2Browser.Forms.Control.DataRefreshingEventName :
                            var args = (TreeGrid.RefreshingData) e;
                            Table t = args.Table;
                            ProcessAggregationTable( t );
                            break;
                    }
                    break;
            }
        }

        /// <summary>
        /// Aggregates the grid table for this target. Nothing happens while the target is in
        /// process, so the grid stays as refreshed.
        /// </summary>
        private void ProcessAggregationTable(Table t)
        {
            // Aggregate only when not in process
            if ( Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_Status_Dimension_ID].ValueAsInt64 == Constants.Sales.Dimensions.SalesTargetStatusInProcess.Id )
                return;

            SalesTargetAggregatorBase aggregator;
            // The runtime flag picks per-employee aggregation; otherwise the table is aggregated
            // by group.
            if ( Properties[Constants.Sales.Fields.SalesTarget.Runtime_AggregateByEmployee].ValueAsBoolean )
            {
                aggregator = new SalesTargetAggregatorByEmployee( Portal );
            }
            else
            {
                aggregator = new SalesTargetAggregatorByGroup( Portal );
            }

            long companyId = Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_Company_ID].ValueAsInt64;
            // Filter dates are truncated to whole days before they are passed on.
            DateTime dateFrom = Properties[Constants.Sales.Fields.SalesTarget.Filter_DateFrom].ValueAsDateTime.Date;
            DateTime dateTo =Properties[Constants.Sales.Fields.SalesTarget.Filter_DateTo].ValueAsDateTime.Date;
            long? employeeId = null;
            // An empty employee filter is passed as null rather than as zero.
            if ( !Properties[Constants.Sales.Fields.SalesTarget.Filter_Personnel_ID].IsEmpty )
            {
                employeeId = Properties[Constants.Sales.Fields.SalesTarget.Filter_Personnel_ID].ValueAsInt64;
            }
            
            aggregator.Aggregate( t, companyId, ID, dateFrom, dateTo, employeeId );
        }      

        /// <summary>
        /// Derives the editable state from the target's status and from whether it already has
        /// items.
        /// </summary>
        protected override void SetReadOnly()
        {
            // ReadOnly is reset first so that a lock from an earlier status does not persist when
            // the status returns to in-process.
            base.ReadOnly = false;
            base.SetReadOnly();

            // Form-level read-only, new objects and hidden objects keep what the base decided.
            if ( ReadOnly )
                return;

            if ( ID == 0 )
            {
                return; // New object, skip...
            }

            if ( !Visible )
                return;

            long salesTargetStatus = Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_Status_Dimension_ID].ValueAsInt64;
            bool salesTargetHasDetails = false;
            bool isStatusReadonly = false;
            // Any status other than in-process locks all of the fields below. The item query runs
            // only for in-process targets, because locked targets do not need it.
            if ( salesTargetStatus != Constants.Sales.Dimensions.SalesTargetStatusInProcess.Id )
            {
                isStatusReadonly = true;
            }
            else
            {
                var sqlCheckDetailsAvailable = "SELECT TOP 1 1 FROM terpSalesTargetsItems WHERE SalesTargetItem_SalesTarget_ID = " + ID;
                // The query returns 1 when at least one item row references this target.
                salesTargetHasDetails = Convert.ToInt64( Portal.GetSQLValue( sqlCheckDetailsAvailable ) ) > 0;
            }

            // Sales target name
            Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_Name].ReadOnly = isStatusReadonly;

            // Budget calculation
            var treeGrid = (TreeGrid)Host[ Constants.Sales.Controls.SalesTargets.TreeGridDetails ];
            treeGrid.ReadOnly = isStatusReadonly;
            treeGrid.EnableActions = isStatusReadonly;

            // Company / Target date from / Target date to (can be modified only if no budget calculation is defined)
            Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_Company_ID].ReadOnly = isStatusReadonly || salesTargetHasDetails;
            // Company and period lock once items exist as well as when the status locks, so
            // existing items keep the dates and company they were built on.
            Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_DateFrom].ReadOnly = isStatusReadonly || salesTargetHasDetails;
            Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_DateTo].ReadOnly = isStatusReadonly || salesTargetHasDetails;
        }

        protected override void OnLayoutComplete()
        {
            base.OnLayoutComplete();
            // Re-evaluates locks after layout, when the host controls used for the details grid
            // exist.
            SetReadOnly();
        }

        [CallableAction( default(CallableActionMode) )]
        public void SetEditStatus_Editing()
        {
            Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_Status_Dimension_ID].ManagedValue = Constants.Sales.Dimensions.SalesTargetStatusInProcess.Id;
            SetReadOnly();
            Save();
        }

        [CallableAction( default(CallableActionMode) )]
        public void SetEditStatus_Released()
        {
            AssertReleasedStatusValid();
            Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_Status_Dimension_ID].ManagedValue = Constants.Sales.Dimensions.SalesTargetStatusReleased.Id;
            SetReadOnly();
            Save();
        }

        [CallableAction( default(CallableActionMode) )]
        public void SetEditStatus_Closed()
        {
            Properties[Constants.Sales.Fields.SalesTarget.SalesTarget_Status_Dimension_ID].ManagedValue = Constants.Sales.Dimensions.SalesTargetStatusCompleted.Id;
            SetReadOnly();
            Save();
        }

        private void AssertReleasedStatusValid()
        {
            // Looks for any item of this target whose status is not completed. One row is enough
            // to block the release with a localizable error.
            var sqlValidateNotCompletedItems = $@"SELECT TOP 1 1 
    FROM terpSalesTargetsItems 
    WHERE SalesTargetItem_SalesTarget_ID={ID} 
    AND SalesTargetItem_Status_Dimension_ID<>{Constants.Sales.Dimensions.SalesTargetItemStatusCompleted.Id}";
            if ( Portal.GetTableNoCacheUpdate( sqlValidateNotCompletedItems ).RowCount != 0 )
            {
                throw new LocalizableException( "SalesTarget.ReleaseFailed", "Sales target elements need to be completed in order to release sales order" );
            }
        }
    }
}
