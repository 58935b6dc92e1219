/*
 * Supplies the subject and watched status field for question items. The subject is the question's
 * own subject text.
 */
namespace Nortavex.Business.Service.ItemFollowing.Builders
{
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.Tools;
    using System;
    using System.Collections.Generic;
    using Nortavex.ObjectModel;

    internal class QuestionNotificationBuilder : NotificationBuilderBase
    {
        public QuestionNotificationBuilder(Portal portal)
            : base(portal)
        {
        }

        public override IEnumerable<string> GetNotifyOnChangePropertyNames()
        {
            yield return "Question_Status_Dimension_ID";
        }

        public override string GetSubject(ItemUniqueId itemId)
        {
            Table itemOverview =
                portal.GetTableNoCacheUpdate(
                    string.Format(@"SELECT Question_Subject 
FROM terpQuestions 
WHERE Question_ID = {0}", itemId.Id)
                    );
            if (itemOverview.RowCount == 0)
            {
                // Raised when no question row has this ID, rather than returning an empty subject.
                throw new ArgumentException("itemId");
            }
            return itemOverview.GetValueAsString(0, "Question_Subject");
        }
    }
}
