using System;
using System.Linq;
using System.Diagnostics;
using MailBee.Mime;
using Ical.Net;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Diagnostics;
using Nortavex.Diagnostics.Extensions;
using Nortavex.Business.CRM.Activity;
using BS = Nortavex.Business.Constants;
using Nortavex.Connectivity.Mime.iCal;

namespace Nortavex.Connectivity.Mime.Mail
{
    /// <summary>
    /// Represents the base implementation of an <see cref="IEmailBuilder"/> 
    /// interface to create new emails.
    /// </summary>
    public abstract class CreateEmailBuilder : IEmailBuilder, IMailBeeBuilder
    {
        /// <summary>
        /// Defines the trace source to write trace events for create email builder.
        /// </summary>
        protected static readonly TraceSource Trace = new TraceSource("Connectivity.Mail");

        /// <summary>
        /// Defines whether the email builder should try also to parse the iCalendar attachments.
        /// </summary>
        protected bool shouldParseCalendarAttachments;
        
        /// <summary>
        /// Creates a new instance of the <see cref="CreateEmailBuilder"/> class.
		/// </summary>
		/// <param name="assignedToId">The id of a <see cref="Personnel"/> or <see cref="Team"/> to assign
        /// the email to.</param>
        /// <exception cref="ArgumentException"><paramref name="assignedToId"/> is invalid.</exception>
        public CreateEmailBuilder(long assignedToId)
        {
            // Zero is refused because it cannot refer to a staff member or a team.
            if (assignedToId == 0)
            {
                throw new ArgumentException("assignedToId");
            }
            this.AssignedToId = assignedToId;
            this.shouldParseCalendarAttachments = false;
        }

        /// <summary>
        /// Gets the id of <see cref="Personnel"/> or <see cref="Team"/> to
        /// assign email to.
        /// </summary>
        protected long AssignedToId
        {
            get;
        }

        /// <summary>
        /// Gets the email message instance.
        /// </summary>
        protected MailMessage Message
        {
            get;
            private set;
        }

        /// <summary>
        /// Gets a reference to the current <see cref="Portal"/>.
        /// </summary>
        protected Portal Portal
        {
            get
            {
                return Portal.CurrentInstance;
            }
        }

        /// <summary>
        /// Gets whether <see cref="AssignedToId"/> points to
        /// <see cref="Team"/> object.
        /// </summary>
        protected bool IsAssignedToTeam
        {
            get
            {
                if (this.AssignedToId == 0)
                {
                    return false;
                }
                // True only when the id's business object type is Team; any other type is assigned
                // as a staff member.
                return this.Portal.GetItemBOID(this.AssignedToId) == BS.Organization.Objects.Team.Id;
            }
        }

        #region IMailBeeBuilder Members

        void IMailBeeBuilder.SetMessage(MailMessage message)
        {
            this.Message = message;
        }
        #endregion

        #region IEmailBuilder Members

        /// <summary>
        /// Creates a calendar email when iCalendar data is found and applied, otherwise a plain
        /// email. Failures while parsing or filling only get traced, so a message always yields an
        /// email.
        /// </summary>
        public virtual Email CreateBusinessItem()
        {
            ConstructionContext context = new ConstructionContext();
            // Tells the created item to skip its email account provider.
            context.SetValue("SuppressEmailAccountProvider", true);
            Email biEmail = null;
            CalendarConverter iCalConverter = new CalendarConverter();
            Ical.Net.Calendar iCal = null;
            try
            {
                iCal = iCalConverter.TryReadFromMailMessage(Message);
                if(iCal == null && this.shouldParseCalendarAttachments)
                {
                    // Attachments are searched only when the message itself has no calendar data
                    // and a subclass set shouldParseCalendarAttachments.
                    iCal = iCalConverter.TryReadFromMailMessageAttachments(Message);
                }
            }
            catch(Exception err)
            {
                Trace.Error1(err, "Failed to load iCalendar data from message. Creating email instead of calendar email....");                
            }

            if(iCal != null)
            {
                CalendarEmail biCalEmail = (CalendarEmail)this.Portal.Application.StartItem.CreateItem(Nortavex.Business.Constants.Activities.Objects.CalendarEmail.Guid, context, false);
                try
                {
                    iCalConverter.ReadFromICalendar(biCalEmail, iCal);
                    // Set only after filling succeeds, so a half-filled calendar email is left
                    // behind and a plain email is made instead.
                    biEmail = biCalEmail;
                }
                catch(Exception err)
                {
                    Trace.Error1(err, "Failed to populate calendar mail properties from iCalendar data. Creating email instead of calendar email....");
                }
            }

            if(biEmail == null)
            {
                // create new regular email...
                biEmail = (Email)this.Portal.Application.StartItem.CreateItem(Nortavex.Business.Constants.Activities.Objects.Email.Guid, context, false);
            }

            // set assigned to and private properties..
            this.Assign(biEmail);

            return biEmail;
        }

        /// <summary>
        /// Assigns the created email to <see cref="Personnel"/> or <see cref="Team"/>.
        /// </summary>
        /// <param name="biEmail">The instance to assgin.</param>
        protected void Assign(Email biEmail)
        {
            bool isTeam = this.IsAssignedToTeam;
            if (isTeam)
            {
                biEmail.Properties["Activity_AssignedTo_Team_ID"].Value = this.AssignedToId;
            }
            else
            {
                biEmail.Properties["Activity_AssignedTo_Personnel_ID"].Value = this.AssignedToId;
            }
            // The assigned-from staff member is cleared, since incoming mail has no internal
            // sender who handed it on.
            biEmail.Properties["Activity_AssignedFrom_Personnel_ID"].Value = null;

            // Whether the item is private is left to the subclass, which is told whether it went
            // to a team.
            biEmail.Properties["Activity_Private_Dimension_ID"].ManagedValue = this.GetSecurityToAssign(isTeam);
        }

        /// <summary>
        /// Gets the private flag for a created email based on email properties.
        /// </summary>
        /// <param name="isAssignedToTeam">Whether email is assigned to Team.</param>
        /// <returns>ID of private flag to assign.</returns>
        protected abstract long GetSecurityToAssign(bool isAssignedToTeam);

        public virtual void BeforeSaveBusinessItem(Email businessItem)
        {
            // nothing to do...
        }

        public virtual void AfterSaveBusinessItem(Email businessItem)
        {
            // nothing to do...
        }

        public virtual void AfterSaveAttachments(Email businessItem)
        {
            // nothing to do...
        }
        #endregion
    }
}
