/*
 * Handles one employee's monthly breakdown of a sales target item: twelve monthly amounts plus a
 * total. When created under a sales target item, it copies the parent's item ID, currency and
 * period into runtime properties and into DateFrom/DateTo. OnLayout and CalculateMonthBudget use
 * those dates to choose which months are editable and which receive a share of the total. Amounts
 * must be multiples of 0.05, two buttons spread the total over the months or sum the months into
 * the total, and saving fails while the months and the total differ. Read-only state follows the
 * parent item.
 */
using System;
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite.Financials.Budgets;
using static OblaTec.BW2Browser.BusinessObjects.BusinessProperty;
using Nortavex.Utils;
using Constants = Nortavex.Business.Constants;

namespace Nortavex.Business.ERP.SalesTargets
{
    public class SalesTargetItemPersonnel : BusinessSuiteBase
    {
        /// <summary>
        /// These are set only when the parent is a sales target item; otherwise they keep
        /// DateTime's default value.
        /// </summary>
        protected DateTime DateFrom;
        protected DateTime DateTo;

        protected override void OnCreate()
        {
            base.OnCreate();
            Properties.Add( Constants.Sales.Fields.SalesTarget.Runtime_Currency_ID, BusinessPropertyDataTypeEnum.tInteger, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0 );
            Properties.Add( Constants.Sales.Fields.SalesTarget.Runtime_DateFrom, BusinessPropertyDataTypeEnum.tDate, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0 );
            Properties.Add( Constants.Sales.Fields.SalesTarget.Runtime_DateTo, BusinessPropertyDataTypeEnum.tDate, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0 );

            // Everything below runs only under a parent whose business object is the sales target
            // item object. The runtime properties above are still added for any parent.
            if ( Parent == null || Parent?.BusinessObject.ID != Constants.Sales.Objects.SalesTargetItem.Id )
                return;

            // Init itemID
            if ( ID == 0 && Parent != null && Parent.Properties.Exists( Constants.Sales.Fields.SalesTarget.SalesTargetItem_ID ) )
            {
                // Only new rows take the parent item's ID as their foreign key; existing rows keep
                // theirs.
                Properties[Constants.Sales.Fields.SalesTargetItemPersonnel.SalesTargetItemPersonnel_SalesTargetItem_ID].Value = Parent.Properties[Constants.Sales.Fields.SalesTarget.SalesTargetItem_ID].ValueAsInt64;
            }

            // Init raw values
            DateFrom = Parent.Properties[Constants.Sales.Fields.SalesTarget.Runtime_DateFrom].ValueAsDateTime;
            DateTo = Parent.Properties[Constants.Sales.Fields.SalesTarget.Runtime_DateTo].ValueAsDateTime;

            Properties[Constants.Sales.Fields.SalesTarget.Runtime_Currency_ID].ManagedValue = Parent.Properties[Constants.Sales.Fields.SalesTarget.Runtime_Currency_ID].ValueAsInt64;
            Properties[Constants.Sales.Fields.SalesTarget.Runtime_DateFrom].ManagedValue = DateFrom;
            Properties[Constants.Sales.Fields.SalesTarget.Runtime_DateTo].ManagedValue = DateTo;
        }

        protected override void OnLayout()
        {
            base.OnLayout();
            // Months outside the parent period are locked, and open months that are empty start at
            // zero, so the sum checks see numbers rather than empty values.
            for ( int i = 1; i <= 12; i++ )
            {
                var monthProperty = GetMonthAmountProperty( i );
                monthProperty.ReadOnly = !MonthHelper.IsMonthInPeriod( i, DateFrom, DateTo );
                // Set default value to zero instead of null  
                if ( !monthProperty.ReadOnly && monthProperty.IsEmpty )
                    monthProperty.Value = 0m;
            }
        }

        protected override void OnPropertyValidate( BusinessProperty sender, ref object NewValue, ref bool cancel )
        {
            base.OnPropertyValidate( sender, ref NewValue, ref cancel );
            switch ( sender.Name )
            {
                case Constants.Sales.Fields.SalesTargetItemPersonnel.SalesTargetItemPersonnel_AmountJanCC:
                case Constants.Sales.Fields.SalesTargetItemPersonnel.SalesTargetItemPersonnel_AmountFebCC:
                case Constants.Sales.Fields.SalesTargetItemPersonnel.SalesTargetItemPersonnel_AmountMarCC:
                case Constants.Sales.Fields.SalesTargetItemPersonnel.SalesTargetItemPersonnel_AmountAprCC:
                case Constants.Sales.Fields.SalesTargetItemPersonnel.SalesTargetItemPersonnel_AmountMayCC:
                case Constants.Sales.Fields.SalesTargetItemPersonnel.SalesTargetItemPersonnel_AmountJunCC:
                case Constants.Sales.Fields.SalesTargetItemPersonnel.SalesTargetItemPersonnel_AmountJulCC:
                case Constants.Sales.Fields.SalesTargetItemPersonnel.SalesTargetItemPersonnel_AmountAugCC:
                case Constants.Sales.Fields.SalesTargetItemPersonnel.SalesTargetItemPersonnel_AmountSepCC:
                case Constants.Sales.Fields.SalesTargetItemPersonnel.SalesTargetItemPersonnel_AmountOctCC:
                case Constants.Sales.Fields.SalesTargetItemPersonnel.SalesTargetItemPersonnel_AmountNovCC:
                case Constants.Sales.Fields.SalesTargetItemPersonnel.SalesTargetItemPersonnel_AmountDecCC:
                case Constants.Sales.Fields.SalesTargetItemPersonnel.SalesTargetItemPersonnel_AmountTotalCC:
                    // A cleared amount becomes zero instead of empty. A non-zero remainder by 0.05
                    // rejects the value: 12.34 leaves 0.04 and is refused, while 12.35 is
                    // accepted.
                    if ( NewValue == null )
                    {
                        NewValue = 0m;
                    }
                    else if ( decimal.Remainder( Convert.ToDecimal( NewValue ), 0.05m ) != 0m )
                    {
                        // If modulo is not equal to '0',  discard the value
                        cancel = true;
                    }
                    break;
            }
        }

        protected override void OnBeforeSave( ref bool Cancel )
        {
            // Empty months count as zero. Example: months of 100 and 50 against a total of 140
            // throw, and the exception stops the save before the base handler runs.
            decimal sumOverMonths = 0;
            for ( int i = 1; i <= 12; i++ )
            {
                if ( !GetMonthAmountProperty( i ).IsEmpty )
                    sumOverMonths += GetMonthAmountProperty( i ).ValueAsDecimal;
            }
            decimal total = Properties[Constants.Sales.Fields.SalesTargetItemPersonnel.SalesTargetItemPersonnel_AmountTotalCC].ValueAsDecimal;
            if ( sumOverMonths != total )
            {
                var l = new LocalizableException( "SalesTargetSumOfMonths", "The sum of all monthly targets doesn't match the total target. Sum of all months: [{sum:f2}], expected total: [{total:f2}]." );
                l.LocalizableMessage.SetDecimal( "sum", sumOverMonths );
                l.LocalizableMessage.SetDecimal( "total", total );
                throw l;
            }

            base.OnBeforeSave( ref Cancel );
        }
         
        protected override void OnControlEvent( Control sender, ControlEventArg e )
        {
            // The two buttons route to the same methods that are exposed as callable actions.
            if ( sender.Name == Constants.Sales.Controls.SalesTargets.ButtonDistributeAmount && e.Name == "Click" )
            {
                CalculateMonthBudget();
            }

            if ( sender.Name == Constants.Sales.Controls.SalesTargets.ButtonCalcSum && e.Name == "Click" )
            {
                CalculateBudgetSum();
            }   
        }

        /// <summary>
        /// Recomputes the lock from the parent on each call, starting from editable.
        /// </summary>
        protected override void SetReadOnly()
        {
            base.ReadOnly = false;

            base.SetReadOnly();

            if ( ReadOnly )
                return;

            // Skip if parent doesn't contain status (gracefull)
            if ( Parent == null || !Parent.Properties.Exists( Constants.Sales.Fields.SalesTargetItem.SalesTargetItem_Status_Dimension_ID ) )
                return;

            // The row locks when the parent item is read-only or the parent's status is completed.
            ReadOnly = Parent.ReadOnly || Parent.Properties.Exists( Constants.Sales.Fields.SalesTargetItem.SalesTargetItem_Status_Dimension_ID ) && Parent.Properties[Constants.Sales.Fields.SalesTargetItem.SalesTargetItem_Status_Dimension_ID].ValueAsInt64 == Constants.Sales.Dimensions.SalesTargetItemStatusCompleted.Id;
        }

        private BusinessProperty GetMonthAmountProperty( int monthOfYear )
        {
            if ( monthOfYear < 1 || monthOfYear > 12 )
                throw new ArgumentException( "monthOfYear" );
            // The property name is built from the MonthShort name for the number, so those names
            // must match the monthly amount fields listed in OnPropertyValidate.
            return Properties[ "SalesTargetItemPersonnel_Amount" + Enum.GetName( typeof( MonthShort ), monthOfYear ) + "CC"];
        }

        [CallableAction( default(CallableActionMode) )]
        public void CalculateMonthBudget()
        {
            // Spreads the total evenly over the months inside the period, in 0.05 steps. Nothing
            // happens when the total is empty.
            if ( Properties[Constants.Sales.Fields.SalesTargetItemPersonnel.SalesTargetItemPersonnel_AmountTotalCC].IsEmpty )
            {
                return;
            }

            // Counts the months inside the period. At zero or one month, the whole total is the
            // amount; with zero months nothing is written.
            int inPeriod = 0;

            for ( int i = 1; i <= 12; i++ )
            {
                if ( MonthHelper.IsMonthInPeriod( i, DateFrom, DateTo ) && inPeriod < 12 )
                    inPeriod++;
            }

            var diff = 0.05m;
            decimal rest = 0;
            decimal total = Properties[Constants.Sales.Fields.SalesTargetItemPersonnel.SalesTargetItemPersonnel_AmountTotalCC].ValueAsDecimal;
            decimal amount = 0;
            if ( inPeriod > 1 )
            {
                // The remainder is whatever the divided amount leaves uncovered. Example: a total
                // of 100 over 3 months with amount 33.30 gives rest = 100 − 99.90 = 0.10.
                amount = FinancialAccountBudgetItem.Divide( total, inPeriod, diff );
                rest = total - inPeriod * amount;
            }
            else
                amount = total;

            for ( int i = 1; i <= 12; i++ )
            {
                if ( MonthHelper.IsMonthInPeriod( i, DateFrom, DateTo ) )
                {
                    decimal monthAmount = amount;
                    // The remainder is handed out 0.05 at a time to the earliest in-period months.
                    // Continuing the example, the first two months get 33.35 and the third gets
                    // 33.30.
                    if ( rest > 0 )
                    {
                        rest -= diff;
                        monthAmount += diff;
                    }
                    GetMonthAmountProperty( i ).ManagedValue = monthAmount;
                }
            }
        }

        [CallableAction( default(CallableActionMode) )]
        public void CalculateBudgetSum()
        {
            // Adds every non-empty month and writes the result into the total, the same sum
            // OnBeforeSave checks, so a save straight after this passes that check.
            decimal calculatedSum = 0;
            for ( int i = 1; i <= 12; i++ )
            {
                if ( !GetMonthAmountProperty( i ).IsEmpty )
                    calculatedSum += GetMonthAmountProperty( i ).ValueAsDecimal;
            }

            Properties[Constants.Sales.Fields.SalesTargetItemPersonnel.SalesTargetItemPersonnel_AmountTotalCC].ManagedValue = calculatedSum ;
        }
    }
}
