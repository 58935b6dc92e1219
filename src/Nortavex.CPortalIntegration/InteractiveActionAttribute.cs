/*
 * Marks a method as an interactive action. It stores the action key, caption and picture keys, an
 * optional tooltip, and whether write permission is needed.
 */
using System;

namespace Nortavex.CPortalIntegration
{
	[AttributeUsage(AttributeTargets.Method)]
	public class InteractiveActionAttribute : Attribute
	{
		/// <summary>
		/// If omitted, tooltip stays null and write permission is not required.
		/// </summary>
		public InteractiveActionAttribute(string key, string captionKey, string pictureKey, string tooltip = null, bool requiresWritePermissions = false)
		{
			Key = key;
			CaptionKey = captionKey;
			PictureKey = pictureKey;
			Tooltip = tooltip;
			RequiresWritePermissions = requiresWritePermissions;
		}
		
		public string Key { get; }

		public string CaptionKey { get; }

		public string PictureKey { get; }

		public string Tooltip { get; }

		public bool RequiresWritePermissions { get; }
	}
}
