/*
 * Reports that an employee already has a work calendar assigned on a date. The base constructor
 * fills "calendar" and "employee", and setting Date fills "start" for the yyyy-MM-dd placeholder.
 */
using System;

namespace Nortavex.Business.ResourceDisposition
{
	public class AmbiguousCalendarAssignmentException : WorkCalendarException
	{
		#region Public Properties

		private DateTime m_Date;
		public DateTime Date
		{
			get { return m_Date; }
			private set
			{
				m_Date = value;
				LocalizableMessage.SetDateTime("start", value);
			}
		}

		#endregion

		#region Public Constructors

		public AmbiguousCalendarAssignmentException(long calendarId, long employeeId, DateTime date)
			: base("EmployeeWorkCalendarIsAlreadyAssignedOnDate", "There is already a calendar assignment [{calendar:Medium}] for employee [{employee:Short}] on [{start:yyyy-MM-dd}].", calendarId, employeeId)
		{
			Date			= date;
		}
		
		#endregion
	}
}
