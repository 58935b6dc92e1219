/*
 * Holds the two kinds of data the wizard compares. One is a calculated occurrence paired with its
 * recurrence pattern ID. The other is an already stored occurrence with its ID, assignment, index,
 * date and service order ID.
 */
using System;
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Business.CustomerServices.MaintenanceRepair
{
	internal class ScheduledOccurrence
	{
		public long RecurrencePatternId { get; set; }
		public ServiceOccurrenceData ServiceOccurrence { get; set; }
	}

	internal class GeneratedOccurrence
	{
		public long Id { get; set; }
		public long MaintenanceObjectServiceId { get; set; }
		public int Index { get; set; }
		public DateTime Date { get; set; }
		public long ServiceOrderId { get; set; }
	}
}
