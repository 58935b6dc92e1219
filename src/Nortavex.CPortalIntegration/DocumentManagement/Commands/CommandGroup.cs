/*
 * Provides an enabled container command that only groups others by key, caption and picture.
 * Execute throws because a group has no action of its own.
 */
using System;
using System.Threading.Tasks;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
	public class CommandGroup : BaseCommand
	{
		public CommandGroup( string key, string captionKey, string pictureKey )
		{
			Key = key;
			CaptionKey = captionKey;
			PictureKey = pictureKey;
			Enabled = true;
		}

        public override Task Execute( CommandExecutionParameters executionParameters )
        {
            throw new InvalidOperationException( "Command group can not be executed" );
        }
    }
}
