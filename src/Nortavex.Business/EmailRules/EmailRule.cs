/*
 * Backs one stored email rule as a business item. It turns the rule's name, condition and XML list
 * of actions into a RuleInfo, which a RuleControl edits, then checks that RuleInfo before saving
 * and writes it back to the item's properties. A new rule gets the next order number within its
 * email account. ChangeOrderToUp and ChangeOrderToDown swap order values with the neighbouring
 * rule and keep that neighbour open in changeOrderBusinessItem. OnSaveInternal then saves the
 * neighbour in the same database script and clears the field.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Infos;
using OblaTec.BusinessSuite;
using Nortavex.Controls.Rule;
using Nortavex.BW2Client.Extensions;
using Nortavex.Utils;

namespace Nortavex.Business.EmailRules
{
    /// <summary>
    /// Works together with an IEmailRuleService. The service supplies the known actions and their
    /// value converters, and it checks conditions and security assignment.
    /// </summary>
    public class EmailRule : BusinessSuiteBase, IEmailRule
    {
        #region Private fields

        /// <summary>
        /// Translation keys for the three section captions, resolved in OnLayout and passed to the
        /// RuleControl.
        /// </summary>
        private const string CaptionForCondition = "Condition";
        private const string CaptionForActions = "Actions";
        private const string CaptionForName = "Name";

        /// <summary>
        /// Translation key for the name shown when the stored EmailRule_Name is empty.
        /// </summary>
        private const string TextForNewName = "New email rule...";

        /// <summary>
        /// Translation keys that GetValidationError looks up and returns; OnBeforeSave throws the
        /// translated text to stop the save.
        /// </summary>
        private const string ErrorValidationRequiredForName = "Name is required!!!";
        private const string ErrorValidationRequiredForCondition = "EmailRuleConditionIsRequired";
        private const string ErrorValidationInvalidForCondition = "EmailRuleConditionIsInvalid!";
        private const string ErrorValidationRequiredForActions = "EmailRuleActionIsRequired";
        private const string ErrorValidationAutoReplyActions = "MultipleAutoReplayWays";
        private const string ErrorValidationInvalidSubject = "SubjectFieldRequiredError";
        private const string ErrorValidationAutoReplyFromTemplate = "TempalteIsEmptyError";
        private const string ErrorValidationRequiredForAssignSecurityValue = "EmailRuleEmptySecurity";

        /// <summary>
        /// Returns the highest order value among the account's rules. MAX over no rows still yields
        /// one row with NULL, which the caller turns into 0, so the first rule gets 1. If the
        /// maximum is 4, the new rule gets 5.
        /// </summary>
        private const string SQLExistsEmailRulesByEmailAccount =
@"DECLARE @emailAccountId INT = {0};

SELECT [EmailRule_OrderBy] = MAX([EmailRule_OrderBy]) 
FROM [dbo].[terpEmailRules]
WHERE [EmailRule_EmailAccount_ID] = @emailAccountId";

        /// <summary>
        /// Finds the rule just above the current one in the same account: the highest order below
        /// {1}. With orders 1, 3 and 7 and a current order of 7, it returns the id of the rule at
        /// 3.
        /// </summary>
        private const string SQLGetPrevEmailRuleId =
@"DECLARE @emailAccountId INT = {0};
DECLARE @currentOrderBy INT = {1}

SELECT TOP 1 [EmailRule_ID]
FROM [dbo].[terpEmailRules]
WHERE [EmailRule_EmailAccount_ID] = @emailAccountId AND [EmailRule_OrderBy] < @currentOrderBy
ORDER BY [EmailRule_OrderBy] DESC";

        /// <summary>
        /// Mirror of the previous query: the lowest order above {1}, so the rule just below the
        /// current one.
        /// </summary>
        private const string SQLGetNextEmailRuleId =
@"DECLARE @emailAccountId INT = {0};
DECLARE @currentOrderBy INT = {1}

SELECT TOP 1 [EmailRule_ID]
FROM [dbo].[terpEmailRules]
WHERE [EmailRule_EmailAccount_ID] = @emailAccountId AND [EmailRule_OrderBy] > @currentOrderBy
ORDER BY [EmailRule_OrderBy]";


        /// <summary>
        /// Created in OnLayout. It stays null if layout never ran, so OnBeforeSave calls it with ?.
        /// </summary>
        private RuleControl control;
        /// <summary>
        /// Resolved in OnCreate. Validation, the action lists and the project lookup all depend on
        /// it.
        /// </summary>
        private IEmailRuleService emailRuleService;
        /// <summary>
        /// Neighbour rule opened by a ChangeOrder method. While it is non-null, a swap is pending
        /// and no further swap is allowed. OnSaveInternal saves it and resets it to null.
        /// </summary>
        private BusinessItem changeOrderBusinessItem;

        #endregion

        #region Properties

        /// <summary>
        /// Built by InitEmailRule from the stored properties. The control edits it, and
        /// OnBeforeSave reads it back into the properties.
        /// </summary>
        internal RuleInfo EmailRuleInfo { get; private set; }

        #endregion

        #region Public methods

        /// <summary>
        /// Swaps order values with the previous rule of the same account. Example: current order 7,
        /// previous rule at 3, so this rule becomes 3 and the neighbour 7. The change lives only in
        /// memory until this item is saved. If no previous rule exists, nothing changes.
        /// </summary>
        public void ChangeOrderToUp()
        {
            // A second swap before saving would open another neighbour and lose the first one, so
            // it is refused.
            if (changeOrderBusinessItem != null)
            {
                throw new InvalidOperationException("This method can be to use after saving!");
            }

            var orderBy = Convert.ToInt32(Properties["EmailRule_OrderBy"].Value);

            // The account id and current order are formatted into the SQL text. A missing row or a
            // NULL id both give 0.
            var prevEmailRuleId = Portal.GetTable(String.Format(SQLGetPrevEmailRuleId, Convert.ToInt64(Properties["EmailRule_EmailAccount_ID"].ManagedValue), orderBy))
                .GetTableRows()
                .Select(r => Convert.ToInt32(r["EmailRule_ID"] ?? 0))
                .FirstOrDefault();

            // Already first in its account, so there is nothing to swap with.
            if (prevEmailRuleId == 0)
            {
                return;
            }

            // The neighbour is kept open so its new order can be saved together with this item.
            changeOrderBusinessItem = OpenItem(prevEmailRuleId);

            Properties["EmailRule_OrderBy"].Value = changeOrderBusinessItem.Properties["EmailRule_OrderBy"].Value;
            changeOrderBusinessItem.Properties["EmailRule_OrderBy"].Value = orderBy;
        }

        /// <summary>
        /// Same as ChangeOrderToUp but with the next rule, so the rule moves down one place.
        /// </summary>
        public void ChangeOrderToDown()
        {
            if (changeOrderBusinessItem != null)
            {
                throw new InvalidOperationException("This method can be to use after saving!");
            }

            var orderBy = Convert.ToInt32(Properties["EmailRule_OrderBy"].Value);

            var nextEmailRuleId = Portal.GetTable(String.Format(SQLGetNextEmailRuleId, Convert.ToInt64(Properties["EmailRule_EmailAccount_ID"].ManagedValue), orderBy))
                .GetTableRows()
                .Select(r => Convert.ToInt32(r["EmailRule_ID"] ?? 0))
                .FirstOrDefault();

            // Already last in its account.
            if (nextEmailRuleId == 0)
            {
                return;
            }

            changeOrderBusinessItem = OpenItem(nextEmailRuleId);

            Properties["EmailRule_OrderBy"].Value = changeOrderBusinessItem.Properties["EmailRule_OrderBy"].Value;
            changeOrderBusinessItem.Properties["EmailRule_OrderBy"].Value = orderBy;
        }

        #endregion

        #region Initialization

        /// <summary>
        /// Rebuilds EmailRuleInfo from the stored properties, replacing any earlier one. The
        /// control's loader runs it on a thread-pool task. OnBeforeSave also runs it when nothing
        /// has loaded yet.
        /// </summary>
        internal void InitEmailRule()
        {
            // Null-conditional access leaves the condition null when the property is missing or
            // empty.
            var condition = Properties["EmailRule_Condition"]?.ManagedValue?.ToString();

            EmailRuleInfo = new RuleInfo
            {
                Name = GetEmailRuleName(),
                Condition = new RuleConditionInfo
                {
                    Value = condition,
                    Criterias = GetEmailRuleFilterCriterias()
                },
                Actions = GetActionItems()
                    .ToList()
            };
        }

        #endregion


        #region Overrides

        /// <summary>
        /// Places the rule editor into the first AnyWindowsControl of the host and throws if there
        /// is none. Each time the control calls its loader, InitEmailRule runs on a thread-pool
        /// task and returns the fresh RuleInfo.
        /// </summary>
        protected override void OnLayout()
        {
            base.OnLayout();

            var parent = this.Host.GetControls()
                .OfType<AnyWindowsControl>()
                .FirstOrDefault();

            if (parent == null)
            {
                throw new ArgumentNullException(nameof(parent));
            }

            control = new RuleControl();
            control.Dock = System.Windows.Forms.DockStyle.Fill;

            control.Init(
                parent.Skin,
                parent.Container.Backcolor,
                Portal.Translation.GetTranslationText(CaptionForName),
                Portal.Translation.GetTranslationText(CaptionForCondition),
                Portal.Translation.GetTranslationText(CaptionForActions),
                () => Task.Run(() => { InitEmailRule(); return EmailRuleInfo; })
            );

            // Hands the new control to the host window so it fills the host area.
            parent.SetControl(control);
        }

        /// <summary>
        /// The container returns a factory, not a service, so each item calls it to get its own
        /// instance. That instance is then initialised with this item.
        /// </summary>
        protected override void OnCreate()
        {
            base.OnCreate();

            emailRuleService = ContainerFactory.GetItem<Func<IEmailRuleService>>()();
            emailRuleService.Init(this);
        }

        /// <summary>
        /// Runs only if the base did not cancel. Order: end editing, make sure a RuleInfo exists,
        /// validate, assign an order number to new rules, then copy name, condition and actions
        /// into the properties.
        /// </summary>
        protected override void OnBeforeSave(ref bool Cancel)
        {
            base.OnBeforeSave(ref Cancel);

            if (Cancel)
            {
                return;
            }

            // Ends any open edit in the control before its RuleInfo is read.
            control?.CloseEdit();

            // Without a layout no RuleInfo was ever built, so validation runs on the stored values
            // instead.
            if (EmailRuleInfo == null)
            {
                InitEmailRule();
            }

            var validationError = GetValidationError();
            if (!validationError.IsEmpty())
            {
                // Throwing stops the save and carries the translated message.
                throw new BW2CancelledException(validationError);
            }

            var id = Convert.ToInt64(Properties["EmailRule_ID"].ManagedValue ?? 0L);
            // An id of 0 marks an unsaved rule. Only new rules get an order number; existing ones
            // keep theirs or the value set by a swap.
            if (id == 0)
            {
                var orderBy = Portal.GetTable(String.Format(SQLExistsEmailRulesByEmailAccount, Convert.ToInt64(Properties["EmailRule_EmailAccount_ID"].ManagedValue)))
                    .GetTableRows()
                    .Select(r => Convert.ToInt32(r["EmailRule_OrderBy"] ?? 0))
                    .FirstOrDefault();

                Properties["EmailRule_OrderBy"].ManagedValue = orderBy + 1;
            }

            Properties["EmailRule_Name"].ManagedValue = EmailRuleInfo.Name;
            Properties["EmailRule_Condition"].ManagedValue = EmailRuleInfo.Condition.Value;
            // Only active actions are written, as an XML list. When the rule is reloaded, any
            // action not in the list comes back inactive.
            Properties["EmailRule_Actions"].ManagedValue = XmlSerializationExtensions.Serialize(GetEmailRuleActionValues(), false);
        }

        /// <summary>
        /// After the base has written this item, the pending neighbour from a swap is saved into
        /// the same DBScript, so both order changes are stored together.
        /// </summary>
        protected override void OnSaveInternal(OblaTec.BW2Browser.Database.DBScript dbs, System.Collections.Hashtable propertyResolver)
        {
            base.OnSaveInternal(dbs, propertyResolver);

            if (changeOrderBusinessItem == null)
            {
                return;
            }

            changeOrderBusinessItem.SaveAndCloseToDBScript(dbs, false);
            // Clearing the field allows ChangeOrderToUp or ChangeOrderToDown to be called again.
            changeOrderBusinessItem = null;
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Runs checks in a fixed order and returns the translated message of the first one that
        /// fails. A null result means no error. When an active security assignment is present, its
        /// result comes from the service and ends the checks.
        /// </summary>
        protected virtual string GetValidationError()
        {
            if (EmailRuleInfo.Name.IsEmpty())
            {
                return Portal.Translation.GetTranslationText(ErrorValidationRequiredForName);
            }

            if (EmailRuleInfo.Condition.Value.IsEmpty())
            {
                return Portal.Translation.GetTranslationText(ErrorValidationRequiredForCondition);
            }

            // An empty condition is caught above, so the service only sees non-empty text.
            if (!emailRuleService.IsConditionValid(EmailRuleInfo.Condition.Value))
            {
                return Portal.Translation.GetTranslationText(ErrorValidationInvalidForCondition);
            }

            // At least one action must be active.
            if (!EmailRuleInfo.Actions.Any(i => i.IsActive))
            {
                return Portal.Translation.GetTranslationText(ErrorValidationRequiredForActions);
            }

            if (IsActiveMultipleAutoReplyWays())
            {
                return Portal.Translation.GetTranslationText(ErrorValidationAutoReplyActions);
            }

            if (AutoReplyWithSubjectAnTextActionActiveAndSubjectIsNull())
            {
                return Portal.Translation.GetTranslationText(ErrorValidationInvalidSubject);
            }

            if (AutoReplyWithTemplateActiveAndValueIsNull())
            {
                return Portal.Translation.GetTranslationText(ErrorValidationAutoReplyFromTemplate);
            }

            // The security value must be checked together with the other assignments made by the
            // same rule.
            var assignSecurityAction = EmailRuleInfo.Actions
                .FirstOrDefault(i => i.IsActive && i.Id == EmailRuleConstants.Action.AssignSecurity.Id);
            if (assignSecurityAction != null)
            {
                if (assignSecurityAction.Values.IsEmpty())
                {
                    return Portal.Translation.GetTranslationText(ErrorValidationRequiredForAssignSecurityValue);
                }

                // The first value is taken as the security card id.
                var securityCardId = assignSecurityAction.Values.Cast<long>().First();

                var assignEmployeeAction = EmailRuleInfo.Actions
                                                        .FirstOrDefault(i => i.IsActive && i.Id == EmailRuleConstants.Action.AssignEmployee.Id);
                var assignTeamAction = EmailRuleInfo.Actions
                                                        .FirstOrDefault(i => i.IsActive && i.Id == EmailRuleConstants.Action.AssignTeam.Id);
                var assignProjectAction = EmailRuleInfo.Actions
                                                        .FirstOrDefault(i => i.IsActive && i.Id == EmailRuleConstants.Action.AssignProject.Id);

                // Each flag is true when the matching action is active and has a non-null value
                // list. A missing or inactive action gives false.
                return emailRuleService.AssignSecurityValidate(securityCardId,
                                                               assignEmployeeAction?.Values?.Cast<long>().FirstOrDefault() != null,
                                                               assignTeamAction?.Values?.Cast<long>().FirstOrDefault() != null,
                                                               assignProjectAction?.Values?.Cast<long>().FirstOrDefault() != null);
            }

            return null;
        }

        /// <summary>
        /// True when the template reply and the text-and-subject reply are both active, since only
        /// one reply way is allowed.
        /// </summary>
        private bool IsActiveMultipleAutoReplyWays()
        {
            return EmailRuleInfo.Actions.FirstOrDefault(c => c.Id == EmailRuleConstants.Action.AutoReplyFromTemplate.Id).IsActive &&
                   EmailRuleInfo.Actions.FirstOrDefault(c => c.Id == EmailRuleConstants.Action.AutoReplyWithTextAndSubject.Id).IsActive;
        }

        /// <summary>
        /// The first value of the text-and-subject reply is cast to EmailMessageContent. An active
        /// reply needs at least one value and a non-empty subject.
        /// </summary>
        private bool AutoReplyWithSubjectAnTextActionActiveAndSubjectIsNull()
        {
            var info = EmailRuleInfo.Actions.FirstOrDefault(c => c.Id == EmailRuleConstants.Action.AutoReplyWithTextAndSubject.Id);

            return info.IsActive && (info.Values == null || info.Values.IsEmpty() || string.IsNullOrEmpty(((Business.Common.EmailMessageContent)info.Values[0]).Subject));

        }

        /// <summary>
        /// An active template reply must have a value list.
        /// </summary>
        private bool AutoReplyWithTemplateActiveAndValueIsNull()
        {
            var info = EmailRuleInfo.Actions.FirstOrDefault(c => c.Id == EmailRuleConstants.Action.AutoReplyFromTemplate.Id);
            return info.IsActive && info.Values == null;
        }

        /// <summary>
        /// Pairs each action the service knows with the active RuleInfo entries of the same id.
        /// Each value list is turned into a string with that action's converter. The result follows
        /// the service's action order.
        /// </summary>
        private List<EmailRuleActionValue> GetEmailRuleActionValues()
        {
            // GetCurrentProjectId is passed as a delegate, so the service gets the project only
            // when it calls it.
            return emailRuleService
                .GetActions(GetCurrentProjectId)
                .SelectMany(
                    action => EmailRuleInfo.Actions
                        .Where(i => i.Id == action.Key && i.IsActive),
                    (action, item) =>
                        new EmailRuleActionValue
                        {
                            ActionId = item.Id,
                            Value = action.Value.ConvertToStringFunc(item.Values)
                        })
                .ToList();
        }

        /// <summary>
        /// Falls back to the translated placeholder when the stored name is null or empty.
        /// </summary>
        private string GetEmailRuleName()
        {
            var name = Properties["EmailRule_Name"]?.ManagedValue?.ToString();

            if (name.IsEmpty())
            {
                name = Portal.Translation.GetTranslationText(TextForNewName);
            }

            return name;
        }

        /// <summary>
        /// Left join of the service's actions with the stored action values. Each stored entry
        /// yields an active RuleActionInfo; an action with no stored entry yields one inactive
        /// entry built from a null value. Example: the service knows A and B and the XML holds only
        /// A, so A is active with its values and B is inactive. The result is lazy; InitEmailRule
        /// materialises it.
        /// </summary>
        private IEnumerable<RuleActionInfo> GetActionItems()
        {
            var actionsValue = Properties["EmailRule_Actions"]?.ManagedValue?.ToString();
            // Missing or unreadable XML is treated as an empty list, so every action starts
            // inactive.
            var values = XmlSerializationExtensions.Deserialize<List<EmailRuleActionValue>>(actionsValue) ?? new List<EmailRuleActionValue>();

            return emailRuleService
                .GetActions(GetCurrentProjectId)
                .SelectMany(
                    action => values
                        .Where(i => i.ActionId == action.Key)
                        .DefaultIfEmpty(),
                    (action, value) =>
                        new RuleActionInfo(action.Value.GetValuesFunc, action.Value.GetDisplayTextFunc)
                        {
                            Id = action.Key,
                            Name = Portal.Translation.GetTranslationText(action.Value.Name),
                            IsActive = value != null,
                            Values = action.Value.ConvertToValuesFunc(value?.Value)
                        });
        }

        /// <summary>
        /// Lists the fields a condition may test, with translated captions. Priority and language
        /// offer fixed lists of five dimension values each. Status, area and discount group offer
        /// the active dimension values, and the four personnel fields open a browse limited to
        /// active employees. Subclasses may replace the list.
        /// </summary>
        protected virtual ICollection<RuleFilterCriteriaInfo> GetEmailRuleFilterCriterias()
        {
            // Used as a prefix in the captions of all account-related criteria.
            var emailAccountCaption = Portal.Translation.GetTranslationText("BusinessObject_ac83260e-4585-4df0-bc37-8c90649a4e27");

            return new List<RuleFilterCriteriaInfo>
            {
                new RuleFilterCriteriaInfo
                {
                    Caption = Portal.Translation.GetTranslationText("Subject"),
                    Name = "Subject"
                },
                new RuleFilterCriteriaInfo
                {
                    Caption = Portal.Translation.GetTranslationText("Runtime_Cc"),
                    Name = "Cc"
                },
                new RuleFilterCriteriaInfo
                {
                    Caption = Portal.Translation.GetTranslationText("Sender"),
                    Name = "Sender"
                },
                new RuleFilterCriteriaInfo
                {
                    Caption = Portal.Translation.GetTranslationText("Priority"),
                    Name = "Priority",
                    AvailableValues = new AvailableDictionaryValues
                    {
                        Items = new List<long>
                        {
                            Constants.Common.Dimensions.PriorityVeryLow.Id,
                            Constants.Common.Dimensions.PriorityLow.Id,
                            Constants.Common.Dimensions.PriorityNormal.Id,
                            Constants.Common.Dimensions.PriorityHigh.Id,
                            Constants.Common.Dimensions.PriorityVeryHigh.Id
                        }.Select(i => new AvailableValueInfo
                        {
                            Id = i,
                            Text = Portal.Cache.GetItemTextMedium(i)
                        }).ToList()
                    }
                },
                new RuleFilterCriteriaInfo
                {
                    Caption = Portal.Translation.GetTranslationText("Body"),
                    Name = "Body"
                },
                new RuleFilterCriteriaInfo
                {
                    Caption = emailAccountCaption + ": " + Portal.Translation.GetTranslationText("Account_Sales_Status_Dimension_ID"),
                    Name = "AccountCustomerStatus",
                    AvailableValues = new AvailableDictionaryValues
                    {
                        Items = GetDimensionValues(Constants.Accounts.Objects.CustomerStatus.Id)
                    }
                },
                new RuleFilterCriteriaInfo
                {
                    Caption = emailAccountCaption + ": " + Portal.Translation.GetTranslationText("Account_Purchase_Status_Dimension_ID"),
                    Name = "AccountSupplierStatus",
                    AvailableValues = new AvailableDictionaryValues
                    {
                        Items = GetDimensionValues(Constants.Accounts.Objects.SupplierStatus.Id)
                    }
                },
                new RuleFilterCriteriaInfo
                {
                    Caption = emailAccountCaption + ": " + Portal.Translation.GetTranslationText("*_Language_Dimension_ID"),
                    Name = "AccountLanguage",
                    AvailableValues = new AvailableDictionaryValues
                    {
                        Items = new List<long>
                        {
                            Constants.Common.Dimensions.LanguageGerman.Id,       // German
                            Constants.Common.Dimensions.LanguageEnglish.Id,      // English
                            Constants.Common.Dimensions.LanguageFrench.Id,       // French
                            Constants.Common.Dimensions.LanguageItalian.Id,      // Italian
                            Constants.Common.Dimensions.LanguageSpanish.Id      // Spanish
                        }.Select(i => new AvailableValueInfo
                        {
                            Id = i,
                            Text = Portal.Cache.GetItemTextMedium(i)
                        }).ToList()
                    }
                },
                new RuleFilterCriteriaInfo
                {
                    Caption = emailAccountCaption + ": " + Portal.Translation.GetTranslationText("Account_Territory_Dimension_ID"),
                    Name = "AccountArea",
                    AvailableValues = new AvailableDictionaryValues
                    {
                        Items = GetDimensionValues(Constants.Accounts.Objects.Area.Id)
                    }
                },
                new RuleFilterCriteriaInfo
                {
                    Caption = emailAccountCaption + ": " + Portal.Translation.GetTranslationText("Account_Sales_Personnel_ID"),
                    Name = "AccountSalesResponsible",
                    AvailableValues = new AvailableBrowseValues
                    {
                        GetDisplayTextFunc = id => Portal.Cache.GetItemTextMedium(id),
                        GetValueFunc = id => Browse(Constants.Organization.Groups.Employees.Guid, id, "(Personnel_Active = 1)", string.Empty)
                    }
                },
                new RuleFilterCriteriaInfo
                {
                    Caption = emailAccountCaption + ": " + Portal.Translation.GetTranslationText("Account_Support_Personnel_ID"),
                    Name = "AccountServiceResponsible",
                    AvailableValues = new AvailableBrowseValues
                    {
                        GetDisplayTextFunc = id => Portal.Cache.GetItemTextMedium(id),
                        GetValueFunc = id => Browse(Constants.Organization.Groups.Employees.Guid, id, "(Personnel_Active = 1)", string.Empty)
                    }
                },
                new RuleFilterCriteriaInfo
                {
                    Caption = emailAccountCaption + ": " + Portal.Translation.GetTranslationText("*_Purchase_Personnel_ID"),
                    Name = "AccountPurchaseResponsible",
                    AvailableValues = new AvailableBrowseValues
                    {
                        GetDisplayTextFunc = id => Portal.Cache.GetItemTextMedium(id),
                        GetValueFunc = id => Browse(Constants.Organization.Groups.Employees.Guid, id, "(Personnel_Active = 1)", string.Empty)
                    }
                },
                new RuleFilterCriteriaInfo
                {
                    Caption = emailAccountCaption + ": " + Portal.Translation.GetTranslationText("Account_Purchase_Support_Personnel_ID"),
                    Name = "AccountPurchaseServiceResponsible",
                    AvailableValues = new AvailableBrowseValues
                    {
                        GetDisplayTextFunc = id => Portal.Cache.GetItemTextMedium(id),
                        GetValueFunc = id => Browse(Constants.Organization.Groups.Employees.Guid, id, "(Personnel_Active = 1)", string.Empty)
                    }
                },
                new RuleFilterCriteriaInfo
                {
                    Caption = emailAccountCaption + ": " + Portal.Translation.GetTranslationText("Account_Sales_DiscountGroup_Dimension_ID"),
                    Name = "AccountDiscountGroup",
                    AvailableValues = new AvailableDictionaryValues
                    {
                        Items = GetDimensionValues(Constants.Accounts.Objects.DiscountGroup.Id)
                    }
                }
            };
        }

        /// <summary>
        /// Project id of the active AssignProject action. It is 0 when that action is inactive,
        /// missing or has no values.
        /// </summary>
        private long GetCurrentProjectId()
        {
            return EmailRuleInfo.Actions
                .Where(i => i.Id == EmailRuleConstants.Action.AssignProject.Id && i.IsActive)
                .Select(i => i.Values.IsEmpty() ? 0L : i.Values.Cast<long>().First())
                .FirstOrDefault();
        }

        /// <summary>
        /// Browse of OblaTec.BW2Browser whose dialog result (a ByRef that C# cannot leave out) is not needed.
        /// </summary>
        private long Browse(string objectGuid, long inValue, string filter, string validationRuleTable)
        {
            // The button result is only needed because the base Browse takes it by reference; its
            // value afterwards is ignored.
            var buttonResult = OblaTec.BW2Browser.Forms.MessageBoxButton.OK;
            return Browse(objectGuid, inValue, filter, validationRuleTable, ref buttonResult);
        }

        /// <summary>
        /// Turns the active dimension ids of a business object into id and medium-text pairs from
        /// the cache, for use as dropdown values.
        /// </summary>
        private ICollection<AvailableValueInfo> GetDimensionValues(long boId)
        {
            return BusinessItem.DimensionDataProvider.GetActiveDimensionIds(boId)
                .Select(r => new AvailableValueInfo
                {
                    Id = r,
                    Text = this.Portal.Cache.GetItemTextMedium(r)
                })
                .ToList();
        }

        #endregion
    }
}
