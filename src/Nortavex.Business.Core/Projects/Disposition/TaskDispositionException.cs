/*
 * Reports a task whose dates break a scheduling rule. Setting TaskId, Start or End also stores the
 * value in LocalizableMessage under "task", "start" or "end", so placeholders such as {start:g} in
 * the format resolve. The two-argument constructor sets none of them.
 */
using Nortavex.ObjectModel;
using System;

namespace Nortavex.Business.Projects.Disposition
{
	public class TaskDispositionException : LocalizableException
	{
		#region Public Properties

		private ItemUniqueId m_TaskId;
		public ItemUniqueId TaskId 
		{
			get { return m_TaskId; }
			private set
			{
				m_TaskId = value;
				LocalizableMessage.SetId("task", value.Id);
			}
		}

		private DateTime m_Start;
		public DateTime Start
		{
			get { return m_Start; }
			private set
			{
				m_Start = value;
				LocalizableMessage.SetDateTime("start", value); 
			}
		}

		private DateTime m_End;
		public DateTime End
		{
			get { return m_End; }
			private set
			{
				m_End = value;
				LocalizableMessage.SetDateTime("end", value); 
			}
		}

		#endregion

		#region Constructor

		public TaskDispositionException(string key, string format) : base(key, format)
		{
		}

		public TaskDispositionException(string key, string format, ItemUniqueId taskId, DateTime start, DateTime end)
			: base(key, format)
		{
		    TaskId = taskId;
		    Start = start;
		    End = end;
		}

		#endregion
	}
}
