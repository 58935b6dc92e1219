/*
 * A data-bound editing panel for one account record, built entirely in code. Init creates a
 * toolbar with a save button and a layout of editors that all bind through one BindingSource.
 * Assigning Model raises a private change event, and its handler offers to save the previous
 * record, closes it, rebinds every editor to the new one and snapshots it. The save button and the
 * record switch both decide whether there are unsaved edits by checking a HasChanged flag that key
 * presses set, and by comparing the model with that snapshot. Init must run before Model is set,
 * since the change handler is only attached at the end of Init.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Skin;
using DevExpress.Utils;
using DevExpress.XtraBars;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Mask;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraLayout;
using DevExpress.XtraLayout.Utils;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Explorer;
using Nortavex.Controls.Helpers;
using Nortavex.Controls.SelectionItem;
using Nortavex.Controls.TextEditor;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace Nortavex.Controls.Preview.Account
{
    /// <summary>
    /// The widget exposes itself as a view control over EditableAccountWidgetModel. All editors
    /// share the one bindingSource, so swapping its DataSource moves every field to another record
    /// at once.
    /// </summary>
    internal class EditableAccountWidget : UserControl, IEditableAccountWidget, IViewControl<EditableAccountWidgetModel>
    {
        #region Fields

        /// <summary>
        /// Captions, colours and the controller that performs save, close, lookup and action calls.
        /// It is set by Init, and every builder method below reads it.
        /// </summary>
        private EditableAccountWidgetInfo info;
        /// <summary>
        /// Bound first to the model type, so editors can be wired before any record exists, and
        /// later to the current model instance.
        /// </summary>
        private BindingSource bindingSource;
        private EditableAccountWidgetModel model;
        /// <summary>
        /// A Clone of the bound model, taken on rebind and after each successful save. The code
        /// compares it with model through Equals to detect edits that HasChanged missed.
        /// </summary>
        private object sourceModel;
        private BarManager barManager;
        private LayoutControl layoutControl;
        private readonly IInteractiveContext interactiveContext;
        private ISkin skin;
        private BarAndDockingController barAndDockingController;

        #endregion Fields

        #region Events

        /// <summary>
        /// Raised by the Model setter with the previous model. Only Init subscribes to it, so a
        /// model assigned before Init is stored but never bound.
        /// </summary>
        private event Action<EditableAccountWidgetModel> OnModelChange;

        #endregion Events

        #region Constructor

        /// <summary>
        /// Both services are resolved here, before Init. The builder methods read skin colours
        /// while they create the editors.
        /// </summary>
        public EditableAccountWidget()
        {
            interactiveContext = ContainerFactory.GetItem<IInteractiveContext>();
            skin = ContainerFactory.GetItem<ISkin>();
        }

        #endregion Constructor

        #region Properties

        /// <summary>
        /// Returns the widget itself, as the view control contract requires.
        /// </summary>
        public Control Control
        {
            get
            {
                return this;
            }
        }

        /// <summary>
        /// Setting a different model starts the asynchronous switch. The handler is an async lambda
        /// behind an Action, so the setter returns before the prompt, the close and the rebind have
        /// finished.
        /// </summary>
        public EditableAccountWidgetModel Model
        {
            get
            {
                return model;
            }
            set
            {
                // Assigning the model that is already current, as compared by ==, does nothing.
                // The same record is therefore never closed and rebound.
                if (model == value)
                {
                    return;
                }

                var oldModel = model;
                model = value;
                OnModelChange?.Invoke(oldModel);
            }
        }
        #endregion Properties

        #region Methods

        /// <summary>
        /// Builds the whole widget once. The order matters: binding is suspended before any editor
        /// binds and resumed only after every editor exists, and the toolbar and layout
        /// initialisation calls are paired around the work they wrap.
        /// </summary>
        public void Init(EditableAccountWidgetInfo info)
        {
            this.info = info;
            SuspendLayout();

            // The bar controller below copies this colour, so the toolbar background matches the
            // widget.
            BackColor = this.info.BackColor;

            // BindingSource
            bindingSource = new BindingSource();
            // With binding suspended, the editors created later attach to the type's property list
            // without pushing or pulling values. Binding is resumed once the layout is built.
            bindingSource.SuspendBinding();
            bindingSource.DataSource = typeof(EditableAccountWidgetModel);

            // BarManager
            barManager = new BarManager();
            // The BarManager attaches its docks to this control rather than to a form. The three
            // Allow settings stop users rearranging or customising the toolbar.
            barManager.Form = this;
            ((ISupportInitialize)barManager).BeginInit();
            barManager.AllowCustomization = false;
            barManager.AllowQuickCustomization = false;
            barManager.AllowMoveBarOnToolbar = false;

            // A dedicated controller gives this toolbar its own flat look, independent of the
            // application-wide default look and feel.
            barAndDockingController = new BarAndDockingController();
            barAndDockingController.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.UltraFlat;
            barAndDockingController.LookAndFeel.UseDefaultLookAndFeel = false;
            barAndDockingController.AppearancesBar.Bar.BackColor = BackColor;
            barManager.Controller = barAndDockingController;

            // Bar
            Bar bar = new Bar(barManager);
            // The bar is fixed to the top and spans the whole row. Collapsing, dragging and
            // customisation are all turned off, so it behaves as a static strip.
            bar.CanDockStyle = BarCanDockStyle.Top;
            bar.DockStyle = BarDockStyle.Top;
            bar.OptionsBar.UseWholeRow = true;
            bar.OptionsBar.AllowQuickCustomization = false;
            bar.OptionsBar.DisableCustomization = true;
            bar.OptionsBar.AllowCollapse = false;
            bar.OptionsBar.DrawDragBorder = false;

            // BarButtonItem
            BarButtonItem saveItemBarButtonItem = new BarButtonItem(barManager, this.info.SaveButtonCaption.Text);
            saveItemBarButtonItem.ImageOptions.Image = this.info.SaveButtonCaption.Image;
            saveItemBarButtonItem.ItemClick += async (s, e) =>
            {
                // HasChanged is set by the KeyDown handler on text edits. Changes made only
                // through look-ups, selection edits, remarks or button edits leave it false, so
                // the model is also compared against the snapshot.
                if (model.HasChanged || !model.Equals(sourceModel))
                {
                    // The snapshot is taken once the save has completed, so a record the user
                    // saves and then leaves is not offered for saving a second time. If the save
                    // fails, the snapshot is left as it was and the edits are still offered.
                    await interactiveContext.ExecuteAsInteractiveAsync(async (i) =>
                    {
                        await this.info.Controller.SaveItem(i, model);
                        sourceModel = model.Clone();
                    });
                }
            };
            barManager.Items.Add(saveItemBarButtonItem);
            bar.AddItem(saveItemBarButtonItem);


            barManager.Bars.Add(bar);

            // LayoutControl
            layoutControl = LayoutControlHelper.AddLayoutControl(this);
            layoutControl.BeginInit();
            // The layout background comes from the skin. The collapsible header buttons built
            // later copy this colour so that they blend in.
            layoutControl.BackColor = skin.ControlSkin.TabDefaultBrushColor;
            // Runs inside BeginInit/EndInit, so the layout is calculated once after all groups and
            // items have been added.
            InitModelControls();
            layoutControl.EndInit();
            ((ISupportInitialize)barManager).EndInit();

            bindingSource.ResumeBinding();
            ResumeLayout();

            // Subscribed last, so building the controls cannot trigger a refresh. The old model m
            // is passed on, while RefreshData binds whatever the model field holds when it runs.
            OnModelChange += async (m) =>
            {
                await interactiveContext.ExecuteAsInteractiveAsync(async (i) =>
                 {
                     await RefreshData(i, m);
                 });
            };
        }

        /// <summary>
        /// Base disposal runs first. The three objects created in Init are disposed only on an
        /// explicit Dispose, and the null checks cover a widget that was never initialised.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);

            if (!disposing)
            {
                return;
            }

            bindingSource?.Dispose();
            barAndDockingController?.Dispose();
            barManager?.Dispose();
        }

        /// <summary>
        /// Handles one record switch. It may prompt for and save the old record, always closes the
        /// old record, then binds the current model and takes a fresh snapshot of it. When the
        /// first model is assigned, oldModel is null, so only the binding part runs.
        /// </summary>
        private async Task RefreshData(IInteractive interactive, EditableAccountWidgetModel oldModel)
        {
            if (oldModel != null)
            {
                // Here a prompt needs both conditions: a key press must have set HasChanged, and
                // the record must differ from its snapshot. A record that was typed in but ends up
                // equal to the snapshot is closed without asking.
                if (oldModel.HasChanged && !oldModel.Equals(sourceModel))
                {
                    var askResult = interactive.Ask(new AskInformationInfo<YesNoResult>()
                        {
                            Title = oldModel.CompanyName,
                            Message = "ItemChangedSave"
                        });

                    // Yes saves and No discards by clearing the flag. Any other answer matches no
                    // case, and the code goes on to close the record in every case.
                    switch (askResult)
                    {
                        case YesNoResult.Yes:
                            await this.info.Controller.SaveItem(interactive, oldModel);
                            break;
                        case YesNoResult.No:
                            oldModel.HasChanged = false;
                            break;
                    }
                }

                await this.info.Controller.CloseModel(interactive, oldModel);
            }

            // The widget stays disabled while the DataSource is swapped, so no edit can reach a
            // half-bound record.
            Enabled = false;

            bindingSource.SuspendBinding();
            try
            {
                // This reads the field, not a parameter, so it binds the model current at this
                // moment. Clone is called on it, so a non-null model is expected here.
                bindingSource.DataSource = model;
                this.sourceModel = model.Clone();
            }
            finally
            {
                // The finally block resumes binding, refreshes values and re-enables the widget
                // even when the assignment or the snapshot throws. ResetBindings(false) re-reads
                // values without treating the property list as changed.
                bindingSource.ResumeBinding();
                bindingSource.ResetBindings(false);
                Enabled = true;
            }
        }

        /// <summary>
        /// Stacks four sections. Each builder receives the section returned by the one before and
        /// positions its own group relative to it, so the order of these calls is the on-screen
        /// order.
        /// </summary>
        private void InitModelControls()
        {
            LayoutControlGroup currentLayoutControlGroup = CreateGeneralGroup();
            currentLayoutControlGroup = CreateAdditionalCommunicationGroup(currentLayoutControlGroup);
            currentLayoutControlGroup = CreateClassificationGroup(currentLayoutControlGroup);
            CreateRemarksGroup(currentLayoutControlGroup);
        }

        /// <summary>
        /// Builds the always-visible section as two columns joined by an empty spacer. The left
        /// column holds the identity and address fields, and the right column holds the contact
        /// fields and the two status look-ups. Each AddItem receives the previous item as its
        /// anchor, which chains the fields one after another.
        /// </summary>
        private LayoutControlGroup CreateGeneralGroup()
        {
            LayoutControlGroup mainGroup = layoutControl.AddGroup();
            mainGroup.GroupBordersVisible = false;

            LayoutControlGroup infoGroup = mainGroup.AddGroup();
            infoGroup.GroupBordersVisible = false;

            LayoutControlGroup baseInfoGroup = infoGroup.AddGroup(null, InsertType.Bottom);
            baseInfoGroup.GroupBordersVisible = false;

            TextEdit numberTextEdit = GetTextEdit(nameof(EditableAccountWidgetModel.Number));
            // The number can be seen but not typed into. Because the normal and focused
            // backgrounds are both set to the read-only colour, the field looks the same whether
            // or not it has focus.
            numberTextEdit.ReadOnly = true;
            // This caps the width at 100 pixels, and the zero height means no height limit. The
            // empty space added to the right takes up the rest of the row.
            numberTextEdit.MaximumSize = new Size(100, 0);
            numberTextEdit.Properties.Appearance.BackColor = numberTextEdit.Properties.AppearanceReadOnly.BackColor;
            numberTextEdit.Properties.AppearanceFocused.BackColor = numberTextEdit.Properties.AppearanceReadOnly.BackColor;
            numberTextEdit.Properties.UseReadOnlyAppearance = true;
            LayoutControlItem numberTextLayoutItem = baseInfoGroup.AddItem(info.NumberCaption, numberTextEdit);
            // Placing the empty space to the right makes the spacer, not the number field, stretch
            // when the layout is widened.
            baseInfoGroup.AddItem(new EmptySpaceItem(), numberTextLayoutItem, InsertType.Right);

            // Each of these items is anchored to the item before it, starting from the number row,
            // so the address fields run in the order written here.
            LayoutControlItem companyNameTextLayoutItem = infoGroup.AddItem(info.CompanyNameCaption, GetTextEdit(nameof(EditableAccountWidgetModel.CompanyName)), baseInfoGroup);
            LayoutControlItem addressLine1TextLayoutItem = infoGroup.AddItem(info.AddressLine1Caption, GetTextEdit(nameof(EditableAccountWidgetModel.AddressLine1)), companyNameTextLayoutItem);
            LayoutControlItem addressLine2TextLayoutItem = infoGroup.AddItem(info.AddressLine2Caption, GetTextEdit(nameof(EditableAccountWidgetModel.AddressLine2)), addressLine1TextLayoutItem);
            LayoutControlItem streetTextLayoutItem = infoGroup.AddItem(info.StreetCaption, GetTextEdit(nameof(EditableAccountWidgetModel.Street)), addressLine2TextLayoutItem);
            LayoutControlItem poBoxTextLayoutItem = infoGroup.AddItem(info.POBoxCaption, GetTextEdit(nameof(EditableAccountWidgetModel.POBox)), streetTextLayoutItem);

            LayoutControlGroup cityGroup = infoGroup.AddGroup(poBoxTextLayoutItem);
            cityGroup.GroupBordersVisible = false;

            // Zip is capped at 50 pixels wide. City sits to its right with its caption hidden, so
            // the single ZipCityCaption label serves both editors.
            TextEdit zipTextEdit = GetTextEdit(nameof(EditableAccountWidgetModel.Zip));
            zipTextEdit.MaximumSize = new Size(50, 0);
            LayoutControlItem zipTextLayoutItem = cityGroup.AddItem(info.ZipCityCaption, zipTextEdit);
            LayoutControlItem cityTextLayoutItem = cityGroup.AddItem(info.CityCaption, GetTextEdit(nameof(EditableAccountWidgetModel.City)), zipTextLayoutItem, InsertType.Right);
            cityTextLayoutItem.TextVisible = false;

            // The look-ups bind the Id of the chosen entry. Latitude and longitude use numeric
            // masked editors, and longitude is anchored below latitude.
            LayoutControlItem countryLookUpLayoutItem = infoGroup.AddItem(info.CountryCaption, GetLookUpEdit(nameof(EditableAccountWidgetModel.CountryId), info.Controller.GetCountries), cityGroup);
            LayoutControlItem geoLatTextLayoutItem = infoGroup.AddItem(info.LatitudeCaption, GetGeoEdit(nameof(EditableAccountWidgetModel.GeoLatitude)), countryLookUpLayoutItem);
            infoGroup.AddItem(info.LongitudeCaption, GetGeoEdit(nameof(EditableAccountWidgetModel.GeoLongitude)), geoLatTextLayoutItem);

            // This spacer, placed to the right of the left column, separates the two columns. The
            // contact group is then anchored to the right of the spacer.
            LayoutControlItem phoneFaxWebInfoGroup = mainGroup.AddItem(new EmptySpaceItem(), infoGroup, InsertType.Right);

            LayoutControlGroup phoneFaxWebEmailGroup = mainGroup.AddGroup(phoneFaxWebInfoGroup, InsertType.Right);
            phoneFaxWebEmailGroup.GroupBordersVisible = false;

            // Phone, email and website are button edits whose glyph button runs a controller
            // action with the current text. Fax is a plain text edit and has no action.
            LayoutControlItem phoneTextLayoutItem = phoneFaxWebEmailGroup.AddItem(info.PhoneNumberCaption, GetButtonEdit(nameof(EditableAccountWidgetModel.PhoneNumber), info.MakePhoneCallCaption, async (i, v) => await info.Controller.MakePhoneCall(i, v)));
            LayoutControlItem faxTextLayoutItem = phoneFaxWebEmailGroup.AddItem(info.FaxNumberCaption, GetTextEdit(nameof(EditableAccountWidgetModel.FaxNumber)), phoneTextLayoutItem);
            LayoutControlItem emailUserLayoutItem = phoneFaxWebEmailGroup.AddItem(info.EmailCaption, GetButtonEdit(nameof(EditableAccountWidgetModel.Email), info.SendEmailCaption, async (i, v) => await info.Controller.SendEmail(i, v)), faxTextLayoutItem);
            LayoutControlItem webEditLayoutItem = phoneFaxWebEmailGroup.AddItem(info.WebsiteCaption, GetButtonEdit(nameof(EditableAccountWidgetModel.Website), info.VisitWebSiteCaption, async (i, v) => await info.Controller.VisitWebSite(i, v)), emailUserLayoutItem);
            LayoutControlItem customerStatusLookUpLayoutItem = phoneFaxWebEmailGroup.AddItem(info.CustomerStatusCaption, GetLookUpEdit(nameof(EditableAccountWidgetModel.CustomerStatusId), info.Controller.GetCustomerSatatuses), webEditLayoutItem);
            phoneFaxWebEmailGroup.AddItem(info.SupplierStatusCaption, GetLookUpEdit(nameof(EditableAccountWidgetModel.SupplierStatusId), info.Controller.GetSupplierStatuses), customerStatusLookUpLayoutItem);

            return mainGroup;
        }

        /// <summary>
        /// Builds a collapsible section: a bold header with a toggle button, and a hidden group
        /// with three more phone numbers and three more email addresses. The returned parent group
        /// is the anchor for the next section.
        /// </summary>
        private LayoutControlGroup CreateAdditionalCommunicationGroup(BaseLayoutItem baseItem)
        {
            LayoutControlGroup parentGroup = layoutControl.AddGroup(String.Empty, baseItem);
            parentGroup.GroupBordersVisible = false;

            LayoutControlGroup infoGroup = parentGroup.AddGroup(String.Empty);
            infoGroup.GroupBordersVisible = false;

            SimpleLabelItem additionalCommunicationLabel = new SimpleLabelItem();
            additionalCommunicationLabel.Text = info.AdditionalCommunicationCaption;
            additionalCommunicationLabel.TextAlignMode = TextAlignModeItem.CustomSize;
            additionalCommunicationLabel.AppearanceItemCaption.Font = new Font(additionalCommunicationLabel.AppearanceItemCaption.Font, FontStyle.Bold);
            infoGroup.AddItem(additionalCommunicationLabel);

            // The ButtonEdit only hosts the toggle glyph. Its text area is hidden, it is read-only
            // and cannot take focus, and it takes the layout background so that only the button
            // shows.
            ButtonEdit additionalInfoButton = new ButtonEdit();
            additionalInfoButton.Properties.BorderStyle = BorderStyles.NoBorder;
            additionalInfoButton.Properties.ReadOnly = true;
            additionalInfoButton.Properties.TextEditStyle = TextEditStyles.HideTextEditor;
            additionalInfoButton.Properties.Buttons.Clear();
            additionalInfoButton.Properties.ButtonsStyle = BorderStyles.NoBorder;
            additionalInfoButton.Properties.AppearanceReadOnly.BackColor = layoutControl.BackColor;
            additionalInfoButton.Properties.AllowFocused = false;

            LayoutControlItem additionalInfoButtonLayoutItem = infoGroup.AddItem(String.Empty, additionalInfoButton, additionalCommunicationLabel, InsertType.Right);
            additionalInfoButtonLayoutItem.TextVisible = false;

            LayoutControlGroup editsGroup = parentGroup.AddGroup(String.Empty, infoGroup);
            editsGroup.GroupBordersVisible = false;
            // The section starts collapsed. This matches the Combo glyph added below, which
            // ShowOrHideGroup reads as the collapsed state.
            editsGroup.Visibility = LayoutVisibility.Never;

            editsGroup.AppearanceGroup.BorderColor = layoutControl.BackColor;
            editsGroup.AppearanceGroup.BackColor = layoutControl.BackColor;

            EditorButton editButton = new EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo);
            additionalInfoButton.Properties.Buttons.Add(editButton);

            // Clicking either the glyph or the header label toggles the group. Both handlers pass
            // the same button, so its Kind stays in step with the visibility.
            editButton.Click += (s, e) =>
            {
                ShowOrHideGroup(editsGroup, editButton);
            };
            additionalCommunicationLabel.Click += (s, e) =>
            {
                ShowOrHideGroup(editsGroup, editButton);
            };

            // The variable is reused as a cursor: each new item is anchored to the one added
            // before it, which keeps the six fields in the order written.
            additionalInfoButtonLayoutItem = editsGroup.AddItem(info.PhoneNumber2Caption, GetButtonEdit(nameof(EditableAccountWidgetModel.PhoneNumber2), info.MakePhoneCallCaption, async (i, v) => await info.Controller.MakePhoneCall(i, v)));
            additionalInfoButtonLayoutItem = editsGroup.AddItem(info.PhoneNumber3Caption, GetButtonEdit(nameof(EditableAccountWidgetModel.PhoneNumber3), info.MakePhoneCallCaption, async (i, v) => await info.Controller.MakePhoneCall(i, v)), additionalInfoButtonLayoutItem);
            additionalInfoButtonLayoutItem = editsGroup.AddItem(info.PhoneNumber4Caption, GetButtonEdit(nameof(EditableAccountWidgetModel.PhoneNumber4), info.MakePhoneCallCaption, async (i, v) => await info.Controller.MakePhoneCall(i, v)), additionalInfoButtonLayoutItem);
            additionalInfoButtonLayoutItem = editsGroup.AddItem(info.Email2Caption, GetButtonEdit(nameof(EditableAccountWidgetModel.Email2), info.SendEmailCaption, async (i, v) => await info.Controller.SendEmail(i, v)), additionalInfoButtonLayoutItem);
            additionalInfoButtonLayoutItem = editsGroup.AddItem(info.Email3Caption, GetButtonEdit(nameof(EditableAccountWidgetModel.Email3), info.SendEmailCaption, async (i, v) => await info.Controller.SendEmail(i, v)), additionalInfoButtonLayoutItem);
            editsGroup.AddItem(info.Email4Caption, GetButtonEdit(nameof(EditableAccountWidgetModel.Email4), info.SendEmailCaption, async (i, v) => await info.Controller.SendEmail(i, v)), additionalInfoButtonLayoutItem);

            return parentGroup;
        }

        /// <summary>
        /// Follows the same collapsible pattern, with two inner columns. The left one holds
        /// language and the four personnel pickers, and the right one holds the parent account and
        /// four look-ups. An empty spacer sits between them.
        /// </summary>
        private LayoutControlGroup CreateClassificationGroup(BaseLayoutItem baseItem)
        {
            LayoutControlGroup parentGroup = layoutControl.AddGroup(String.Empty, baseItem);
            parentGroup.GroupBordersVisible = false;

            LayoutControlGroup infoGroup = parentGroup.AddGroup(String.Empty);
            infoGroup.GroupBordersVisible = false;

            SimpleLabelItem classificationSimpleLabelItem = new SimpleLabelItem();
            classificationSimpleLabelItem.Text = info.ClassificationCaption;
            classificationSimpleLabelItem.TextAlignMode = TextAlignModeItem.CustomSize;
            classificationSimpleLabelItem.AppearanceItemCaption.Font = new Font(classificationSimpleLabelItem.AppearanceItemCaption.Font, FontStyle.Bold);
            infoGroup.AddItem(classificationSimpleLabelItem);

            ButtonEdit classificationButton = new ButtonEdit();
            classificationButton.Properties.BorderStyle = BorderStyles.NoBorder;
            classificationButton.Properties.ReadOnly = true;
            classificationButton.Properties.TextEditStyle = TextEditStyles.HideTextEditor;
            classificationButton.Properties.Buttons.Clear();
            classificationButton.Properties.ButtonsStyle = BorderStyles.NoBorder;
            classificationButton.Properties.AppearanceReadOnly.BackColor = layoutControl.BackColor;
            classificationButton.Properties.AllowFocused = false;

            LayoutControlItem classificationButtonLayoutItem = infoGroup.AddItem(String.Empty, classificationButton, classificationSimpleLabelItem, InsertType.Right);
            classificationButtonLayoutItem.TextVisible = false;

            LayoutControlGroup editsGroup = parentGroup.AddGroup(String.Empty, infoGroup);
            editsGroup.GroupBordersVisible = false;
            editsGroup.Visibility = LayoutVisibility.Never;

            editsGroup.AppearanceGroup.BorderColor = layoutControl.BackColor;
            editsGroup.AppearanceGroup.BackColor = layoutControl.BackColor;

            EditorButton editButton = new EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo);

            classificationButton.Properties.Buttons.Add(editButton);

            editButton.Click += (s, e) =>
            {
                ShowOrHideGroup(editsGroup, editButton);
            };
            classificationSimpleLabelItem.Click += (s, e) =>
            {
                ShowOrHideGroup(editsGroup, editButton);
            };

            // The left column holds the language look-up and four employee pickers. All four
            // pickers use the same SelectEmployee function.
            LayoutControlGroup firstEditsGroup = editsGroup.AddGroup(String.Empty);
            firstEditsGroup.GroupBordersVisible = false;

            classificationButtonLayoutItem = firstEditsGroup.AddItem(info.LanguageCaption, GetLookUpEdit(nameof(EditableAccountWidgetModel.LanguageId), info.Controller.GetLanguages));
            classificationButtonLayoutItem = firstEditsGroup.AddItem(info.SalesPersonnelCaption, GetSelectItemEdit(nameof(EditableAccountWidgetModel.SalesPersonnel), info.Controller.SelectEmployee), classificationButtonLayoutItem);
            classificationButtonLayoutItem = firstEditsGroup.AddItem(info.SupportPersonnelCaption, GetSelectItemEdit(nameof(EditableAccountWidgetModel.SupportPersonnel), info.Controller.SelectEmployee), classificationButtonLayoutItem);
            classificationButtonLayoutItem = firstEditsGroup.AddItem(info.PurchasePersonnelCaption, GetSelectItemEdit(nameof(EditableAccountWidgetModel.PurchasePersonnel), info.Controller.SelectEmployee), classificationButtonLayoutItem);
            classificationButtonLayoutItem = firstEditsGroup.AddItem(info.PurchaseSupportPersonnelCaption, GetSelectItemEdit(nameof(EditableAccountWidgetModel.PurchaseSupportPersonnel), info.Controller.SelectEmployee), classificationButtonLayoutItem);

            // The spacer placed to the right of the first column is the anchor for the second
            // column, which is added to its right.
            classificationButtonLayoutItem = editsGroup.AddItem(new EmptySpaceItem(), firstEditsGroup, InsertType.Right);

            LayoutControlGroup othersEditsGroup = editsGroup.AddGroup(String.Empty, classificationButtonLayoutItem, InsertType.Right);
            othersEditsGroup.GroupBordersVisible = false;

            classificationButtonLayoutItem = othersEditsGroup.AddItem(info.ParentAccountCaption, GetSelectItemEdit(nameof(EditableAccountWidgetModel.ParentAccount), info.Controller.SelectAccount));
            classificationButtonLayoutItem = othersEditsGroup.AddItem(info.TerritoryCaption, GetLookUpEdit(nameof(EditableAccountWidgetModel.TerritoryId), info.Controller.GetTerritories), classificationButtonLayoutItem);
            classificationButtonLayoutItem = othersEditsGroup.AddItem(info.TypeCaption, GetLookUpEdit(nameof(EditableAccountWidgetModel.TypeId), info.Controller.GetTypes), classificationButtonLayoutItem);
            classificationButtonLayoutItem = othersEditsGroup.AddItem(info.SalesDiscountGroupCaption, GetLookUpEdit(nameof(EditableAccountWidgetModel.SalesDiscountGroupId), info.Controller.GetSalesDiscountGroups), classificationButtonLayoutItem);
            classificationButtonLayoutItem = othersEditsGroup.AddItem(info.FirstContactCaption, GetLookUpEdit(nameof(EditableAccountWidgetModel.FirstContactId), info.Controller.GetFirstContacts), classificationButtonLayoutItem);

            return parentGroup;
        }

        /// <summary>
        /// Follows the same collapsible pattern for a single remarks editor, which is at least 100
        /// pixels tall.
        /// </summary>
        private LayoutControlGroup CreateRemarksGroup(BaseLayoutItem baseItem)
        {
            LayoutControlGroup parentGroup = layoutControl.AddGroup(String.Empty, baseItem);
            parentGroup.GroupBordersVisible = false;

            LayoutControlGroup infoGroup = parentGroup.AddGroup(String.Empty);
            infoGroup.GroupBordersVisible = false;

            SimpleLabelItem remarkSimpleLabelItem = new SimpleLabelItem();
            remarkSimpleLabelItem.Text = info.RemarksCaption;
            remarkSimpleLabelItem.TextAlignMode = TextAlignModeItem.CustomSize;
            remarkSimpleLabelItem.AppearanceItemCaption.Font = new Font(remarkSimpleLabelItem.AppearanceItemCaption.Font, FontStyle.Bold);
            infoGroup.AddItem(remarkSimpleLabelItem);

            ButtonEdit remarkButton = new ButtonEdit();
            remarkButton.Properties.BorderStyle = BorderStyles.NoBorder;
            remarkButton.Properties.ReadOnly = true;
            remarkButton.Properties.TextEditStyle = TextEditStyles.HideTextEditor;
            remarkButton.Properties.Buttons.Clear();
            remarkButton.Properties.ButtonsStyle = BorderStyles.NoBorder;
            remarkButton.Properties.AppearanceReadOnly.BackColor = layoutControl.BackColor;
            remarkButton.Properties.AllowFocused = false;

            LayoutControlItem remarkButtonLayoutItem = infoGroup.AddItem(String.Empty, remarkButton, remarkSimpleLabelItem, InsertType.Right);
            remarkButtonLayoutItem.TextVisible = false;

            LayoutControlGroup editsGroup = parentGroup.AddGroup(String.Empty, infoGroup);
            editsGroup.GroupBordersVisible = false;
            editsGroup.Visibility = LayoutVisibility.Never;

            editsGroup.AppearanceGroup.BorderColor = layoutControl.BackColor;
            editsGroup.AppearanceGroup.BackColor = layoutControl.BackColor;

            EditorButton editButton = new EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo);

            remarkButton.Properties.Buttons.Add(editButton);

            editButton.Click += (s, e) =>
            {
                ShowOrHideGroup(editsGroup, editButton);
            };
            remarkSimpleLabelItem.Click += (s, e) =>
            {
                ShowOrHideGroup(editsGroup, editButton);
            };

            RemarksEdit remarksEdit = new RemarksEdit();
            remarksEdit.Init();
            remarksEdit.MinimumSize = new Size(0, 100);
            // Unlike the other editors, this one binds its own Remarks property rather than
            // EditValue. It writes to the model on each property change.
            remarksEdit.DataBindings.Add(nameof(EditableAccountWidgetModel.Remarks), bindingSource, nameof(EditableAccountWidgetModel.Remarks), true, DataSourceUpdateMode.OnPropertyChanged);
            editsGroup.AddItem(String.Empty, remarksEdit).TextVisible = false;

            return parentGroup;
        }

        /// <summary>
        /// The button's Kind holds the open or closed state, so no separate flag is needed. For
        /// example, when Kind is Combo the group is shown and Kind becomes DropDown. The next click
        /// hides the group and sets Kind back to Combo.
        /// </summary>
        private void ShowOrHideGroup(LayoutControlGroup group, EditorButton editButton)
        {
            if (editButton.Kind == DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)
            {
                group.Visibility = LayoutVisibility.Always;
                editButton.Kind = DevExpress.XtraEditors.Controls.ButtonPredefines.DropDown;
            }
            else
            {
                group.Visibility = LayoutVisibility.Never;
                editButton.Kind = DevExpress.XtraEditors.Controls.ButtonPredefines.Combo;
            }
        }

        /// <summary>
        /// Creates a borderless text editor whose background changes with focus. Its EditValue
        /// binds to the named model property with formatting enabled, and it writes back to the
        /// model whenever the value changes.
        /// </summary>
        private TextEdit GetTextEdit(string propertyName)
        {
            TextEdit textEdit = new TextEdit();
            textEdit.BorderStyle = BorderStyles.NoBorder;
            textEdit.Properties.Appearance.BackColor = skin.ControlSkin.InputNormalPenColor;
            textEdit.Properties.AppearanceFocused.BackColor = skin.ControlSkin.InputBackColor;
            textEdit.DataBindings.Add("EditValue", bindingSource, propertyName, true, DataSourceUpdateMode.OnPropertyChanged);
            // Every key press marks the model as changed, whatever the key. Only editors created
            // through this method, including the geo editors, are hooked.
            textEdit.KeyDown += TextEdit_KeyDown;
            return textEdit;
        }

        private void TextEdit_KeyDown(object sender, KeyEventArgs e)
        {
            // This writes to the current model field, so a key press requires a model to be bound.
            model.HasChanged = true;
        }

        /// <summary>
        /// Creates an editor whose only button is a captioned glyph. The button runs the given
        /// action with the editor's current text, for example dialling the number or opening the
        /// address. It is not hooked to KeyDown, so typing here does not set HasChanged.
        /// </summary>
        private ButtonEdit GetButtonEdit(string propertyName, CaptionInfo caption, Func<IInteractive, string, Task> actionFunc)
        {
            ButtonEdit buttonEdit = new ButtonEdit();
            buttonEdit.BorderStyle = BorderStyles.NoBorder;
            buttonEdit.Properties.Appearance.BackColor = skin.ControlSkin.InputNormalPenColor;
            buttonEdit.Properties.AppearanceFocused.BackColor = skin.ControlSkin.InputBackColor;
            buttonEdit.Properties.Buttons.Clear();
            EditorButton editButton = new EditorButton(ButtonPredefines.Glyph, caption.Text);
            editButton.ImageOptions.Image = caption.Image;
            editButton.Click += async (s, e) =>
            {
                // The text is read when the button is clicked, before the interactive call starts.
                // An empty editor passes null to the action.
                string editValue = buttonEdit.EditValue?.ToString();

                await interactiveContext.ExecuteAsInteractiveAsync(async (i) =>
                {
                    await actionFunc(i, editValue);
                });
            };
            buttonEdit.Properties.Buttons.Add(editButton);
            buttonEdit.DataBindings.Add("EditValue", bindingSource, propertyName, true, DataSourceUpdateMode.OnPropertyChanged);
            return buttonEdit;
        }

        /// <summary>
        /// Builds on GetTextEdit, so the binding and the KeyDown flag are kept, and adds a numeric
        /// mask with seven decimal places and group separators. With the mask used as the display
        /// format, 1234.5 is shown as 1,234.5000000 whether or not the field has focus.
        /// </summary>
        private TextEdit GetGeoEdit(string propertyName)
        {
            TextEdit geoTextEdit = GetTextEdit(propertyName);
            geoTextEdit.Properties.Mask.EditMask = "#,##0.0000000";
            geoTextEdit.Properties.Mask.MaskType = MaskType.Numeric;
            geoTextEdit.Properties.Mask.UseMaskAsDisplayFormat = true;
            return geoTextEdit;
        }

        /// <summary>
        /// Creates a picker bound through its SelectedItem property. The select function receives
        /// the current selection and a string and returns the new selection or null. The open
        /// action comes from the controller's ShowSelectedItem.
        /// </summary>
        private ButtonEdit GetSelectItemEdit(string propertyName, Func<IInteractive, SelectableItemInfo?, string, SelectableItemInfo?> selectFunc)
        {
            SelectionItemEditInfo itemEditInfo = new SelectionItemEditInfo()
            {
                OpenSelectedItemCaption = info.OpenSelectedItemCaption,
                ShowSelectedItemAction = info.Controller.ShowSelectedItem,
                SelectItemFunc = selectFunc
            };

            SelectionItemEdit selectionItemEdit = new SelectionItemEdit();
            selectionItemEdit.Init(itemEditInfo);
            selectionItemEdit.BorderStyle = BorderStyles.NoBorder;
            selectionItemEdit.Properties.Appearance.BackColor = skin.ControlSkin.InputNormalPenColor;
            selectionItemEdit.Properties.AppearanceFocused.BackColor = skin.ControlSkin.InputBackColor;
            selectionItemEdit.DataBindings.Add("SelectedItem", bindingSource, propertyName, true, DataSourceUpdateMode.OnPropertyChanged);
            return selectionItemEdit;
        }

        /// <summary>
        /// Creates a look-up that shows only the Name column, with no header, and binds the Id of
        /// the chosen entry. ImmediatePopup opens the list as soon as the user starts typing.
        /// </summary>
        private LookUpEdit GetLookUpEdit(string propertyName, Func<IInteractive, ICollection<SelectableItemInfo>> getLookupItemsFunc)
        {
            CustomLookUpEdit customLookUpEdit = new CustomLookUpEdit();
            customLookUpEdit.BorderStyle = BorderStyles.NoBorder;
            customLookUpEdit.Properties.Appearance.BackColor = skin.ControlSkin.InputNormalPenColor;
            customLookUpEdit.Properties.AppearanceFocused.BackColor = skin.ControlSkin.InputBackColor;
            customLookUpEdit.Properties.ImmediatePopup = true;
            customLookUpEdit.Properties.Columns.Add(new LookUpColumnInfo(nameof(SelectableItemInfo.Name)));
            customLookUpEdit.Properties.ShowHeader = false;
            customLookUpEdit.Properties.ValueMember = nameof(SelectableItemInfo.Id);
            customLookUpEdit.Properties.DisplayMember = nameof(SelectableItemInfo.Name);

            EditorButton editButton = new EditorButton(ButtonPredefines.Glyph, info.OpenSelectedItemCaption.Text);
            editButton.ImageOptions.Image = info.OpenSelectedItemCaption.Image;
            editButton.Click += async (s, e) =>
            {
                // The open button does nothing when no entry is chosen or the Id is 0. For
                // example, an EditValue of 42 opens item 42, while null or 0 returns at once.
                if (customLookUpEdit.EditValue == null)
                {
                    return;
                }

                long selectedItemId = Convert.ToInt64(customLookUpEdit.EditValue);

                if (selectedItemId == 0)
                {
                    return;
                }

                await interactiveContext.ExecuteAsInteractiveAsync(async (i) =>
                {
                    await info.Controller.ShowSelectedItem(i, selectedItemId);
                });
            };
            customLookUpEdit.Properties.Buttons.Add(editButton);

            // The entries are fetched once, synchronously, when the editor is created. Switching
            // the model rebinds the selected Id but does not load the list again.
            interactiveContext.ExecuteAsInteractive((i) =>
            {
                customLookUpEdit.Properties.DataSource = getLookupItemsFunc(i);
            });

            // The binding is added after the DataSource is set, so the bound Id can be matched
            // against the loaded entries.
            customLookUpEdit.DataBindings.Add("EditValue", bindingSource, propertyName, true, DataSourceUpdateMode.OnPropertyChanged);
            return customLookUpEdit;
        }

        #endregion Methods
    }
}
