/*
 * Builds and reads calendar UID strings of the form wo:{portalGuid}:m{masterId}, with an optional
 * :a{attendeeId} on the end. The constructor normalises the ids so that a lone attendee id becomes
 * the master id. Parse removes the portal prefix and reads each id through ParseId. ToString
 * writes the same layout back and leaves out the attendee part when it is missing or equals the
 * master id.
 */
using System;
using System.Linq;

namespace Nortavex.Business.CRM.Activity
{
	public class CalendarUid
	{
		private const string PortalPrefix = "wo";
		private const char MasterAppointmentPrefix = 'm';
		private const char AttendeeAppointmentPrefix = 'a';

		public string PortalGuid { get; }
		public long MasterAppointmentId { get; }
		public long AttendeeAppointmentId { get; }

		/// <summary>
		/// At least one id must differ from the missing value, or this throws. Example: (g,
		/// missing, 7) gives master 7, and the attendee stays unset because it equals the master.
		/// </summary>
		public CalendarUid(string portalGuid, long masterAppointmentId, long attendeeAppointmentId = Constants.Missing.Int64ZeroValue)
		{
			if (masterAppointmentId == Constants.Missing.Int64ZeroValue && attendeeAppointmentId == Constants.Missing.Int64ZeroValue)
			{
				throw new ArgumentException("At least one appointment id is required");
			}
			this.PortalGuid = portalGuid ?? throw new ArgumentNullException(nameof(portalGuid));
			if (masterAppointmentId != Constants.Missing.Int64ZeroValue)
			{
				this.MasterAppointmentId = masterAppointmentId;
			}
			else
			{
				this.MasterAppointmentId = attendeeAppointmentId;
			}

			if (attendeeAppointmentId != this.MasterAppointmentId)
			{
				this.AttendeeAppointmentId = attendeeAppointmentId;
			}
		}

		/// <summary>
		/// Returns null for an empty uid or one whose prefix names another portal. With portal G,
		/// "wo:G:m5:a7" yields master 5 and attendee 7.
		/// </summary>
		public static CalendarUid Parse(string portalGuid, string uid)
		{
			if (string.IsNullOrEmpty(uid))
			{
				return null;
			}

			var prefix = $"{PortalPrefix}:{portalGuid}:";
			if (!uid.StartsWith(prefix))
			{
				return null;
			}
			var relevantPart = uid.Substring(prefix.Length);
			var tokens = relevantPart.Split(':');
			var masterId = ParseId(MasterAppointmentPrefix, tokens);
			var attendeeId = ParseId(AttendeeAppointmentPrefix, tokens);

			return new CalendarUid(portalGuid, masterId, attendeeId);
		}

		private static long ParseId(char prefix, string[] tokens)
		{
			// SingleOrDefault throws if two tokens start with the same prefix letter.
			var token = tokens.SingleOrDefault(t => !string.IsNullOrEmpty(t) && t[0] == prefix);
			if (token == null)
			{
				return Constants.Missing.Int64ZeroValue;
			}

			// The TryParse result is ignored, so a non-numeric id such as "mX" comes back as 0.
			long.TryParse(token.Substring(1), out long id);
			return id;
		}

		public override string ToString()
		{
			var result = $"{PortalPrefix}:{PortalGuid}:{MasterAppointmentPrefix}{MasterAppointmentId}";
			if (AttendeeAppointmentId == Constants.Missing.Int64ZeroValue || AttendeeAppointmentId == MasterAppointmentId)
			{
				return result;
			}
			return result + $":{AttendeeAppointmentPrefix}{AttendeeAppointmentId}";
		}
	}
}
