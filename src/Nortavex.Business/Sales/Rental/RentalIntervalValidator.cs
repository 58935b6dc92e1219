/*
 * Checks that a rental note, its pauses and the other rental notes on the same rental object fit
 * together in time, and throws a LocalizableException when they do not. Each public Assert method
 * first calls LoadIntervals, which runs one SQL query and wraps each row as a RentalNoteInterval
 * or a RentalPauseInterval. The rules let another note overlap this one only while a pause covers
 * the overlap, so an object can be rented out again during a pause.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

using Nortavex.BW2Client.Extensions;
using Nortavex.Business;
using Nortavex.Diagnostics.Extensions;
using static Nortavex.Business.Constants.Sales;

namespace Nortavex.Business.Sales.Rental
{
	public class RentalIntervalValidator : IRentalIntervalValidator
	{
		protected readonly Portal portal;
		protected static readonly TraceSource trace = new TraceSource("Business.CustomerService");

		public RentalIntervalValidator(Portal portal)
		{
			this.portal = portal;
		}

		/// <summary>
		/// Being virtual, it can be overridden to supply intervals another way. Passing
		/// rentalNoteId returns all of that note's pauses, even those outside the time window.
		/// </summary>
		protected virtual IReadOnlyList<IRentalInterval> LoadIntervals(long rentalNoteId, long rentalObjectId, DateTimeInterval rentalInterval)
		{
			#region

			// Selects rental notes on the object that are neither deleted nor finished and whose
			// out/in span touches a window running from midnight of the start day to midnight
			// after the end day. For example, a span from day 5 14:00 to day 10 09:00 gives a
			// window from day 5 00:00 to day 11 00:00.
			string query =
				@"SELECT RentalDocument_ID AS Item_ID, RentalDocument_BOID AS Item_BOID, RentalDocument_ID, RentalDocument_DateOut, RentalDocument_DateIn
FROM terpRentalDocuments
JOIN terpSalesDocuments ON SalesDocument_ID = RentalDocument_ID
WHERE RentalDocument_RentalObject_ID = {0}
AND RentalDocument_DateOut <= {1}
AND RentalDocument_DateIn >= {2}
AND SalesDocument_Edit_Status_Dimension_ID <> {3}
AND RentalDocument_RentalStatus_Dimension_ID <> {4}
";

			// Adds pauses of notes that are neither deleted nor finished, either belonging to
			// rentalNoteId or touching the same window; a pause with no end runs to its note's
			// DateIn. The UNION takes its column names from the first SELECT, so a pause's start
			// and end arrive as RentalDocument_DateOut and DateIn, and its note id arrives as
			// RentalDocument_ID.
			query +=
@"
UNION

SELECT RentalPause_ID, RentalPause_BOID, RentalPause_RentalDocument_ID, RentalPause_DateStart, COALESCE(RentalPause_DateEnd, RentalDocument_DateIn) AS RentalPause_DateEnd
FROM terpRentalPauses
JOIN terpRentalDocuments ON RentalDocument_ID = RentalPause_RentalDocument_ID 
JOIN terpSalesDocuments ON SalesDocument_ID = RentalDocument_ID AND SalesDocument_Edit_Status_Dimension_ID <> {5}
  AND RentalDocument_RentalStatus_Dimension_ID <> {6}
WHERE RentalPause_RentalDocument_ID = {7}
OR (
  RentalPause_DateStart <= {8} 
  AND COALESCE(RentalPause_DateEnd, RentalDocument_DateIn) >= {9}
)";

			#endregion

			// Each half of the UNION filters on its own, so placeholders 1 and 8 and placeholders
			// 2 and 9 receive the same timestamps, and 3/5 and 4/6 receive the same status ids.
			// The values are written into the SQL text rather than passed as parameters.
			query = string.Format(
				query,
				rentalObjectId,
				BusinessProperty.GetTimeStamp(rentalInterval.End.Date.AddDays(1), Microsoft.VisualBasic.DateFormat.GeneralDate),
				BusinessProperty.GetTimeStamp(rentalInterval.Start.Date, Microsoft.VisualBasic.DateFormat.GeneralDate),
				Constants.Sales.Dimensions.EditStatusDeleted.Id,
				Constants.Sales.Dimensions.RentalStatusRentFinished.Id,
				Constants.Sales.Dimensions.EditStatusDeleted.Id,
				Constants.Sales.Dimensions.RentalStatusRentFinished.Id,
				rentalNoteId,
				BusinessProperty.GetTimeStamp(rentalInterval.End.Date.AddDays(1), Microsoft.VisualBasic.DateFormat.GeneralDate),
				BusinessProperty.GetTimeStamp(rentalInterval.Start.Date, Microsoft.VisualBasic.DateFormat.GeneralDate));

			return portal
				.GetTable(query)
				.GetTableRows()
				.Select(r =>
					{
						long itemBoId = r.AsInt64("Item_BOID");
						DateTimeInterval interval = new DateTimeInterval(r.AsDateTime("RentalDocument_DateOut"), r.AsDateTime("RentalDocument_DateIn"));
						// Item_BOID shows which half a row came from. For a note, Item_ID is the
						// note id; for a pause, Item_ID is the pause id and RentalDocument_ID is
						// its note.
						if (itemBoId == Constants.CustomerServices.Objects.RentalNote.Id)
						{
							return (IRentalInterval)new RentalNoteInterval(interval, r.AsInt64("Item_ID"));
						}
						else if (itemBoId == Constants.CustomerServices.Objects.RentalPause.Id)
						{
							return (IRentalInterval)new RentalPauseInterval(interval, r.AsInt64("RentalDocument_ID"), r.AsInt64("Item_ID"));
						}
						else
						{
							// Any other business object id aborts the whole load.
							throw new InvalidOperationException();
						}
					})
				.ToList();
		}

		public void AssertRentalNoteInterval(long rentalNoteId, long rentalObjectId, DateTimeInterval rentalInterval)
		{
			var intervals = LoadIntervals(rentalNoteId, rentalObjectId, rentalInterval);

			var pauses = intervals
				.OfType<RentalPauseInterval>()
				.ToList();

			foreach (var pause in pauses)
			{
				// The note's own pauses must stay inside its interval, so shortening a note cannot
				// leave a pause outside it.
				if (pause.RentalNoteId == rentalNoteId && !rentalInterval.Contains(pause.Interval))
				{
					throw new LocalizableException("RentalPauseShouldBeInRentalNoteRentalInterval");
				}
			}

			foreach (var intersectedRentalNote in intervals
				.OfType<RentalNoteInterval>()
				.Where(x => x.RentalNoteId != rentalNoteId && !x.Interval.GetIntersection(rentalInterval).IsEmpty)
				.ToList())
			{
				// An overlapping note is allowed only when one of that note's pauses contains this
				// entire interval, meaning this note rents the object during that pause. Otherwise
				// the object counts as already rented.
				if (!pauses.Any(pause => pause.RentalNoteId == intersectedRentalNote.RentalNoteId && pause.Interval.Contains(rentalInterval)))
				{
					trace.Error1($"Rental note [{rentalNoteId}] with interval [{rentalInterval}] conflicts with rental note [{intersectedRentalNote.RentalNoteId}] [{intersectedRentalNote.Interval}]");
					throw new LocalizableException("AlreadyRented");
				}
			}
		}

		public void AssertRentalNoteHasNoSubRentalNotes(long rentalNoteId, long rentalObjectId, DateTimeInterval rentalInterval)
		{
			var intervals = LoadIntervals(rentalNoteId, rentalObjectId, rentalInterval);

			var subRentalNotes = intervals
				.OfType<RentalNoteInterval>()
				.Where(x => x.RentalNoteId != rentalNoteId && rentalInterval.Contains(x.Interval))
				.ToList();

			if (subRentalNotes.Any())
			{
				trace.Error1($"Rental note [{rentalNoteId}] with rental interval [{rentalInterval}] cannot be closed due to nested rental notes with intervals {string.Join(",", subRentalNotes.Select(x => x.Interval))}");
				throw new LocalizableException("RentalNoteWithNotFinishedSubRentalNotesCannotBeClosed");
			}
		}

		public void AssertRentalPauseInterval(long rentalNoteId, long rentalObjectId, DateTimeInterval rentalInterval, long rentalPauseId, DateTime startDate, DateTime? endDate)
		{
			var intervals = LoadIntervals(rentalNoteId, rentalObjectId, rentalInterval);

			// A pause with no end date is taken to last until the end of the note.
			var pauseInterval = new DateTimeInterval(startDate, endDate ?? rentalInterval.End);

			if (!rentalInterval.Contains(pauseInterval))
			{
				throw new LocalizableException("RentalPauseShouldBeInRentalNoteRentalInterval");
			}

			var pauses = intervals
				.OfType<RentalPauseInterval>()
				.Where(pause => pause.RentalNoteId == rentalNoteId)
				.ToList();

			// The pause being edited is skipped by rentalPauseId, so its stored row does not clash
			// with its new dates.
			var intersectedPauseIntervals = pauses
				.Where(pause => pause.RentalPauseId != rentalPauseId && !pause.Interval.GetIntersection(pauseInterval).IsEmpty)
				.ToList();

			if (intersectedPauseIntervals.Any())
			{
				trace.Error1($"Pause [{pauseInterval}] conflicts with pause intervals [{string.Join(",", intersectedPauseIntervals.Select(x=>x.Interval))}]");
				throw new LocalizableException("RentalPauseOverlap");
			}

			foreach (var intersectedRentalNote in intervals
				.OfType<RentalNoteInterval>()
				.Where(x => x.RentalNoteId != rentalNoteId && !x.Interval.GetIntersection(rentalInterval).IsEmpty)
				.ToList())
			{
				// Each overlapping note must lie wholly within the new pause or within another
				// pause of this note. For example, if a note occupies days 3 to 4 and this pause
				// is moved to start on day 4, and no other pause covers those days, the check
				// fails.
				if (!pauseInterval.Contains(intersectedRentalNote.Interval) &&
					!pauses.Any(pause => pause.RentalPauseId != rentalPauseId && pause.Interval.Contains(intersectedRentalNote.Interval)))
				{
					trace.Error1($"Rental note [{rentalNoteId}] with interval [{intersectedRentalNote.Interval}] is not contained in any pause interval");
					throw new LocalizableException("SubRentalNoteShouldBeInRentalPauseInterval");
				}
			}
			
		}
	}
}
