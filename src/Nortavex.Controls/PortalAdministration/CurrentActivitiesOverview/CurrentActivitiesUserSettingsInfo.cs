/*
 * Serializable holder for a saved layout kept as an opaque byte array.
 */
using System;

namespace Nortavex.Controls.PortalAdministration.CurrentActivitiesOverview
{
	[Serializable]
	public class CurrentActivitiesUserSettingsInfo
	{
		public byte[] Layout { get; set; }
	}
}
