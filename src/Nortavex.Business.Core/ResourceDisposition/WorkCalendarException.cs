/*
 * Base exception for work calendar errors. The property setters copy the calendar and employee ids
 * into the localizable message under "calendar" and "employee".
 */
namespace Nortavex.Business.ResourceDisposition
{
	public class WorkCalendarException : LocalizableException
	{
		#region Private Data

		/// <summary>
		/// Assigning these fields directly changes the ids without touching the message; only the
		/// setters update both.
		/// </summary>
		public long m_CalendarId;
		public long m_EmployeeId;

		#endregion

		#region Public Properties

		public long CalendarId
		{
			get { return m_CalendarId; }
			private set
			{
				m_CalendarId = value;
				LocalizableMessage.SetId("calendar", value);
			}
		}

		public long EmployeeId
		{
			get { return m_EmployeeId; }
			private set
			{
				m_EmployeeId = value;
				LocalizableMessage.SetId("employee", value);
			}
		}

		#endregion

		#region Public Constructors

		/// <summary>
		/// The key-only and key-format constructors set no ids, so the message gets no calendar or
		/// employee value.
		/// </summary>
		public WorkCalendarException(string key) : base(key)
		{
		}

		public WorkCalendarException(string key, string format) : base(key, format)
		{
		}

		public WorkCalendarException(string key, string format, long calendarId, long employeeId)
			: base(key, format)
		{
			EmployeeId = employeeId;
			CalendarId = calendarId;
		}

		#endregion
	}
}
