/*
 * A WinForms user control that edits a rule made of a name, a filter condition and a list of
 * actions. Init sets captions and colors, disables the control and waits for its window handle
 * before awaiting the caller's data task. It then binds the result: the name through data binding,
 * the criteria as unbound filter columns, and the actions as grid rows. Edits are written back
 * into that same RuleInfo object: the filter string goes into Condition.Value on every change, and
 * action values are replaced through each action's own callback.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using DevExpress.Data.Filtering;
using DevExpress.Data.Filtering.Helpers;
using DevExpress.Utils;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Filtering;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Grid;
using DevExpress.XtraLayout;
using Nortavex.Controls.Style;
using Nortavex.Utils;

namespace Nortavex.Controls.Rule
{
    public partial class RuleControl : UserControl
    {
        /// <summary>
        /// Configured only when ApplyStyle receives a non-null skin.
        /// </summary>
        private readonly GridStyleManager gridStyleManager = new GridStyleManager();

        public RuleControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Call this before the handle exists. Loading runs from HandleCreated, so if the handle is
        /// already created, nothing binds until it is created again.
        /// </summary>
        public void Init(OblaTec.BW2Browser.Skin.ISkin skin, Color backColor, string captionForName, string captionForCondition, string captionForActions, Func<Task<RuleInfo>> getDataTaskFunc)
        {
            InitNameControl(captionForName);
            InitConditionControl(captionForCondition);
            InitActionsControl(captionForActions);
            ApplyStyle(skin, backColor);

            // The control stays disabled until the awaited data is bound, so nothing can be edited
            // against empty controls.
            Enabled = false;
            EventHandler onHandleCreated = null;
            onHandleCreated = async (s, e) =>
            {
                // Unsubscribing first makes loading run once. A recreated handle would otherwise
                // add a second name binding, duplicate filter columns and stack more handlers.
                HandleCreated -= onHandleCreated;
                // The handler is async void, so an exception from the data task never reaches
                // Init's caller.
                var taskResult = await getDataTaskFunc();
                SetBindingForName(taskResult);
                SetBindingForCondition(taskResult.Condition);
                SetBindingForActions(taskResult.Actions);
                Enabled = true;
            };
            HandleCreated += onHandleCreated;
        }

        /// <summary>
        /// Commits the value still open in the grid editor, such as a toggled check box, into its
        /// RuleActionInfo. Call it before reading the actions.
        /// </summary>
        public void CloseEdit()
        {
            gvActions.CloseEditor();
        }

        /// <summary>
        /// Collections that IsEmpty reports as empty also raise ArgumentNullException, named after
        /// the property.
        /// </summary>
        private void CheckInfo(RuleInfo info)
        {
            if (info == null)
            {
                throw new ArgumentNullException(nameof(info));
            }

            if (info.Name == null)
            {
                throw new ArgumentNullException(nameof(RuleInfo.Name));
            }

            if (info.Condition == null)
            {
                throw new ArgumentNullException(nameof(RuleInfo.Condition));
            }

            if (info.Condition.Criterias.IsEmpty())
            {
                throw new ArgumentNullException(nameof(RuleConditionInfo.Criterias));
            }

            if (info.Actions.IsEmpty())
            {
                throw new ArgumentNullException(nameof(RuleInfo.Actions));
            }
        }

        #region Name

        private void InitNameControl(string caption)
        {
            lciName.Text = caption;
        }

        private void SetBindingForName(RuleInfo info)
        {
            // OnPropertyChanged writes each keystroke into RuleInfo.Name at once, instead of
            // waiting for validation.
            var controlBinding = new Binding(nameof(TextEdit.EditValue), info, nameof(RuleInfo.Name)) { DataSourceUpdateMode = DataSourceUpdateMode.OnPropertyChanged };
            teName.DataBindings.Add(controlBinding);
        }

        #endregion

        #region Condition

        private void InitConditionControl(string caption)
        {
            lcgCondition.Text = caption;
        }

        /// <summary>
        /// Chooses an editor for each criterion: free text when AvailableValues is null, a lookup
        /// over fixed items for dictionary values, and otherwise a lookup driven by the browse
        /// callbacks.
        /// </summary>
        private void SetBindingForCondition(RuleConditionInfo info)
        {
            foreach (var criteria in info.Criterias)
            {
                RepositoryItem repositoryItem = null;

                if (criteria.AvailableValues == null)
                {
                    repositoryItem = new RepositoryItemTextEdit();
                }
                else
                {
                    var availableValueRepositoryItem = new RepositoryItemLookUpEdit
                    {
                        ValueMember = nameof(AvailableValueInfo.Id),
                        DisplayMember = nameof(AvailableValueInfo.Text)
                    };
                    availableValueRepositoryItem.Columns.Add(new LookUpColumnInfo(nameof(AvailableValueInfo.Text)));
                    availableValueRepositoryItem.ShowHeader = false;
                    availableValueRepositoryItem.TextEditStyle = TextEditStyles.HideTextEditor;

                    if (criteria.AvailableValues is AvailableDictionaryValues availableDictionaryValues)
                    {
                        availableValueRepositoryItem.DataSource = availableDictionaryValues.Items;
                    }
                    else
                    {
                        // The browse lookup's list stays empty. Its text therefore comes only from
                        // CustomDisplayText, and its value only from the button handler.
                        var availableBrowseValues = criteria.AvailableValues as AvailableBrowseValues;
                        availableValueRepositoryItem.DataSource = new List<AvailableValueInfo>();
                        availableValueRepositoryItem.CustomDisplayText += (s, e) =>
                        {
                            if (e.Value == null)
                            {
                                return;
                            }

                            // A value of 0 keeps the default text. For example, a value of "42"
                            // converts to 42 and is shown as GetDisplayTextFunc(42).
                            var availableBrowseValue = Convert.ToInt64(e.Value);

                            if (availableBrowseValue == default(long))
                            {
                                return;
                            }

                            e.DisplayText = availableBrowseValues.GetDisplayTextFunc(availableBrowseValue);
                        };

                        // The default buttons are replaced by one Close-kind button. Clicking it
                        // passes the current id to GetValueFunc, which gets 0 when the value is
                        // null, and stores the id that comes back.
                        availableValueRepositoryItem.Buttons.Clear();
                        availableValueRepositoryItem.Buttons.Add(new EditorButton { Kind = ButtonPredefines.Close });
                        availableValueRepositoryItem.ButtonClick += (s, e) =>
                        {
                            var edit = s as ButtonEdit;
                            var value = Convert.ToInt64(edit.EditValue);

                            edit.EditValue = availableBrowseValues.GetValueFunc(value);
                        };
                    }

                    repositoryItem = availableValueRepositoryItem;
                }

                // Every column is declared as a string with string clause operators, whichever
                // editor it uses.
                var filterColumn = new UnboundFilterColumn(criteria.Caption, criteria.Name, typeof(string), repositoryItem, FilterColumnClauseClass.String);
                fcCondition.FilterColumns.Add(filterColumn);
            }

            // The saved filter is loaded before FilterChanged is subscribed, so this assignment is
            // not written back. Every later change copies the filter string into info.Value.
            fcCondition.FilterString = info.Value;
            fcCondition.FilterChanged += (s, e) =>
            {
                info.Value = fcCondition.FilterString;
            };
        }

        #endregion

        #region Actions

        private void InitActionsControl(string caption)
        {
            lcgActions.Text = caption;
        }

        /// <summary>
        /// The grid shows the caller's list itself, so check box edits change those RuleActionInfo
        /// objects directly.
        /// </summary>
        private void SetBindingForActions(List<RuleActionInfo> actions)
        {
            gcActions.DataSource = actions;
            ribeActionValue.ButtonClick += (s, e) =>
            {
                // The handler is shared by every row through one repository item, so it acts on
                // the focused row.
                var info = gvActions.GetRow(gvActions.FocusedRowHandle) as RuleActionInfo;
                if (info == null)
                {
                    return;
                }

                // Values can be picked only for active actions, because deactivating an action
                // clears them.
                if (!info.IsActive)
                {
                    return;
                }

                // The callback receives the current values, or null, and returns the replacement.
                // The editor is then refreshed because the column shows the computed DisplayText.
                info.Values = info.GetValuesFunc(info.Values);
                var edit = s as ButtonEdit;
                edit.EditValue = info.DisplayText;
            };
        }

        #endregion

        private void ApplyStyle(OblaTec.BW2Browser.Skin.ISkin skin, Color backColor)
        {
            BackColor = backColor;
            layoutControl.BackColor = backColor;
            // Blending the group borders into backColor hides them against the background.
            lcgCondition.AllowBorderColorBlending = true;
            lcgCondition.AppearanceGroup.BorderColor = backColor;
            lcgActions.AllowBorderColorBlending = true;
            lcgActions.AppearanceGroup.BorderColor = backColor;

            // Without a skin, only the background colors are applied and the grid keeps its
            // default style.
            if (skin == null)
            {
                return;
            }

            layoutControl.Appearance.Control.BackColor = skin.ControlSkin.InputNormalPenColor;
            layoutControl.Appearance.ControlFocused.BackColor = skin.ControlSkin.InputBackColor;

            gridStyleManager.Init(skin, backColor);
            gridStyleManager.ApplyStyle(gvActions);
        }
    }

    /// <summary>
    /// A mutable model shared with RuleControl and edited in place while the control is open.
    /// </summary>
    public class RuleInfo
    {
        public string Name { get; set; }

        public RuleConditionInfo Condition { get; set; }

        public List<RuleActionInfo> Actions { get; set; }
    }

    public class RuleConditionInfo
    {
        public ICollection<RuleFilterCriteriaInfo> Criterias { get; set; }

        public string Value { get; set; }
    }

    public class RuleFilterCriteriaInfo
    {
        public string Caption { get; set; }

        public string Name { get; set; }

        public AvailableBaseValues AvailableValues { get; set; }
    }

    public class AvailableValueInfo
    {
        public long Id { get; set; }

        public string Text { get; set; }
    }

    public abstract class AvailableBaseValues { }

    public class AvailableDictionaryValues : AvailableBaseValues
    {
        public ICollection<AvailableValueInfo> Items { get; set; }
    }

    public class AvailableBrowseValues : AvailableBaseValues
    {
        public Func<long, string> GetDisplayTextFunc { get; set; }

        public Func<long, long> GetValueFunc { get; set; }
    }

    /// <summary>
    /// An action that can be toggled. Its values come from GetValuesFunc and are shown through
    /// DisplayText.
    /// </summary>
    public class RuleActionInfo
    {
        private bool isActive;
        private readonly Func<object[], string> getDisplayTextFunc;

        public RuleActionInfo(Func<object[], object[]> getValuesFunc, Func<object[], string> getDisplayTextFunc = null)
        {
            GetValuesFunc = getValuesFunc;
            this.getDisplayTextFunc = getDisplayTextFunc;
        }

        public Guid Id { get; set; }

        public bool IsActive
        {
            get { return isActive; }
            set
            {
                // Setting the same value again does nothing, so existing Values survive.
                if (isActive == value)
                {
                    return;
                }

                isActive = value;

                // Deactivating discards Values. Turning the action on again does not restore them.
                if (!isActive)
                {
                    Values = null;
                }
            }
        }

        public string Name { get; set; }

        public object[] Values { get; set; }

        /// <summary>
        /// A custom formatter takes priority and also receives null. Otherwise, Values {1, "a"}
        /// gives "1, a", and null Values gives null.
        /// </summary>
        public string DisplayText => getDisplayTextFunc != null ? getDisplayTextFunc(Values) : Values != null ? string.Join(", ", Values) : null;

        public Func<object[], object[]> GetValuesFunc { get; }
    }
}
