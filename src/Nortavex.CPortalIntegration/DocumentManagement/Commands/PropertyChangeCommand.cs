/*
 * Declares a property-change menu command whose only content is its list of child entries, and
 * which cannot be executed directly. The list depends on whether the user owns the document.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class PropertyChangeCommand : BaseCommand
    {
        /// <summary>
        /// Enabled needs the Edit flag, unlike most commands here, which check EditData. When
        /// isOwner is true, the Document_Personnel_ID entry and an argument-less entry come first.
        /// The priority, flag, argument-less and archive entries always follow in that order. An
        /// owner gets six entries and anyone else gets four.
        /// </summary>
        public PropertyChangeCommand(DocumentOperations operations, bool isOwner)
        {
            Key = "propertychange";
            CaptionKey = "ActionType_4";
            PictureKey = "genclassification";
            Enabled = operations.HasFlag(DocumentOperations.Edit);

            var authorInfos = new List<OblaTec.BW2Browser.Tools.PropertyChangeActionInfo>();

            if (isOwner)
            {
                authorInfos.Add(new OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Document_Personnel_ID", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache));
                authorInfos.Add(new OblaTec.BW2Browser.Tools.PropertyChangeActionInfo());
            }

            ChildActionsData = new List<OblaTec.BW2Browser.Tools.PropertyChangeActionInfo>(authorInfos)
            {
                 new OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Document_Priority_Dimension_ID", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadActiveDimension),
                 new OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Document_Flag_Dimension_ID", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadActiveDimension),
                 new OblaTec.BW2Browser.Tools.PropertyChangeActionInfo(),
                 new OblaTec.BW2Browser.Tools.PropertyChangeActionInfo("Document_Archive", OblaTec.BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.None)
            };
        }

        /// <summary>
        /// Always throws NotSupportedException.
        /// </summary>
        public override Task Execute(CommandExecutionParameters executionParameters)
        {
            throw new NotSupportedException();
        }
    }
}
