/*
 * Dialog that gathers a start date and two switches through runtime properties added when it is
 * created. The Set methods fill those properties, and the public getters are copied from them only
 * when OK is clicked. Until then they keep their defaults, MinValue and false.
 */
using System;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BusinessSuite;

namespace Nortavex.Business.Sales.Contracts
{
    public class CreateContractVersionDialog : BusinessSuiteBase
    {
        /// <summary>
        /// Filled only on OK, with the time part removed.
        /// </summary>
        public DateTime DateStart { get; private set; }

        public bool RecalculatePrices { get; private set; }

        public bool UpdateTaxcodes { get; private set; }

        /// <summary>
        /// Writes only the runtime property, so DateStart shows the value only after OK.
        /// </summary>
        public void SetDateStart(DateTime value)
        {
            Properties["Runtime_DateStart"].Value = value;
        }

        public void SetRecalculatePrices(bool value)
        {
            Properties["Runtime_RecalculatePrices"].Value = value;
        }

        public void SetUpdateTaxcodes(bool value)
        {
            Properties["Runtime_UpdateTaxcodes"].Value = value;
        }

        /// <summary>
        /// The runtime properties exist only after this runs, so the Set methods and the OK handler
        /// depend on it.
        /// </summary>
        protected override void OnCreate()
        {
            base.OnCreate();
            Properties.Add("Runtime_DateStart", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, true,
                PropertyInfo.ContentType.ctNormal, 0);
            Properties.Add("Runtime_RecalculatePrices", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, true,
                PropertyInfo.ContentType.ctNormal, 0);
            Properties.Add("Runtime_UpdateTaxcodes", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, true, 
                PropertyInfo.ContentType.ctNormal, 0);
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            // The button name and event name are matched ignoring case.
            if (string.Equals(sender.Name, "btnOk", StringComparison.InvariantCultureIgnoreCase)
                && string.Equals(e.Name, "Click", StringComparison.InvariantCultureIgnoreCase))
            {
                // Date drops any time part, so a value of 14:30 on a day becomes that day at
                // midnight.
                DateStart = Properties["Runtime_DateStart"].ValueAsDateTime.Date;
                RecalculatePrices = Properties["Runtime_RecalculatePrices"].ValueAsBoolean;
                UpdateTaxcodes = Properties["Runtime_UpdateTaxcodes"].ValueAsBoolean;
                DialogResult = BW2DialogResult.OK;
            }
        }
    }
}
