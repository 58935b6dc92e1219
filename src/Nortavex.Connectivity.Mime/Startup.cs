/*
 * Registers the MIME services at startup: Init sets the TNEF converter used by EmailBase and
 * registers EmailConverter as the IEmailConverter implementation, while Dispose does nothing.
 */
using OblaTec.BusinessSuite.Activities;
using Nortavex.Business;
using Nortavex.Business.CRM.Activity;
using Nortavex.Connectivity.Mime.Tnef;
using Nortavex.Connectivity.Mime.Mail;

namespace Nortavex.Connectivity.Mime 
{
    public class Startup : IStartup
    {
        public void Dispose()
        {
        }

        public void Init() 
        {	
            EmailBase.TnefConvrter = new TnefConverter();
            ContainerFactory.Register<EmailConverter, IEmailConverter>();
        }
    }
}
