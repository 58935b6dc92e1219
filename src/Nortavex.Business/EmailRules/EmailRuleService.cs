/*
 * Evaluates the email rules set up for an email account against an incoming Email and applies the
 * actions of the rules that match; it also provides the editor-side pieces used to define those
 * actions. After Init, GetActions describes each action kind: how its values are picked in a
 * browse dialog or wizard, how they are shown as text, and how they are converted to and from the
 * string stored with the rule. GetSetActions maps the same action ids to code that writes the
 * values onto the Email or into a DBScript. CheckEmailRules ties the two together: it loads the
 * account's rules in stored order, builds a TEmailRuleItem from the Email and its account, keeps
 * the actions of matching rules, converts their stored strings back to values and runs the set
 * actions. The auto-reply actions skip emails that already carry an auto-submitted header, and
 * they mark their own replies so those are skipped in turn.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.Activities;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Activities.Generation.GenerationStates;
using Nortavex.Business.Activities.Generation.Generators;
using Nortavex.Business.Activities.Generation.Templates;
using Nortavex.Business.Activities.Generation;
using Nortavex.Business.CRM.Activity;
using Nortavex.Business.Common;
using Nortavex.Diagnostics.Extensions;
using Nortavex.Utils;

using EmailTemplate = Nortavex.Business.Activities.Generation.Templates.EmailTemplate;
using TemplateSelector = Nortavex.Business.Activities.Generation.TemplateSelector;
namespace Nortavex.Business.EmailRules
{
    /// <summary>
    /// The type parameter is the filter subject that rule conditions are checked against, both in
    /// IsConditionValid and in CheckEmailRules. It must have a parameterless constructor because
    /// CreateEmailRuleItem creates it with new before InitEmailRuleItem fills it from the current
    /// item.
    /// </summary>
    public class EmailRuleService<TEmailRuleItem> 
        : IEmailRuleService where TEmailRuleItem : EmailRuleItem, new()
    {
        /// <summary>
        /// Property names read from and written to the Email and related items. The Activity_From
        /// value of an incoming email becomes the recipient of any auto reply.
        /// </summary>
        private const string PropertyNameForCc = "Runtime_Cc";
        private const string PropertyNameForEmailSubject = "Activity_Subject";
        private const string PropertyNameForEmailRecipient = "Activity_To";
        private const string PropertyNameForEmailSender = "Activity_From";
        private const string PropertyNameForEmailPriority = "Activity_Priority_Dimension_ID";
        private const string PropertyNameForEmailBody = "Activity_Remarks";
        private const string PropertyNameForProject = "Activity_Project_ID";
        private const string PropertyNameForProjectWorkPackage = "Activity_ProjectTask_ID";
        private const string PropertyNameForEmployee = "Activity_AssignedTo_Personnel_ID";
        private const string PropertyNameForTeam = "Activity_AssignedTo_Team_ID";
        private const string PropertyNameForFlag = "Activity_Flag_Dimension_ID";
        private const string PropertyNameForIdentifierItemId = "ItemAdditionalRelation_Item_ID";
        private const string PropertyNameForIdentifierRelatedItemId = "ItemAdditionalRelation_Related_Item_ID";
        private const string PropertyNameForSecurity = "Activity_Private_Dimension_ID";
        private const string PropertyNameForAccountId = "Activity_Account_ID";

        /// <summary>
        /// Translation keys. AssignSecurityValidate resolves them through the portal's translation
        /// service and returns the translated text as its error message.
        /// </summary>
        private const string ErrorValidationValueForAssignSecurityToEmployee = "ValidationRule_Activity_Private_Dimension_ID";
        private const string ErrorValidationValueForAssignSecurityToProject = "ValidationRule_Activity_Project_ID";
        private const string ErrorValidationValueForAssignSecurityToTeam = "ValidationRule_Activity_AssignedTo_Team_ID";

        /// <summary>
        /// Used for every error logged by this service, including exceptions that CheckEmailRules
        /// swallows.
        /// </summary>
        private static readonly TraceSource trace = new TraceSource("Business.Activities.EmailRules");
        
        /// <summary>
        /// Holds either an Email or an EmailRule, depending on which Init overload ran. Email and
        /// EmailRule below return null for the other kind, so the set actions only work after
        /// Init(Email, long).
        /// </summary>
        private BusinessItem item;
        /// <summary>
        /// Only assigned by Init(Email, long). It selects which rules CheckEmailRules loads and
        /// which account the auto replies are sent from.
        /// </summary>
        private long emailAccountId;
        /// <summary>
        /// Computed in Init and read lazily by the tag actions' GetValuesFunc, so Init must run
        /// before any of those dialogs open.
        /// </summary>
        private string filterForIdentifiers;

        protected Email Email => item as Email;
        protected EmailRule EmailRule => item as EmailRule;

        public virtual void Init(Email email, long emailAccountId)
        {
            // The shared Init runs first, then the account id is stored; nothing between the two
            // reads the account id.
            Init(email);
            this.emailAccountId = emailAccountId;            
        }

        public virtual void Init(EmailRule emailRule)
        {
            // This overload leaves emailAccountId untouched, so an instance set up this way is
            // only meant for the editor-side functions of GetActions.
            Init(emailRule as BusinessItem);
        }

        private void Init(BusinessItem item)
        {
            this.item = item;
            // The SQL filter for identifiers is limited to those applicable to the Email business
            // object; both tag actions use it to restrict their multi-select browse.
            this.filterForIdentifiers = BusinessSuiteBase.GetIdentifierSqlWhere(null, null, Constants.Activities.Objects.Email.Guid);
        }

        /// <summary>
        /// Builds a new dictionary on every call. The lambdas capture this instance, so they use
        /// the current item and filterForIdentifiers. getCurrentProjectId is only invoked by the
        /// work package GetValuesFunc. CheckEmailRules passes null because it only uses
        /// ConvertToValuesFunc. Except for the subject-and-text reply, each action stores a list of
        /// item ids as a semicolon-separated string through ConvertToString and ConvertToValues.
        /// </summary>
        public virtual IDictionary<Guid, EmailRuleAction> GetActions(Func<long> getCurrentProjectId) => new Dictionary<Guid, EmailRuleAction>
        {
            {
                EmailRuleConstants.Action.AssignProject.Id,
                new EmailRuleAction
                {
                    Name = "Assign the project",
                    GetValuesFunc = currentValues => GetItemAsValues(currentValues, Constants.Projects.Objects.Project.Guid),
                    GetDisplayTextFunc = GetDisplayText,
                    ConvertToValuesFunc = ConvertToValues,
                    ConvertToStringFunc = ConvertToString
                }
            },
            {
                EmailRuleConstants.Action.AssignProjectWorkPackage.Id,
                new EmailRuleAction
                {
                    Name = "Assign the project work package",
                    GetValuesFunc = currentValues => GetProjectWorkPackageAsValues(getCurrentProjectId, currentValues),
                    GetDisplayTextFunc = GetDisplayText,
                    ConvertToValuesFunc = ConvertToValues,
                    ConvertToStringFunc = ConvertToString
                }
            },
            {
                EmailRuleConstants.Action.AssignEmployee.Id,
                new EmailRuleAction
                {
                    Name = "Assign the employee",
                    GetValuesFunc = currentValues => GetItemAsValues(currentValues, Constants.Organization.Objects.Employee.Guid, "(Personnel_Active = 1)"),
                    GetDisplayTextFunc = GetDisplayText,
                    ConvertToValuesFunc = ConvertToValues,
                    ConvertToStringFunc = ConvertToString
                }
            },
            {
                EmailRuleConstants.Action.AssignTeam.Id,
                new EmailRuleAction
                {
                    Name = "Assign the team",
                    GetValuesFunc = currentValues => GetItemAsValues(currentValues, Constants.Organization.Objects.Team.Guid),
                    GetDisplayTextFunc = GetDisplayText,
                    ConvertToValuesFunc = ConvertToValues,
                    ConvertToStringFunc = ConvertToString
                }
            },
            {
                EmailRuleConstants.Action.AssignGlobalTags.Id,
                new EmailRuleAction
                {
                    Name = "Assign the global identifiers",                    
                    GetValuesFunc = currentValues => GetItemsAsValues(currentValues, Constants.Common.Objects.Tag.Guid, filterForIdentifiers),
                    GetDisplayTextFunc = GetDisplayText,
                    ConvertToValuesFunc = ConvertToValues,
                    ConvertToStringFunc = ConvertToString
                }
            },
            {
                EmailRuleConstants.Action.AssignPersonalTags.Id,
                new EmailRuleAction
                {
                    Name = "Assign the my identifiers",
                    GetValuesFunc = currentValues => GetItemsAsValues(currentValues, Constants.Common.Objects.PersonalTag.Guid, filterForIdentifiers),
                    GetDisplayTextFunc = GetDisplayText,
                    ConvertToValuesFunc = ConvertToValues,
                    ConvertToStringFunc = ConvertToString
                }
            },
            {
                EmailRuleConstants.Action.AssignPriority.Id,
                new EmailRuleAction
                {
                    Name = "Assign the priority",
                    GetValuesFunc = currentValues => GetItemAsValues(currentValues, Constants.Common.Objects.Priority.Guid, "Dimension_Active = 1"),
                    GetDisplayTextFunc = GetDisplayText,
                    ConvertToValuesFunc = ConvertToValues,
                    ConvertToStringFunc = ConvertToString
                }
            },
            {
                EmailRuleConstants.Action.AssignFlag.Id,
                new EmailRuleAction
                {
                    Name = "Assign the flag",
                    GetValuesFunc = currentValues => GetItemAsValues(currentValues, Constants.Common.Objects.Flag.Guid, "Dimension_Active = 1"),
                    GetDisplayTextFunc = GetDisplayText,
                    ConvertToValuesFunc = ConvertToValues,
                    ConvertToStringFunc = ConvertToString
                }
            },
            {
                EmailRuleConstants.Action.AssignSecurity.Id,
                new EmailRuleAction
                {
                    Name = "Assign the security",
                    GetValuesFunc = currentValues => GetItemAsValues(currentValues, Constants.Common.Objects.Security.Guid, "Dimension_Active = 1"),
                    GetDisplayTextFunc = GetDisplayText,
                    ConvertToValuesFunc = ConvertToValues,
                    ConvertToStringFunc = ConvertToString
                }
            },
            {
                EmailRuleConstants.Action.AutoReplyFromTemplate.Id,
                new EmailRuleAction
                {
                    Name = "Auto reply from template",
                    GetValuesFunc = currentValues => GetItemAsValues(currentValues, Constants.Activities.Objects.EmailTemplate.Guid,
                                                                    $@"ActivityTemplateSelector_BusinessObject_ID = {Constants.Activities.Objects.EmailTemplate.Id}
                                                                    AND NOT EXISTS (
                                                                        SELECT 1
                                                                        FROM terpActivitiesTemplates
                                                                        WHERE
                                                                        ActivityTemplate_ActivityTemplateSelector_ID = ActivityTemplateSelector_ID
                                                                        AND ActivityTemplate_Private_Dimension_ID = {Constants.Common.Dimensions.SecurityProject.Id})"),
                    GetDisplayTextFunc = GetDisplayText,
                    ConvertToValuesFunc = ConvertToValues,
                    ConvertToStringFunc = ConvertToString
                }
            },
            {
                EmailRuleConstants.Action.AutoReplyWithTextAndSubject.Id,
                new EmailRuleAction
                {
                    Name = "Auto reply with subject and text",
                    GetValuesFunc = currentValues =>
                    {
                        // Declared outside the try so that the finally block can close the wizard,
                        // whichever branch returns.
                        AutoReplyEmailWizard form = null;
                        try
                        {
                            string subject = null, text = null;
                            // The wizard is preloaded with the previously stored subject and text,
                            // or with nulls when the action has no value yet.
                            form = item.CreateTypedItem<AutoReplyEmailWizard>(Constants.Activities.Objects.AutoReplyEmailWizard.Guid, false);
                            if (!currentValues.IsEmpty())
                            {
                                var emailMessage = (EmailMessageContent)currentValues[0];
                                subject = emailMessage.Subject;
                                text = emailMessage?.Body;
                            }

                            form.Subject = subject;
                            form.Text = text;

                            // The three outcomes: Cancel returns null, None keeps the values that
                            // were passed in, and any other result takes what the user edited in
                            // the wizard.
                            var dialogResult = form.ShowDialog();
                            if (dialogResult == BusinessItem.BW2DialogResult.Cancel)
                            {
                                return null;
                            }

                            return dialogResult == BusinessItem.BW2DialogResult.None ? new object[]{new EmailMessageContent { Subject = subject,Body = text}}
                                                                                       : new object[] {new EmailMessageContent{ Subject = form.Subject, Body = form.Text}};
                        }
                        finally
                        {
                            // Runs on every path, including when ShowDialog throws.
                            BusinessItem.CloseItemIfOpen(form);
                        }
                    },
                    GetDisplayTextFunc = emailMessageContent =>
                    {
                        // An empty value array shows as an empty string. The id-based actions show
                        // null instead, through GetDisplayText.
                        if(emailMessageContent.IsEmpty())
                        {
                            return String.Empty;
                        }

                        EmailMessageContent content = (EmailMessageContent)emailMessageContent[0];
                        // The body is stored as HTML, so it is reduced to plain text for the
                        // one-line display.
                        return $"Subject: {content.Subject} Text: {TextConverter.ExtractTextFromHTML(content?.Body)}";
                    },
                    ConvertToValuesFunc = value => 
                    {
                        if (value.IsEmpty())
                        {
                            return null;
                        }

                        // The stored string is the XML written by ConvertToStringFunc below. The
                        // value array always holds a single EmailMessageContent.
                        EmailMessageContent emailMessage = XmlSerializationExtensions.Deserialize<EmailMessageContent>(value);
                        return new object[] { emailMessage };
                    },
                    ConvertToStringFunc = values => values.IsEmpty() ? String.Empty : XmlSerializationExtensions.Serialize(values[0])
                }
            }
        };

        /// <summary>
        /// Checks the condition against the filter fields of TEmailRuleItem. This is the same kind
        /// of expression that IsFilterMatched evaluates later in GetEmailRuleActionValues.
        /// </summary>
        public bool IsConditionValid(string condition) => typeof(TEmailRuleItem).IsFilterExpressionValid(condition);

        /// <summary>
        /// Needs Init(Email, long). Property changes go directly onto the Email, while new related
        /// items and template replies are written into script. Any exception is logged with the
        /// item's GUID and not rethrown, so a failing rule never stops the caller's processing of
        /// the email.
        /// </summary>
        public void CheckEmailRules(DBScript script)
        {
            try
            {
                var emailRules = GetEmailRules(emailAccountId);                
                if(emailRules.IsEmpty())
                {
                    return;
                }

                // The filter subject is built once and reused for every rule's condition.
                var item = CreateEmailRuleItem();
                // Collects the action values of all matching rules, in rule order.
                var actionValues = GetEmailRuleActionValues(emailRules, item);
                if(actionValues.IsEmpty())
                {
                    return;
                }

                // Pairs each action from GetActions with its set action, then numbers the stored
                // values of that action by their position among values of the same action. OrderBy
                // is stable, so values run by that index first and by GetActions order second.
                // Example: values [Flag A, Project B, Flag C] give (Project B,0), (Flag A,0),
                // (Flag C,1). Flag C runs last and overwrites Flag A, so the later rule wins.
                // Values whose action id is missing from either dictionary are dropped.
                var executionOrder = GetActions(null)
                    .SelectMany(action => GetSetActions().Where(i => i.Key == action.Key), (action, setAction) => new { action, setAction })
                    .SelectMany(a => actionValues.Where(i => i.ActionId == a.setAction.Key).Select((item, index) => new { item, index }),
                              (a, actionValueInfo) => new
                              {                                  
                                  a.setAction.Value,
                                  actionValueInfo.index,
                                  Values = a.action.Value.ConvertToValuesFunc(actionValueInfo.item.Value)
                              })
                    .OrderBy(i => i.index)
                    .ToList();

                if(executionOrder.IsEmpty())
                {
                    return;
                }

                // Each set action receives its values already converted by ConvertToValuesFunc. A
                // null from that conversion reaches set actions such as SetEmailPropertyValue and
                // clears the property.
                foreach(var setAction in executionOrder)
                {
                    setAction.Value.Invoke(script, setAction.Values);
                }
            }
            catch(Exception e)
            {
                // Exceptions from any step end up here, including exceptions thrown by a single
                // set action. Set actions that ran before the failure keep their effect.
                trace.Error1(e, "Failed to process email rules for an incoming email: {0}", this.item.GUID);
            }
        }

        /// <summary>
        /// Validate assign object of email, return errors if exist.
        /// </summary>
        /// <param name="id">AssignSecurity value id.</param>
        /// <param name="hasEmployee">if set employee in object Activity.</param>
        /// <param name="hasTeam">if set team in object Activity.</param>
        /// <param name="hasProject">if set project in object Activity.</param>
        /// <returns>Error message or null.</returns>
        public string AssignSecurityValidate(long id, bool hasEmployee, bool hasTeam, bool hasProject)
        {
            // Manager and Private security both require an assigned employee and no team. Project
            // security requires a project, and Team security requires a team. Public never fails.
            var validationRules = new Dictionary<long, Func<string>>
            {
                {
                    Constants.Common.Dimensions.SecurityPublic.Id,
                    () => null
                },
                {
                    Constants.Common.Dimensions.SecurityManager.Id,
                    () => (!hasEmployee || hasTeam) ? item.Portal.Translation.GetTranslationText(ErrorValidationValueForAssignSecurityToEmployee) : null
                },
                {
                    Constants.Common.Dimensions.SecurityPrivate.Id,
                    () => (!hasEmployee || hasTeam) ? item.Portal.Translation.GetTranslationText(ErrorValidationValueForAssignSecurityToEmployee) : null
                },
                {
                    Constants.Common.Dimensions.SecurityProject.Id,
                    () => !hasProject ? item.Portal.Translation.GetTranslationText(ErrorValidationValueForAssignSecurityToProject) : null
                },
                {
                    Constants.Common.Dimensions.SecurityTeam.Id,
                    () => !hasTeam ? item.Portal.Translation.GetTranslationText(ErrorValidationValueForAssignSecurityToTeam) : null
                }
            };

            // An id that is not one of the five security dimensions raises KeyNotFoundException
            // from the dictionary lookup.
            return validationRules[id].Invoke();
        }

        /// <summary>
        /// Keys match those of GetActions. CheckEmailRules only runs actions that appear in both
        /// dictionaries, so an override that adds an id here also needs a matching entry in
        /// GetActions.
        /// </summary>
        protected virtual IDictionary<Guid, Action<DBScript, object[]>> GetSetActions() => new Dictionary<Guid, Action<DBScript, object[]>>
        {
            { EmailRuleConstants.Action.AssignProject.Id, (script, values) => SetEmailPropertyValue(values, PropertyNameForProject)},
            { EmailRuleConstants.Action.AssignProjectWorkPackage.Id, (script, values) => SetEmailPropertyValue(values, PropertyNameForProjectWorkPackage)},
            { EmailRuleConstants.Action.AssignEmployee.Id, (script, values) => SetEmailPropertyValue(values, PropertyNameForEmployee)},
            { EmailRuleConstants.Action.AssignTeam.Id, (script, values) => SetEmailPropertyValue(values, PropertyNameForTeam)},
            { EmailRuleConstants.Action.AssignPriority.Id, (script, values) => SetEmailPropertyValue(values, PropertyNameForEmailPriority)},
            { EmailRuleConstants.Action.AssignFlag.Id, (script, values) => SetEmailPropertyValue(values, PropertyNameForFlag)},
            { EmailRuleConstants.Action.AssignGlobalTags.Id, SetTagsAction},
            { EmailRuleConstants.Action.AssignPersonalTags.Id, SetTagsAction},
            { EmailRuleConstants.Action.AssignSecurity.Id, SetSecurityAction},
            { EmailRuleConstants.Action.AutoReplyFromTemplate.Id, CreateAutoReplyEmail },
            { EmailRuleConstants.Action.AutoReplyWithTextAndSubject.Id, SendAutoReplyEmailWithSubjectAndText},
        };

        protected virtual void InitEmailRuleItem(TEmailRuleItem emailRule)
        {
            // Bodies longer than this registry limit are not converted to text, and conditions see
            // an empty body.
            var gridValueLength = Constants.Common.Registry.MaxFormattedStringLength.Value;

            string body = item.Properties[PropertyNameForEmailBody].ValueAsString;
            long priority = item.Properties[PropertyNameForEmailPriority].ValueAsInt64;

            emailRule.Cc = item.Properties[PropertyNameForCc].ValueAsString;
            emailRule.Subject = item.Properties[PropertyNameForEmailSubject].ValueAsString;
            emailRule.Sender = item.Properties[PropertyNameForEmailSender].ValueAsString;
            emailRule.Priority = priority;
            // A null body gives a null comparison, which is false, so the rule item gets
            // String.Empty.
            emailRule.Body = body?.Length <= gridValueLength ? TextConverter.ExtractTextFromHTML(body) : String.Empty;

            long accountId = item.Properties[PropertyNameForAccountId].ValueAsInt64;
            // Emails without an account keep the default values for all account-based filter
            // fields.
            if(accountId == 0)
            {
                return;
            }

            var getAccountSQL = $@"
SELECT 
    Account_Sales_Status_Dimension_ID,
    Account_Purchase_Status_Dimension_ID,
    Account_Language_Dimension_ID,
    Account_Territory_Dimension_ID,
    Account_Sales_Personnel_ID,
    Account_Support_Personnel_ID,
    Account_Purchase_Personnel_ID,
    Account_Purchase_Support_Personnel_ID,
    Account_Sales_DiscountGroup_Dimension_ID
FROM [dbo].[terpAccounts]
WHERE Account_ID = {accountId}";

            // Reads a single account row into a tuple. First throws when the account row is
            // missing. That exception, and any conversion failure, reaches the catch in
            // CheckEmailRules.
            var (customerStatus,
                 supplierStatus,
                 language,    
                 area,    
                 salesResponsible,
                 serviceResponsible,
                 purchaseResponsible,
                 purchaseServiceResponsible,
                 discountGroup) = item.Portal.GetTableNoCacheUpdate(getAccountSQL).GetTableRows()
                 .Select(r => (customerStatus: Convert.ToInt64(r["Account_Sales_Status_Dimension_ID"]),
                               supplierStatus: Convert.ToInt64(r["Account_Purchase_Status_Dimension_ID"]),
                               language: Convert.ToInt64(r["Account_Language_Dimension_ID"]),
                               area: Convert.ToInt64(r["Account_Territory_Dimension_ID"]),
                               salesResponsible: Convert.ToInt64(r["Account_Sales_Personnel_ID"]),
                               serviceResponsible: Convert.ToInt64(r["Account_Support_Personnel_ID"]),
                               purchaseResponsible: Convert.ToInt64(r["Account_Purchase_Personnel_ID"]),
                               purchaseServiceResponsible: Convert.ToInt64(r["Account_Purchase_Support_Personnel_ID"]),
                               discountGroup: Convert.ToInt64(r["Account_Sales_DiscountGroup_Dimension_ID"])))
                 .First();

            emailRule.AccountCustomerStatus = customerStatus;
            emailRule.AccountSupplierStatus = supplierStatus;
            emailRule.AccountLanguage = language;
            emailRule.AccountArea = area;
            emailRule.AccountSalesResponsible = salesResponsible;
            emailRule.AccountServiceResponsible = serviceResponsible;
            emailRule.AccountPurchaseResponsible = purchaseResponsible;
            emailRule.AccountPurchaseServiceResponsible = purchaseServiceResponsible;
            emailRule.AccountDiscountGroup = discountGroup;
        }

        /// <summary>
        /// Opens a single-select browse of the given object with the current id preselected, or 0
        /// when there is none. Returns the chosen id as a one-element array, or null when the
        /// browse gives back 0. The dialog result is not inspected.
        /// </summary>
        protected object[] GetItemAsValues(object[] currentValues, string objectGuid, string validationRuleSQL = null)
        {
            long id = currentValues.IsEmpty() ? 0 : Convert.ToInt64(currentValues[0]);
            MessageBoxButton dlgResult = MessageBoxButton.OK;

            id = item.Browse(objectGuid, id, validationRuleSQL ?? String.Empty, string.Empty, ref dlgResult);
            if(id != 0)
            {
                return new object[] { id };
            }

            return null;
        }

        protected string GetDisplayText(object[] currentValues)
        {
            if(currentValues.IsEmpty())
            {
                return null;
            }

            // The values are expected to be boxed longs. Each one is shown by its medium text from
            // the portal cache, and the texts are joined with commas.
            var displayNames = currentValues.Cast<long>().Select(i => item.Portal.Cache.GetItemTextMedium(i));
            return String.Join(", ", displayNames);
        }

        /// <summary>
        /// Reverses ConvertToString. Example: "12; x;34" parses to 12 and 34, because entries that
        /// are not numbers are skipped. The ids are then checked against tbw2Items, so ids of
        /// deleted items drop out, and the result is null if none remain.
        /// </summary>
        protected object[] ConvertToValues(string value)
        {
            if(value.IsEmpty())
            {
                return null;
            }

            var ids = value.Split(';')
                .Select(i => long.TryParse(i.Trim(), out long id) ? (long?)id : null)
                .Where(i => i.HasValue)
                .Select(i => i.Value)
                .ToArray();
            if(ids.IsEmpty())
            {
                return null;
            }

            // The ids are parsed longs, so only digits and separators reach the SQL text.
            var getItemsSQL = "SELECT [Item_ID] FROM [dbo].[tbw2Items] WHERE [Item_ID] IN (" + String.Join(", ", ids) +")";

            var rows = item.Portal.GetTable(getItemsSQL).GetTableRows();
            // The ids come back in the order the query returns them, which need not be the stored
            // order.
            return rows.IsEmpty() ? null : rows.Select(i => Convert.ToInt64(i["Item_ID"])).Cast<object>().ToArray();
        }

        /// <summary>
        /// Produces the semicolon-separated form that ConvertToValues parses.
        /// </summary>
        protected string ConvertToString(object[] values) => values.IsEmpty() ? null : String.Join(";", values);

        protected object[] GetProjectWorkPackageAsValues(Func<long> getCurrentProjectId, object[] currentValues)
        {
            long projectId = getCurrentProjectId();
            // Without a current project no work package can be chosen, so no dialog opens.
            if(projectId == 0)
            {
                return null;
            }

            // In String.Format the doubled braces become single braces, and only {0} is replaced
            // by the project id. The browse is limited to that project's tasks that have no status
            // or an active status.
            const string restriction = @"
( ( ProjectTask_Status_Dimension_ID IS NULL OR ProjectTask_Status_Dimension_ID IN 
    ([{{GetDimensionIds(projecttaskstatusactive)}}])) AND 
(ProjectTask_Project_ID = {0}))";

            string restrictionSQL = String.Format(restriction, projectId);
            return GetItemAsValues(currentValues, Constants.Projects.Groups.WorkPackages.Guid, restrictionSQL);
        }

        protected object[] GetItemsAsValues(object[] currentValues, string objectGuid, string restrictionSQL = null)
        {
            // Unlike GetItemAsValues, this keeps every current id as the multi-select
            // preselection.
            long[] ids = currentValues != null ? currentValues.Cast<long>().ToArray() : null;
            MessageBoxButton dlgResult = MessageBoxButton.OK;

            ids = item.BrowseMultiSelect(objectGuid, restrictionSQL ?? String.Empty, string.Empty, ref dlgResult, ids);
            // An empty selection comes back as null rather than an empty array.
            return !ids.IsEmpty() ? ids.Cast<object>().ToArray() : null;
        }

        /// <summary>
        /// Writes only the first value, so an empty or null array clears the property.
        /// </summary>
        protected void SetEmailPropertyValue(object[] values, string propertyName) => Email.Properties[propertyName].Value = values.IsEmpty() ? null : values[0];

        #region Private members

        private IEnumerable<ITableRow> GetEmailRules(long emailAccountId)
        {
            // The rule order comes from EmailRule_OrderBy. That order carries through
            // GetEmailRuleActionValues into the execution order, where later rules overwrite
            // earlier ones.
            const string sql = @"
DECLARE @emailAccountId int = {0}

SELECT * 
FROM [dbo].[terpEmailRules] 
WHERE [EmailRule_EmailAccount_ID] = @emailAccountId 
ORDER BY [EmailRule_OrderBy]";

            return item.Portal.GetTable($"{String.Format(sql, emailAccountId)}").GetTableRows();
        }

        private TEmailRuleItem CreateEmailRuleItem()
        {
            // This variable is the new rule item, not the field of the same name. It shadows the
            // field inside this method.
            var item = new TEmailRuleItem();
            InitEmailRuleItem(item);

            return item;
        }

        private List<EmailRuleActionValue> GetEmailRuleActionValues(IEnumerable<ITableRow> emailRules, TEmailRuleItem item)
        {
            List<EmailRuleActionValue> res = new List<EmailRuleActionValue>();
            foreach(var emailRule in emailRules)
            {
                // A rule without a condition never matches, even though an empty filter could be
                // read as "always".
                var condition = emailRule["EmailRule_Condition"]?.ToString();
                if(condition.IsEmpty())
                {
                    continue;
                }

                if(!item.IsFilterMatched(condition))
                {
                    continue;
                }

                var actions = emailRule["EmailRule_Actions"]?.ToString();
                // The EmailRule_Actions column holds an XML list of action ids with their values
                // still in stored string form; CheckEmailRules converts them later.
                var actionValues = XmlSerializationExtensions.Deserialize<List<EmailRuleActionValue>>(actions);
                if(actionValues.IsEmpty())
                {
                    continue;
                }

                res.AddRange(actionValues);
            }

            return res;
        }

        #region Set actions

        private void SetTagsAction(DBScript script, object[] values)
        {
            // Each id is added as a relation to the current item. Existing tags are neither
            // checked nor removed, so rules that match repeatedly can add the same tag more than
            // once.
            var ids = values?.Cast<long>();
            if(ids.IsEmpty())
            {
                return;
            }

            foreach(var id in ids)
            {
                var tag = Email.CreateItem(Constants.Common.Objects.AdditionalRelation.Guid, false);
                tag.Properties[PropertyNameForIdentifierItemId].Value = item.ID;
                tag.Properties[PropertyNameForIdentifierRelatedItemId].Value = id;
                
                // The relation is only saved through the script, unlike the Email property
                // changes, which are written immediately.
                tag.SaveAndCloseToDBScript(script);
            }
        }

        private void SetSecurityAction(DBScript script, object[] values)
        {
            // A non-empty value is checked against the employee, team and project already on the
            // Email, including those set by earlier actions in this run. If the check fails, the
            // action is skipped without logging and the security stays unchanged.
            if(!values.IsEmpty())
            {
                var id = values.Cast<long>().First();
                var employee = Convert.ToInt64(Email.Properties[PropertyNameForEmployee].Value ?? 0L) != 0;
                var team = Convert.ToInt64(Email.Properties[PropertyNameForTeam].Value ?? 0L) != 0;
                var project = Convert.ToInt64(Email.Properties[PropertyNameForProject].Value ?? 0L) != 0;
                if(!AssignSecurityValidate(id, employee, team, project).IsEmpty())
                {
                    return;
                }
            }

            // Reached with a valid id, or with an empty array, which clears the security.
            SetEmailPropertyValue(values, PropertyNameForSecurity);
        }

        private void CreateAutoReplyEmail(DBScript script, object[] values)
        {
            // Stops reply loops with other systems that send auto replies.
            if(IsAutoRepliedMessage())
            {
                return;
            }

            var emailGenerationState = new EmailGenerationState();
            emailGenerationState.EmailTo.Add(Email.Properties[PropertyNameForEmailSender].ValueAsString);
            emailGenerationState.IsAutoGenerated = true;            

            var templateSelector = new TemplateSelector();
            // The stored value is the template selector id produced by ConvertToValues. The
            // template is then chosen for the generation state's language.
            templateSelector.Init((long)values[0]);
            var emailTemplate = (EmailTemplate)templateSelector.GetTemplate(emailGenerationState.LanguageId);            
            if(!IsEmailTemplateValid(emailTemplate))
            {
                return;
            }

            // Attachments are removed from the template and the reply is sent immediately. Both
            // changes apply to this template instance only.
            emailTemplate.Attachments.Clear();            
            emailTemplate.SendImmediately = true;         

            var emailGenerator = new GenerateEmail();
            // The reply activity is created into the same script as the other rule changes.
            emailGenerator.CreateActivity(emailGenerationState, emailTemplate, script);            
        }

        /// <summary>
        /// Each check that fails is logged with the template id and returns false, so the auto
        /// reply is skipped. The From address must belong to the receiving account's owner or to
        /// one of that owner's teams.
        /// </summary>
        private bool IsEmailTemplateValid(EmailTemplate emailTemplate)
        {
            if(emailTemplate.AssignedToPersonnel.ExactValue == 0)
            {
                trace.Error1($"The [Assign to] field is required for the auto reply template [{emailTemplate.Id}]", item.GUID);
                return false;
            }

            if(emailTemplate.From.IsEmpty())
            {
                trace.Error1($"The [From] field is required for the auto reply template [{emailTemplate.Id}]", item.GUID);
                return false;
            }

            if(!IsValidEmailSender(emailTemplate.From, this.emailAccountId))
            {
                trace.Error1($"Failed to process auto reply based on template. Because in the template, the [From] field contains an email address that user does not have permission. Template:[{emailTemplate.Id}]", item.GUID);
                return false;
            }

            return true;
        }

        private void SendAutoReplyEmailWithSubjectAndText(DBScript script, object[] values)
        {
            if(IsAutoRepliedMessage())
            {
                return;
            }

            // Declared outside the try so that the finally block closes the draft even if sending
            // throws.
            Email emailMessage = null;
            try
            {
                emailMessage = item.CreateTypedItem<Email>(Constants.Activities.Objects.Email.Guid, false);
                var selectEmailAccountSQL = $"SELECT EmailAccount_Email, EmailAccount_Item_ID, EmailAccount_Item_BOID FROM terpEmailAccounts WHERE EmailAccount_ID = {emailAccountId}";
                var table = item.Portal.GetTableNoCacheUpdate(selectEmailAccountSQL);
                // The reply is assigned to the incoming email's team when the mailbox belongs to a
                // team, and otherwise to the account's owner item. With no account row, this
                // lookup does not match the team id.
                if(table.GetValueAsInt64(0, "EmailAccount_Item_BOID") == Constants.Organization.Objects.Team.Id)
                {
                    emailMessage.Properties[PropertyNameForTeam].Value = Email.Properties[PropertyNameForTeam].Value;
                }
                else
                {
                    emailMessage.Properties[PropertyNameForEmployee].Value = table.GetValue(0, "EmailAccount_Item_ID"); ;

                }

                // The original sender receives the reply, which is sent from the receiving
                // account's own address.
                emailMessage.Properties[PropertyNameForEmailRecipient].Value = Email.Properties[PropertyNameForEmailSender].ValueAsString;
                emailMessage.Properties[PropertyNameForEmailSender].Value = table.GetValue(0, "EmailAccount_Email"); ;
                // This header is what IsAutoRepliedMessage looks for, so a system running these
                // rules will not answer this reply.
                emailMessage.MainHeaderAutoGenerated = "auto-generated";

                var emailMessageContent = (EmailMessageContent)values[0];
                emailMessage.Properties[PropertyNameForEmailSubject].Value = emailMessageContent.Subject;
                emailMessage.Properties[PropertyNameForEmailBody].Value = emailMessageContent.Body;
                // The email is sent directly instead of through the script, so it goes out even if
                // the script is never run.
                emailMessage.SendEmail();
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(emailMessage);
            }
        }

        private bool IsValidEmailSender(string emailAddress, long emailAccountId)
        {
            // Collects the addresses of accounts owned by the owner of the given account, plus
            // those of teams the owner is a member of.
            var addressesSQL = $@"
DECLARE @userId  INT
SET @userId = (SELECT EmailAccount_Item_ID FROM terpEmailAccounts WHERE EmailAccount_ID = {emailAccountId})
SELECT EmailAccount_Email FROM terpEmailAccounts WHERE EmailAccount_Item_ID=@userId OR EmailAccount_Item_ID IN (SELECT TeamMember_Team_ID FROM terpTeamsMembers WHERE TeamMember_Personnel_ID=@userId)";
            // The comparison ignores case, so a From address in different letter case still
            // passes.
            var emailAddresses = item.Portal.GetTable(addressesSQL).GetTableRows().Select(c => c.AsString("EmailAccount_Email")).ToHashSet(StringComparer.InvariantCultureIgnoreCase);
            return emailAddresses.Contains(emailAddress);
        }

        private bool IsAutoRepliedMessage()
        {
            var headers = Email.Properties["Activity_Headers"].ValueAsString.Split(new[] { "urn:schemas:" }, StringSplitOptions.RemoveEmptyEntries);
            if(EmailBase.GetHeaderField(headers, "mailheader:auto-submitted") == "auto-generated")
            {                
                return true;
            }

            return false;
        }

        #endregion

        #endregion
    }
}
