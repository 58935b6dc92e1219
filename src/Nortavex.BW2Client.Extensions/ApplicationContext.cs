/*
 * Holds the application-wide state: the portal application, the single main form and the protocol
 * handling services. The expected order is Init, then SetMainForm, then
 * RunProtocolHandlingServices. The last call needs the form, and it needs the application stored
 * by Init to log service failures. Services run on background tasks and are all disposed when the
 * main form closes.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Nortavex.BW2Client.Extensions.ProtocolHandling;
using Nortavex.Diagnostics.Extensions;
using Nortavex.Utils;

using OblaTec.BW2Browser;
using System.Windows.Forms;
using System.Threading.Tasks;

namespace Nortavex.BW2Client.Extensions
{
    internal class ApplicationContext : IApplicationContext, IApplicationContextInitializer
    {
        private readonly IApplicationContextValidator validator;

        private Form mainForm;
        private readonly ICollection<IProtocolHandlingService> protocolHandlingServices;
        private OblaTec.BW2Browser.Application application;

        public ApplicationContext(IApplicationContextValidator validator, IEnumerable<IProtocolHandlingService> protocolHandlingServices)
        {
            this.validator = validator;

            // Materialized once so the same service instances are run and later disposed; a null
            // sequence leaves the field null.
            this.protocolHandlingServices = protocolHandlingServices?.ToList();
        }

        /// <summary>
        /// Runs the validator inside an interactive context, and a validation failure escapes Init.
        /// </summary>
        public void Init(OblaTec.BW2Browser.Application application)
        {
            this.application = application;

            var context = new InteractiveContext(application.Portal, this);
            Exception exception = null;

            context.ExecuteAsInteractive(
                i =>
                {
                    try
                    {
                        this.validator.Validate(i, application.Portal);
                    }
                    catch (Exception e)
                    {
                        // The exception is kept so it can be rethrown after ExecuteAsInteractive
                        // returns, even if that call does not pass it on.
                        exception = e;
                        throw;
                    }
                });

            if (exception != null)
            {
                throw exception;
            }
        }

        public void SetMainForm(Form mainForm)
        {
            if (mainForm == null)
            {
                throw new ArgumentNullException(nameof(mainForm));
            }

            // Only one main form may be registered; a second call throws instead of replacing it.
            if (this.mainForm != null)
            {
                throw new ApplicationException("Main form already exists!");
            }

            this.mainForm = mainForm;
        }

        public void RunProtocolHandlingServices()
        {
            if (this.mainForm == null)
            {
                throw new InvalidOperationException("Main form is null!");
            }

            if (this.protocolHandlingServices.IsEmpty())
            {
                return;
            }

            foreach(var service in this.protocolHandlingServices)
            {
                // Each service runs on its own task, so an exception in one goes to the portal
                // trace and does not stop the others or reach the caller.
                Task.Factory.StartNew(() =>
                {
                    try
                    {
                        service.Run(this);
                    }
                    catch (Exception e)
                    {
                        this.application.Portal.Trace.Log(e, this);
                    }
                });
            }

            // Disposal hangs on the main form's FormClosed event, which is why a main form must
            // exist before the services start.
            this.mainForm.FormClosed += (s, e) =>
            {
                foreach(var service in this.protocolHandlingServices)
                {
                    service.Dispose();
                }
            };
        }

        /// <summary>
        /// Throws instead of returning null when SetMainForm has not been called.
        /// </summary>
        public Form MainForm => this.mainForm ?? throw new InvalidOperationException("Main form is null!");
    }
}
