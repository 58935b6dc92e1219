using OblaTec.BW2Browser;
using Objects = Nortavex.Business.Constants.Activities.Objects;

namespace Nortavex.Business.Common
{
    /// <summary>
    /// The count info of a navigation item. The mailbox and task views count with the info of
    /// their view (so only events of items the view shows ask for a recount); any other view
    /// counts the items of the counted business object.
    /// </summary>
    public class BusinessItemCountInfoFactory
    {
        private readonly Portal portal;

        public BusinessItemCountInfoFactory(Portal portal)
        {
            this.portal = portal;
        }

        public BusinessItemCountInfo GetByNavigationItem(string sql, long navigationBusinessObjectId, long counterBusinessObjectId)
        {
            var userId = this.portal.User.ID;
            if (navigationBusinessObjectId == Objects.EmailInbox.Id)
                return new EmailInboxCountInfo(sql, userId);
            if (navigationBusinessObjectId == Objects.EmailDrafts.Id)
                return new EmailDraftsCountInfo(sql, userId);
            if (navigationBusinessObjectId == Objects.EmailSpam.Id)
                return new EmailSpamCountInfo(sql, userId);
            if (navigationBusinessObjectId == Objects.TeamEmailInbox.Id)
                return new TeamEmailInboxCountInfo(sql, userId, this.portal.User.GetTeamIds());
            if (navigationBusinessObjectId == Objects.TeamEmailDrafts.Id)
                return new TeamEmailDraftsCountInfo(sql, userId, this.portal.User.GetTeamIds());
            if (navigationBusinessObjectId == Objects.TeamEmailSpam.Id)
                return new TeamEmailSpamCountInfo(sql, userId, this.portal.User.GetTeamIds());
            if (navigationBusinessObjectId == Objects.MyTasks.Id)
                return new TasksCountInfo(sql, userId);
            if (navigationBusinessObjectId == Objects.DelegatedTasks.Id)
                return new DelegatedTasksCountInfo(sql, userId);
            return new BusinessItemCountInfo(sql, new[] { counterBusinessObjectId });
        }
    }
}
