/*
 * Replaces the text of a single SQL template text element with a custom statement. Unlike the
 * other steps it works on a BusinessItem, so PortalCustomization opens Id as an item rather than
 * as a business object definition. It applies only when the item's key and current text match the
 * expected original. It counts as applied only once the portal's SQL replacement lookup also
 * returns the new statement.
 */
using System;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions.Customizations
{
    public class ChangeSqlTemplateStep : IBusinessItemCustomizationStep
    {
        private readonly string templateKey;
        private readonly string originalStatement;
        private readonly string customStatement;

        public ChangeSqlTemplateStep(long businessObjectId, string templateKey, string originalStatement,
            string customStatement)
        {
            Id = businessObjectId;
            this.templateKey = templateKey;
            this.originalStatement = originalStatement;
            this.customStatement = customStatement;
        }

        public long Id { get; }

        public void Apply(BusinessItem businessObject)
        {
            businessObject.Properties["TextElement_Text"].Value = customStatement;
        }

        public bool CanApply(BusinessItem businessObject)
        {
            // Both key and text must match, ignoring case. A template whose text was changed to
            // something else is left alone and reported as a failed precondition.
            return string.Equals(businessObject.Properties["TextElement_Key"].ValueAsString, templateKey,
                       StringComparison.InvariantCultureIgnoreCase)
                   && string.Equals(businessObject.Properties["TextElement_Text"].ValueAsString, originalStatement,
                       StringComparison.InvariantCultureIgnoreCase);
        }

        public bool IsApplied(BusinessItem businessObject)
        {
            if (!string.Equals(businessObject.Properties["TextElement_Text"].ValueAsString, customStatement,
                StringComparison.InvariantCultureIgnoreCase))
            {
                return false;
            }

            // Example: templateKey Orders is looked up as SQLTemplate.Orders. The replacement must
            // both exist and match customStatement, ignoring case.
            var replacementKey = "SQLTemplate." + templateKey;
            return businessObject.Portal.TextElements.HasSQLReplacement(replacementKey) &&
                   string.Equals(businessObject.Portal.TextElements.SQLReplacement(replacementKey), customStatement,
                       StringComparison.InvariantCultureIgnoreCase);
        }

        public override string ToString()
        {
            // Line breaks are shown as the literal characters \r\n, and the text goes through
            // TruncateTo with a limit of 50 so the description stays on one line.
            return
                $"Change SQL template [{templateKey}] statement to [{customStatement.Replace(Environment.NewLine, "\\r\\n").TruncateTo(50, true)}]";
        }
    }
}
