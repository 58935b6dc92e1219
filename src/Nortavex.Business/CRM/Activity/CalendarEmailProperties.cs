/*
 * Holds business-property names as string constants, grouped by nested static classes so callers
 * can reach a property through a named member. Every value equals its constant's own name, except
 * in the two nested Activity classes, whose values add an Activity_ prefix that the constant names
 * leave out. Several names appear both at the top level of CommonProperties and in Optional with
 * the same string, so either constant selects the same property.
 */
namespace Nortavex.Business.CRM.Activity
{
	/// <summary>Property names of the calendar e-mail, its activity and recurrence, as the calendar e-mail reads and writes them.</summary>
	internal static class CommonProperties
	{
		/// <summary>
		/// Each value here matches its constant name exactly, so editing a value changes the
		/// property string that callers look up while the member name they use stays the same.
		/// </summary>
		public const string CalendarActivity_CalendarUID = "CalendarActivity_CalendarUID";
		public const string CalendarActivity_OrganizerEmail = "CalendarActivity_OrganizerEmail";
		public const string CalendarActivity_OrganizerName = "CalendarActivity_OrganizerName";
		public const string CalendarMail_DtEnd = "CalendarMail_DtEnd";
		public const string CalendarMail_DtStart = "CalendarMail_DtStart";
		public const string CalendarMail_IsAllDay = "CalendarMail_IsAllDay";
		public const string CalendarMail_Location = "CalendarMail_Location";
		public const string CalendarMail_Organizer = "CalendarMail_Organizer";
		public const string CalendarMail_RecurrenceId = "CalendarMail_RecurrenceId";
		public const string CalendarMail_Summary = "CalendarMail_Summary";
		public const string CalendarMail_UID = "CalendarMail_UID";
		public const string Recurrence_CreatedAsParticipant = "Recurrence_CreatedAsParticipant";
		public const string Recurrence_IsAllDay = "Recurrence_IsAllDay";
		public const string Recurrence_Location = "Recurrence_Location";
		public const string Recurrence_Personnel_ID = "Recurrence_Personnel_ID";
		public const string Recurrence_Remarks = "Recurrence_Remarks";
		public const string Recurrence_Subject = "Recurrence_Subject";

		/// <summary>Properties an e-mail of another object may lack.</summary>
		public static class Optional
		{
			/// <summary>
			/// Six names in this class repeat top-level CommonProperties constants with identical
			/// strings, so renaming one of those properties means changing both copies.
			/// </summary>
			public const string CalendarActivity_InvitationStatus_Dimension_ID = "CalendarActivity_InvitationStatus_Dimension_ID";
			public const string CalendarMail_DtEnd = "CalendarMail_DtEnd";
			public const string CalendarMail_DtStart = "CalendarMail_DtStart";
			public const string CalendarMail_IsAllDay = "CalendarMail_IsAllDay";
			public const string CalendarMail_Organizer = "CalendarMail_Organizer";
			public const string CalendarMail_RecurrenceDateEnd = "CalendarMail_RecurrenceDateEnd";
			public const string CalendarMail_RecurrenceDay = "CalendarMail_RecurrenceDay";
			public const string CalendarMail_RecurrenceDay_Dimension_ID = "CalendarMail_RecurrenceDay_Dimension_ID";
			public const string CalendarMail_RecurrenceEndAfter = "CalendarMail_RecurrenceEndAfter";
			public const string CalendarMail_RecurrenceId = "CalendarMail_RecurrenceId";
			public const string CalendarMail_RecurrenceInterval = "CalendarMail_RecurrenceInterval";
			public const string CalendarMail_RecurrenceMonth_Dimension_ID = "CalendarMail_RecurrenceMonth_Dimension_ID";
			public const string CalendarMail_RecurrenceNoEndDate = "CalendarMail_RecurrenceNoEndDate";
			public const string CalendarMail_RecurrencePattern_Dimension_ID = "CalendarMail_RecurrencePattern_Dimension_ID";
			public const string CalendarMail_RecurrenceWeekDayPattern = "CalendarMail_RecurrenceWeekDayPattern";
			public const string CalendarMail_RecurrenceWeekDay_Dimension_ID = "CalendarMail_RecurrenceWeekDay_Dimension_ID";
			public const string CalendarMail_UID = "CalendarMail_UID";
		}

		/// <summary>
		/// The value adds an Activity_ prefix that the constant name leaves out, so the member name
		/// alone does not give the property string.
		/// </summary>
		public static class Activity
		{
			public const string Icon_Dimension_ID = "Activity_Icon_Dimension_ID";
		}
	}

	/// <summary>Activity property names that e-mails and appointments share.</summary>
	internal static class TokenProperties
	{
		/// <summary>
		/// Like CommonProperties.Activity, every value here is the constant name with an Activity_
		/// prefix added.
		/// </summary>
		public static class Activity
		{
			/// <summary>
			/// The Email class reads Activity_AssignedTo_Personnel_ID, Activity_From and
			/// Activity_Subject as string literals instead of through these constants, so changing
			/// a value here does not change what Email reads.
			/// </summary>
			public const string AssignedTo_Personnel_ID = "Activity_AssignedTo_Personnel_ID";
			public const string CreatedAsParticipant = "Activity_CreatedAsParticipant";
			public const string DateEnd = "Activity_DateEnd";
			public const string DateStart = "Activity_DateStart";
			public const string From = "Activity_From";
			public const string IsAllDay = "Activity_IsAllDay";
			public const string Location = "Activity_Location";
			public const string Remarks = "Activity_Remarks";
			public const string Subject = "Activity_Subject";
			public const string To = "Activity_To";
		}
	}
}
