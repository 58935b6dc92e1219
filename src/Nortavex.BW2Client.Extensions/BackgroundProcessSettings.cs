using OblaTec.BW2Browser;

namespace Nortavex.BW2Client.Extensions
{
	/// <summary>
	/// Null flags fall back to the defaults set when the progress item is created.
	/// </summary>
	public class BackgroundProcessSettings
	{
		public string Title { get; set; }
		public string IconName { get; set; }
		public string TitleIconName { get; set;}
		public bool? IsAutoDispose { get; set; }
		public bool? IsAllowCancel { get; set; }
		public BackgroundProcessKeepOpenOptions KeepOpenOptions { get; set; }
		public bool? IsAskOnCancel { get; set; }

		/// <summary>
		/// The settings themselves, for a With block that passes the object it builds.
		/// </summary>
		public BackgroundProcessSettings Self => this;
	}
}
