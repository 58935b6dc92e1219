/*
 * Task-and-phone-call template whose generated object is the telephone call business object; every
 * other field comes from the shared base.
 */
using Constants = Nortavex.Business.Constants;

namespace Nortavex.Business.Activities.Generation.Templates
{
    public class PhoneCallTemplate : TaskPhoneCallTemplateBase
    {        
        public override string GeneratedBusinessObjectGuid
        {
            [System.Diagnostics.CodeAnalysis.SuppressMessage("Code", "CD0401:Clone Detection", Justification = "Blindly generated class.")]
            get { return Constants.Activities.Objects.TelephoneCall.Guid; }
        }
    }
}
