/*
 * Choices applied to every imported appointment. The single ids are copied onto each appointment,
 * where zero means unset for type, security and responsible employee. The collections become extra
 * relation, participant and resource rows and must not be null.
 */
using System;
using System.Collections.Generic;

namespace Nortavex.Connectivity.Calendar.AppointmentImporter
{
	public class ImportSettings
	{
		public Int64 Account { get; set; }
		public Int64 Contact { get; set; }
		public Int64 PersonalContact { get; set; }
		public Int64 Project { get; set; }
		public Int64 ProjectTask { get; set; }
		public Int64 AppointmentType { get; set; }
		public Int64 Security { get; set; }
		public Int64 ResponsibleEmployee { get; set; }
		public Int64 ResponsibleTeam { get; set; }
		public ICollection<Int64> Tags { get; set; }
		public ICollection<Int64> AdditionalRelations { get; set; }
		public ICollection<Int64> AdditionalParticipants { get; set; }
		public ICollection<Int64> ExternalParticipants { get; set; }
		public ICollection<Int64> Ressources { get; set; }
	}
}
