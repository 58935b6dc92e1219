/*
 * SMS activity template: it targets the SMS business object and, after the base class reads the
 * shared fields, adds the SendImmediately flag that GenerateSms uses to send the message at once
 * or only save it.
 */
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite.Activities;
using System.Collections.Generic;
using Constants = Nortavex.Business.Constants;

namespace Nortavex.Business.Activities.Generation.Templates
{
    public class SmsTemplate : ActivityTemplate
    {
        public bool SendImmediately { get; set; }

        public override string GeneratedBusinessObjectGuid
        {
            [System.Diagnostics.CodeAnalysis.SuppressMessage("Code", "CD0401:Clone Detection", Justification = "Blindly generated class.")]
            get { return Constants.Activities.Objects.Sms.Guid; }
        }

        protected override void InitFields(IDictionary<string, Table> tables, BusinessItem bi)
        {
            // First of all, call the base class method.
            base.InitFields(tables, bi);

            this.SendImmediately = bi.Properties["ActivityTemplate_SendImmediately"].ValueAsBoolean;
        }
    }
}
