/*
 * Builds the menu and toolbar commands for documents and turns them into form action infos.
 * GetCommands builds display-only commands from a list row's flags, and GetObjectActions with a
 * document builds runnable commands that hold the client, portal and model host. Both lists use
 * the same group, child and separator layout and are cut short to two recycle bin commands for
 * deleted items. The overload that takes a command array maps commands flagged for form actions to
 * ActionInfo objects. The portal given to the constructor is the only shared state; it supplies
 * the current user's ID and is handed to commands and action infos.
 */
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using static OblaTec.BW2Browser.BusinessObjects.ObjectActions;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    /// <summary>
    /// Builds the command lists for documents, both for a list row and for an open document.
    /// </summary>
    public class DocumentModelCommandsFactory
    {
        /// <summary>
        /// Shared by all three methods: its User.ID is compared with check-out and owner IDs, and
        /// the instance itself is passed into commands and into each ActionInfo.
        /// </summary>
        private readonly Portal portal;

        /// <summary>
        /// The portal is stored as given and first used when a method runs, so it and its User must
        /// be set by then or the ID lookups fail.
        /// </summary>
        public DocumentModelCommandsFactory( Portal portal )
        {
            this.portal = portal;
        }

        /// <summary>
        /// Builds commands from a row's data only; these instances hold no document or client, so
        /// they serve for display and are not meant to be executed.
        /// </summary>
        public BaseCommand[] GetCommands( DocumentCollectionModeltem collectionModeltem, ObjectActionsRequestContext objectActionsRequestContext )
        {
            // Both branches below always assign result, so this null is never returned.
            BaseCommand[] result = null;

            // Deleted rows offer only restore or delete forever; all other actions are left out.
            if( collectionModeltem.IsDeleted )
            {
                // These row-based constructors get only the row's Operations, so whether each
                // entry is enabled comes from the row's permission flags.
                result = new BaseCommand[]
                         {
                             new RestoreFromRecycleBinCommand( collectionModeltem.Operations ),
                             new DeleteFromRecycleBinCommand( collectionModeltem.Operations )
                         };
            }
            else
            {
                // Order matters: each group is followed by the level 2 commands it contains, and
                // separators split the sections, so new commands must go right after their group.
                result = new BaseCommand[]
						 {
							 new LinksCommandGroup(),
							 new SendAsvNextLinkCommand( collectionModeltem.Operations ),
							 new PublishForWebUserCommand( collectionModeltem.Operations, collectionModeltem.IsPublishedForWebUsers ),
							 new UnpublishForWebUserCommand( collectionModeltem.Operations, collectionModeltem.IsPublishedForWebUsers ),
							 new CopyObjectLinkToEmailCommand( collectionModeltem.Operations, objectActionsRequestContext.MultipleRowsSelected ),
							 new CopyObjectLinkToClipboard( collectionModeltem.Operations, objectActionsRequestContext.MultipleRowsSelected ),
							 new Separator( false ),
							 new SendCommandGroup(),
							 new SendAsAttachmentCommand( collectionModeltem.Operations ),
							 new SendAsPdfCommand( collectionModeltem.Operations ),
							 new EditCommandGroup(),
							 new ShowFileContentCommand( collectionModeltem.Operations ),
							 new EditCommand( collectionModeltem.Operations ),
							 new CheckInCommand( collectionModeltem.Operations, portal.User.ID, collectionModeltem.CheckedOutUserId ),
							 new UndoCheckOutCommand( collectionModeltem.Operations, collectionModeltem.CheckedOutUserId ),
							 new RefreshSerialLetterDataCommand( collectionModeltem.Operations, collectionModeltem.SerialLetterStatus, portal.User.ID,
																 collectionModeltem.CheckedOutUserId ),
							 new ShowCommand( collectionModeltem.Operations ),
							 new DigitallySignPdfCommand( collectionModeltem.Operations, collectionModeltem.IsArchive, collectionModeltem.Type ),
							 new CommandGroup( "FilingMenu", "Filing", "disk" ),
							 new CopyCommand( collectionModeltem.Operations ),
							 new SaveAsDocumentCommand( collectionModeltem.Operations, collectionModeltem.IsAttachment, collectionModeltem.IsArchive ),
							 new SaveAsCommand( collectionModeltem.Operations ),
							 new ReplaceDocumentInDocumentManagementCommand( collectionModeltem.Operations, collectionModeltem.CheckedOutUserId,
																			 collectionModeltem.IsAttachment,
																			 collectionModeltem.IsArchive ),
							 new ReplaceDocumentFromDocumentManagementCommand( collectionModeltem.Operations, collectionModeltem.CheckedOutUserId,
																				collectionModeltem.IsAttachment,
																				collectionModeltem.IsArchive ),
							 new ReplaceDocumentFromFileSystemCommand( collectionModeltem.Operations, collectionModeltem.CheckedOutUserId,
																	   collectionModeltem.IsAttachment,
																	   collectionModeltem.IsArchive ),
							 new ArchiveCommand( collectionModeltem.Operations, collectionModeltem.IsArchive ),
							 new RestoreFromArchiveCommand( collectionModeltem.Operations, collectionModeltem.IsArchive ),
							 new Separator( false ),
							 new PrintCommandGroup(),
							 new PrintCommand( collectionModeltem.Operations ),
							 new ReportsCommand( collectionModeltem.Operations ),
							 new Separator( false ),
							 new CreateActivitesGroup(),
							 new CreateEmailCommand( collectionModeltem.Operations ),
							 new CreateAppointmentCommand( collectionModeltem.Operations ),
							 new CreateCallCommand( collectionModeltem.Operations ),
							 new CreateTaskCommand( collectionModeltem.Operations ),
							 new CreateNoteCommand( collectionModeltem.Operations ),
							 new Separator( false ),
							 new CreateCustomerServicesGroup(),
							 new CreateServiceOrderCommand( collectionModeltem.Operations ),
							 new CreateChangeCommand( collectionModeltem.Operations ),
							 new Separator( false ),
							 new PropertyChangeCommand( collectionModeltem.Operations, collectionModeltem.OwnerUserId == portal.User.ID ),
							 new AdditionalRelationCommandGroup(),
							 new AddAdditionalRelationCommand( collectionModeltem.Operations ),
							 new RemoveAdditionalRelationCommand( collectionModeltem.Operations ),
							 new IdentifierCommandGroup(),
							 new AddIdentifierCommand( collectionModeltem.Operations ),
							 new RemoveIdentifierCommand( collectionModeltem.Operations ),
							 new Separator( false ),
							 new FavoriteGroup(),
							 new AddToFavoritesCommand( collectionModeltem.Operations ),
							 new RemoveFromFaviritesCommand( collectionModeltem.Operations ),
							 new Separator( false ),
							 new SecurityCommand( collectionModeltem.Operations ),
							 new DeleteToRecycleBinCommand( collectionModeltem.Operations )
						 };
            }

	        // The context menu shows only commands flagged for it, so items with VisibilityModes
	        // None, such as hidden archive or link entries, drop out here.
	        if( objectActionsRequestContext.ContextMenuActivated )
	        {
		        // Where keeps the original order, so groups, their level 2 children and separators
		        // stay in sequence. The deleted-row pair passes through this same filter too.
		        // ToArray makes a new array, leaving the one built above untouched.
		        result = result.Where( c => c.VisibilityModes.HasFlag( CommandVisibilityModes.ContextMenu ) ).ToArray();
	        }

            // When the context menu is not active, the full list is returned unfiltered, including
            // entries not flagged for the context menu.
            return result;
        }

        /// <summary>
        /// Builds executable commands for an open document; they hold the client and portal they
        /// need to run.
        /// </summary>
        public BaseCommand[] GetObjectActions( DocumentModel document, OpenApiClient client, IModelHost modelHost )
        {
            // No visibility filtering happens in this overload; the arrays it returns still hold
            // every command, and GetObjectActions with a command array later drops those not
            // flagged for form actions.
            if( document.IsDeleted )
            {
                // Mirrors the deleted-row case in GetCommands so a deleted document offers only
                // recycle bin actions.
                return new BaseCommand[]
                       {
                           new RestoreFromRecycleBinCommand( client, document ),
                           new DeleteFromRecycleBinCommand( client, document )
                       };
            }

            // Keep this list in the same order as GetCommands so the form and the list show the
            // same structure, plus save commands at the top.
            return new BaseCommand[]
				   {
					   new SaveAndCloseCommand( client, document, modelHost ),
					   new SaveCommand( client, document ),
					   new Separator( true ),
					   new LinksCommandGroup(),
					   new SendAsvNextLinkCommand( client, document ),
					   new PublishForWebUserCommand( client, document ),
					   new UnpublishForWebUserCommand( client, document ),
					   new CopyObjectLinkToEmailCommand( document ),
					   new CopyObjectLinkToClipboard( document ),
					   new Separator( false ),
					   new SendCommandGroup(),
					   new SendAsAttachmentCommand( client, portal, document ),
					   new SendAsPdfCommand( client, portal, document ),
					   new EditCommandGroup(),
					   new ShowFileContentCommand( portal, document ),
					   new EditCommand( client, portal, document ),
					   new CheckInCommand( document, portal.User.ID ),
					   new UndoCheckOutCommand( client, document ),
					   new RefreshSerialLetterDataCommand( document, portal ),
					   new ShowCommand( modelHost, document.Operations ),
					   new DigitallySignPdfCommand( document, client, portal ),
					   new CommandGroup( "FilingMenu", "Filing", "disk" ),
					   new CopyCommand( client, document ),
					   new SaveAsDocumentCommand( document, portal.User.ID ),
					   new SaveAsCommand( document ),
					   new ReplaceDocumentInDocumentManagementCommand( document, client, portal ),
					   new ReplaceDocumentFromDocumentManagementCommand( document, client, portal ),
					   new ReplaceDocumentFromFileSystemCommand( document, client, portal ),
					   new ArchiveCommand( document, portal ),
					   new RestoreFromArchiveCommand( document, portal ),
					   new Separator( false ),
					   new PrintCommandGroup(),
					   new PrintCommand( document ),
						new ReportsCommand(document.Operations),
					   new Separator( false ),
					   new CreateActivitesGroup(),
					   new CreateEmailCommand( document ),
					   new CreateAppointmentCommand( document ),
					   new CreateCallCommand( document ),
					   new CreateTaskCommand( document ),
					   new CreateNoteCommand( document ),
					   new Separator( false ),
					   new CreateCustomerServicesGroup(),
					   new CreateServiceOrderCommand( document ),
					   new CreateChangeCommand( document ),
					   new Separator( false ),
					   new PropertyChangeCommand( document.Operations, document.OwnerUserId == portal.User.ID ),
					   new AdditionalRelationCommandGroup(),
					   new AddAdditionalRelationCommand( document.Operations ),
					   new RemoveAdditionalRelationCommand( document.Operations ),
					   new IdentifierCommandGroup(),
					   new AddIdentifierCommand( document.Operations ),
					   new RemoveIdentifierCommand( document.Operations ),
					   new Separator( false ),
					   new FavoriteGroup(),
					   new AddToFavoritesCommand( client, document ),
					   new RemoveFromFaviritesCommand( client, document ),
					   new Separator( false ),
					   new SecurityCommand( document, client, portal ),
					   new DeleteToRecycleBinCommand( client, document )
				   };
        }

        /// <summary>
        /// Turns commands into action infos for the form, skipping commands not flagged for form
        /// actions.
        /// </summary>
        public IReadOnlyList<ActionInfo> GetObjectActions( BaseCommand[] commands )
        {
            // Output order follows the input array, with skipped commands leaving no gap; an empty
            // array gives an empty list, and a null array makes the foreach throw.
            var actions = new List<ActionInfo>();
            foreach ( var command in commands )
            {
                // HasFlag tests one bit, so a command flagged for both the context menu and form
                // actions passes here.
                if( command.VisibilityModes.HasFlag( CommandVisibilityModes.FormActions ) )
                {
                    // Each action info is bound to the factory's portal, the same one the commands
                    // were built with.
                    var actionInfo = new ActionInfo( portal );
                    // The list holds a reference, so the values set below after Add still reach
                    // the returned entry.
                    actions.Add( actionInfo );
                    // Settings go through IUpdatableActionInfo, the interface that takes the
                    // values for the action info.
                    IUpdatableActionInfo actionInfoForSetting = actionInfo;
                    // Key carries the command's identity: for a create command it is the business
                    // object guid, and for AddIdentifierCommand it is
                    // "DocumentIdentifiers:AddMultiItemRelation".
                    actionInfoForSetting.Key = command.Key;
                    // Level places an entry in the menu tree; CreateCommandBase and
                    // AddAdditionalRelationsCommandBase set Level 2 so they sit under the group
                    // listed just before them.
                    actionInfoForSetting.Level = command.Level;
                    actionInfoForSetting.PictureId = command.PictureKey;
                    actionInfoForSetting.CaptionKey = command.CaptionKey;
                    actionInfoForSetting.ToolTipTextKey = command.Tooltip;
                    // A disabled command is still added, only marked disabled; for example,
                    // CreateEmailCommand built from operations without the Edit flag appears
                    // greyed out rather than missing.
                    actionInfoForSetting.Enabled = command.Enabled;
                    actionInfoForSetting.RibbonProperties = command.RibbonHints;
                    // For add-relation commands this is the submenu data built by the relation
                    // controller; their Execute throws, so the user acts only through these child
                    // actions.
                    actionInfoForSetting.ChildActionsData = command.ChildActionsData;
                    // Separators and groups are checked before any plain command type; a
                    // CommandGroup subclass also becomes a drop-down group.
                    if( command is Separator )
                    {
                        // Plain commands match neither branch and keep the Type a new ActionInfo
                        // starts with.
                        actionInfoForSetting.Type = ActionInfo.ActionType.Separator;
                    }
                    else if( command is CommandGroup )
                    {
                        // Marking the group as a sub-structure makes it a drop-down that holds the
                        // following level 2 entries rather than a clickable action.
                        actionInfoForSetting.Type = ActionInfo.ActionType.MenuStructure;
                        actionInfoForSetting.GroupStructureType = ActionInfo.GroupStructureType.SubStructure;
                    }
                }
            }

            // The list is returned as IReadOnlyList, so callers cannot add or remove entries
            // through it.
            return actions;
        }
    }
}
