/*
 * Collects the IDs of items related to an email attachment. It first finds the email activity that
 * links the attachment document, then takes that email's account, contact, project and task, and
 * finally adds the email's additional relations. A policy is built around a Portal, and
 * GetRelation runs two queries through it. The result is empty when no email links the attachment.
 */
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BusinessSuite;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Business.CRM.Documents
{
    public class EmailAttachmentsRelationPolicy
    {
        private readonly Portal portal;

        public EmailAttachmentsRelationPolicy(Portal portal)
        {
            this.portal = portal;
        }

        public IReadOnlyList<long> GetRelation(long attachmentId)
        {
            var list = new List<long>();

            // SingleOrDefault yields null when no email activity links this document and throws if
            // more than one does.
            var rowNoCacheUpdate = portal.GetTableNoCacheUpdate($@"
SELECT Activity_ID, Activity_Account_ID, Activity_AccountContact_ID, Activity_Project_ID, Activity_ProjectTask_ID
FROM terpActivities
JOIN terpDocumentsLinks ON Activity_ID = DocumentLink_Item_ID
WHERE Activity_BOID = {Constants.Activities.Objects.Email.Id} AND DocumentLink_Document_ID = {attachmentId}")
               .GetTableRows().SingleOrDefault();
            if (rowNoCacheUpdate != null)
            {
                // A zero in these columns means the reference is unset, so it is skipped rather
                // than added.
                AddRelationsIfNonZero(list, rowNoCacheUpdate.AsInt64("Activity_Account_ID"));
                AddRelationsIfNonZero(list, rowNoCacheUpdate.AsInt64("Activity_AccountContact_ID"));
                AddRelationsIfNonZero(list, rowNoCacheUpdate.AsInt64("Activity_Project_ID"));
                AddRelationsIfNonZero(list, rowNoCacheUpdate.AsInt64("Activity_ProjectTask_ID"));
                var emailId = rowNoCacheUpdate.AsInt64("Activity_ID");
                // Additional relations can be stored in either direction, so the CASE picks the
                // side that is not the email. A related item is kept if it is not an identifier,
                // or if it is an active tag, or an active personal tag owned by the current user,
                // with the document identifier filter applied to Dimension_ID.
                var additionalRelationsSql =  $@"
SELECT {emailId} AS ItemAdditionalRelation_Item_ID, Item_ID AS ItemAdditionalRelation_Related_Item_ID
FROM terpItemsAdditionalRelations
INNER JOIN tbw2Items ON Item_ID =
CASE
    WHEN ItemAdditionalRelation_Related_Item_ID = {emailId}
    THEN ItemAdditionalRelation_Item_ID ELSE ItemAdditionalRelation_Related_Item_ID
END
WHERE (ItemAdditionalRelation_Item_ID = {emailId} OR ItemAdditionalRelation_Related_Item_ID = {emailId})
AND
    (Item_ID NOT IN (
    SELECT Identifier_ID
    FROM twofIdentifiers)

    OR Item_ID IN (
    SELECT Dimension_ID
    FROM terpDimensions
    WHERE Dimension_Active = 1
        AND ({BusinessSuiteBase.GetIdentifierSqlWhere(null, null, Constants.DocumentManagement.Objects.Document.Guid).Replace("[{IDFIELD}]", "Dimension_ID")})
        AND (Dimension_BOID = {Constants.Common.Objects.Tag.Id} OR (Dimension_BOID = {Constants.Common.Objects.PersonalTag.Id}
        AND Dimension_Custom1_Item_ID = {portal.User.ID}))))";

                var relatedItemsIdList = portal.GetTable(additionalRelationsSql).GetTableRows()
                    .Select(row => row.AsInt64("ItemAdditionalRelation_Related_Item_ID"));
                // No deduplication happens here, so an ID already taken from the activity columns
                // can appear again.
                list.AddRange(relatedItemsIdList);
            }

            return list;
        }

        private void AddRelationsIfNonZero(List<long> relationList, long relatedItemId)
        {
            if (relatedItemId != 0)
                relationList.Add(relatedItemId);
        }
    }
}
