/*
 * Declares UI for extra item relations. It covers adding toolbar items to a tree grid, a shared
 * multi-item relation menu action, and child action data for adding or removing relations. These
 * are keyed by arrays of relation names and a create-object guid.
 */
using System.Collections.Generic;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.Business.Common
{
    public interface IAdditionalRelationController
    {
        void AddAdditionalToolbarItems(TreeGrid tg, string[] additionalToolBarItems, bool renderAsNewToolbar = false);
        void AddSharedMultiItemRelationAction(SharedActions sharedActions, string[] additionalRelations, MenuItem rootMenuItem, string createObjectGuid);
        IReadOnlyCollection<ChildActionInfo> GetAddMultiItemRelationActionsData(string[] additionalRelations, string createObjectGuid);
        IReadOnlyCollection<ChildActionInfo> GetRemoveMultiItemRelationActionsData(string[] additionalRelations, string createObjectGuid);
    }
}
