/*
 * Builds a menu command that is never run itself but offers child actions for adding related items
 * to a document. The key, caption, picture and level are fixed, and Enabled follows the Edit flag.
 * The relation controller builds the child actions from the given relation guids and the
 * document-link object guid. Execute always throws, so all work goes through those child actions.
 */
#nullable enable
using System;
using System.Threading.Tasks;
using static Nortavex.Business.Constants;
using Nortavex.Business.Common;
using OblaTec.BW2Browser.Infos;
using JetBrains.Annotations;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
	public class AddAdditionalRelationsCommandBase : BaseCommand
	{
		/// <summary>
		/// Resolved from the container when the instance is created, so it is ready before the
		/// constructor body uses it.
		/// </summary>
		private readonly IAdditionalRelationController additionalRelationController = ContainerFactory.GetItem<IAdditionalRelationController>();

		public AddAdditionalRelationsCommandBase( DocumentOperations operations, string key, string[] additionalRelationGuid )
		{
			// Example: the key "DocumentAdditionalRelations" becomes
			// "DocumentAdditionalRelations:AddMultiItemRelation".
			Key = key + ":AddMultiItemRelation";
			CaptionKey = "AddItems";
			PictureKey = "additem";
			Level = 2;
			Enabled = operations.HasFlag( DocumentOperations.Edit );
            ChildActionsData =
                additionalRelationController.GetAddMultiItemRelationActionsData( additionalRelationGuid, Nortavex.Business.Constants.DocumentManagement.Objects.DocumentLink.Guid );
		}

		public override Task Execute( CommandExecutionParameters executionParameters )
		{
			throw new InvalidOperationException( "Command with child actions can not be executed" );
		}
	}
}
