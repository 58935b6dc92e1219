/*
 * Defines the common shape of document commands: display keys, enabled state, menu level, the
 * areas where the command shows, optional child actions, and an async Execute. Derived
 * constructors fill these through protected setters. By default a command is level 1 and visible
 * in form actions, the context menu and the ribbon.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using OblaTec.BW2Browser.Infos;
using JetBrains.Annotations;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
	public abstract class BaseCommand
	{
		protected BaseCommand()
		{
			Level = 1;
		}

		public string Key { get; protected set; }

		public string CaptionKey { get; protected set; }

		public string PictureKey { get; protected set; }

		public string Tooltip { get; protected set; }

		public bool Enabled { get; protected set; }

		public int Level { get; protected set; }

		public CommandVisibilityModes VisibilityModes { get; protected set; } = CommandVisibilityModes.FormActions | CommandVisibilityModes.ContextMenu
                                                                                | CommandVisibilityModes.Ribbon;

		public string RibbonHints { get; protected set; }

		/// <summary>
		/// Null by default. The add-relation base fills it, and that command's Execute throws
		/// instead of doing work.
		/// </summary>
		[CanBeNull]
		public IReadOnlyCollection<ChildActionInfo> ChildActionsData { get; protected set; }

		public abstract Task Execute( CommandExecutionParameters executionParameters );
	}
}
