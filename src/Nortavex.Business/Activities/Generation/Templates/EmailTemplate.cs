using System.Collections.Generic;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite.Activities;
using Constants = Nortavex.Business.Constants;

namespace Nortavex.Business.Activities.Generation.Templates
{
    /// <summary>
    /// E-mail template. It adds the sender, the send-at-once flag and the embedded pictures on top
    /// of the shared template fields.
    /// </summary>
    public class EmailTemplate : ActivityTemplate
    {
        public override string GeneratedBusinessObjectGuid
        {
            [System.Diagnostics.CodeAnalysis.SuppressMessage("Code", "CD0401:Clone Detection", Justification = "Blindly generated class.")]
            get { return Constants.Activities.Objects.Email.Guid; }
        }

        public string From { get; set; }
        public bool SendImmediately { get; set; }
        public Dictionary<string, byte[]> Pictures { get; private set; }

        /// <summary>
        /// Base fields are set first. The e-mail fields below only add to them.
        /// </summary>
        protected override void InitFields(IDictionary<string, Table> tables, BusinessItem bi)
        {
            // First of all, call the base class method.
            base.InitFields(tables, bi);

            // Now set the email related fields.
            this.Pictures = new Dictionary<string, byte[]>();
            // The item is cast to the library's e-mail template type to read its
            // pictures. Each entry is copied into a new dictionary owned by this template.
            foreach (KeyValuePair<string, byte[]> pair in ((OblaTec.BusinessSuite.Activities.EmailTemplate)bi).Pictures)
            {
                this.Pictures.Add(pair.Key, pair.Value);
            }

            this.From = bi.Properties["ActivityTemplate_From"].ValueAsString;
            this.SendImmediately = bi.Properties["ActivityTemplate_SendImmediately"].ValueAsBoolean;
        }
    }
}
