/*
 * Shows one project's contribution margin as a read-only panel. The top holds the project number
 * and name. Below them, three side-by-side columns hold revenue, external costs and internal
 * costs, each with a subtotal, and a net total sits underneath. Every editor is disabled,
 * read-only and bound through one BindingSource, so setting Model swaps that source's DataSource
 * and all fields refresh together. The twelve amount fields use the right-aligned "n2" format, so
 * 1234.5 appears as 1,234.50 under an English culture. After construction, Init paints the host
 * colour and replaces the designer captions with translations.
 */
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;


using Nortavex.BW2Client.Extensions;



using OblaTec.BW2Browser;

using DevExpress.XtraGrid.Columns;

using DevExpress.XtraLayout;

using DevExpress.XtraLayout.Utils;

using DevExpress.XtraNavBar;

using DevExpress.XtraTreeList.Columns;

using DevExpress.XtraTreeList.Nodes;


namespace Nortavex.Controls.Preview;

/// <summary>
/// A user control that implements the IViewControl interface for displaying project contribution margin information.
/// </summary>
[ExcludeFromCodeCoverage]
public class ProjectContributionMarginControl : System.Windows.Forms.UserControl, IViewControl<ProjectContributionMarginInfo>
{
	/// <summary>
	/// Initializes a new instance of the <see cref="ProjectContributionMarginControl"/> class.
	/// </summary>
	public ProjectContributionMarginControl()
	{
		// Builds the layout and binds every editor to the binding source before any model is
		// assigned.
		InitializeComponent();
	}

	/// <summary>
	/// Gets the control.
	/// </summary>
	/// <value>
	/// The control.
	/// </value>
	public System.Windows.Forms.Control Control => this;

	/// <summary>
	/// Gets or sets the model.
	/// </summary>
	/// <value>
	/// The model.
	/// </value>
	public ProjectContributionMarginInfo Model
	{
		// Returns null while the source holds the type placeholder, so callers see null both
		// before any model is set and after null was assigned.
		get => bindingSource.DataSource as ProjectContributionMarginInfo;
		// Null falls back to the model type rather than null, so the bindings keep their property
		// descriptors and the editors show empty values instead of failing to resolve
		// "ProjectName", "Total" and the rest.
		set => bindingSource.DataSource = (object)value ?? typeof(ProjectContributionMarginInfo);
	}

	/// <summary>
	/// Initializes this control with appearance settings and translations.
	/// </summary>
	public void Init(System.Drawing.Color backColor, TranslationCache translation)
	{
		// The layout control and every group are painted with the host colour so no default skin
		// background shows through between items.
		this.layoutControl.BackColor = backColor;
		// UseDefaultLookAndFeel must be false for the UltraFlat style to apply; otherwise the
		// application-wide skin overrides it.
		this.layoutControl.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.UltraFlat;
		this.layoutControl.LookAndFeel.UseDefaultLookAndFeel = false;

		// Groups draw their own background through AppearanceGroup, so the colour on the layout
		// control alone does not reach them.
		this.lcgRoot.AppearanceGroup.BackColor = backColor;
		// lcgCosts has no visible border, but it sits between the root and the three column
		// groups, so it needs the colour as well as each column group inside it.
		this.lcgCosts.AppearanceGroup.BackColor = backColor;
		this.lcgRevenue.AppearanceGroup.BackColor = backColor;
		this.lcgThirdParty.AppearanceGroup.BackColor = backColor;
		this.lcgInternal.AppearanceGroup.BackColor = backColor;

		// Each caption is looked up by its designer text, so calling Init twice would look up the
		// already translated text; call it once per instance.
		this.lciProjectNumber.Text = translation.GetTranslationText(this.lciProjectNumber.Text);
		this.lciProjectName.Text = translation.GetTranslationText(this.lciProjectName.Text);

		// The section headings are separate label items, and they are translated here alongside
		// the field captions.
		this.sliRevenueGroup.Text = translation.GetTranslationText(this.sliRevenueGroup.Text);
		this.lciRevenueInvoices.Text = translation.GetTranslationText(this.lciRevenueInvoices.Text);
		this.lciRevenueCreditNotes.Text = translation.GetTranslationText(this.lciRevenueCreditNotes.Text);
		this.lciRevenueCorrections.Text = translation.GetTranslationText(this.lciRevenueCorrections.Text);
		// The three subtotal items share the same designer text, so each of them is looked up with
		// that same key.
		this.lciRevenueTotal.Text = translation.GetTranslationText(this.lciRevenueTotal.Text);

		// In the external-costs column the invoice row's caption is "Creditors" while its editor
		// is bound to ThirdPartyInvoices. The caption text, not the bound property, decides what
		// is looked up.
		this.sliThirdPartyGroup.Text = translation.GetTranslationText(this.sliThirdPartyGroup.Text);
		this.lciThirdPartyInvoices.Text = translation.GetTranslationText(this.lciThirdPartyInvoices.Text);
		this.lciThirdPartyCreditNotes.Text = translation.GetTranslationText(this.lciThirdPartyCreditNotes.Text);
		this.lciThirdPartyCorrections.Text = translation.GetTranslationText(this.lciThirdPartyCorrections.Text);
		this.lciThirdPartyTotal.Text = translation.GetTranslationText(this.lciThirdPartyTotal.Text);

		// The internal column has only two amount rows, and emptySpaceItem6 holds the third row's
		// place so this subtotal sits at the same height, 96, as the other two.
		this.sliInternalGroup.Text = translation.GetTranslationText(this.sliInternalGroup.Text);
		this.lciInternalServices.Text = translation.GetTranslationText(this.lciInternalServices.Text);
		this.lciInternalExpenses.Text = translation.GetTranslationText(this.lciInternalExpenses.Text);
		this.lciInternalTotal.Text = translation.GetTranslationText(this.lciInternalTotal.Text);

		this.lciTotal.Text = translation.GetTranslationText(this.lciTotal.Text);
	}

	#region Component Designer generated code

	/// <summary>
	/// Clean up any resources being used.
	/// </summary>
	protected override void Dispose(bool disposing)
	{
		// The components container owns the binding source, so disposing it releases the binding
		// source as well.
		if (disposing && (this.components != null))
			this.components.Dispose();

		// The base cleanup runs after the owned components are released, and it also runs when
		// disposing is false.
		base.Dispose(disposing);
	}

	/// <summary>
	/// Required method for Designer support - do not modify the contents of this method with the code editor.
	/// </summary>
	private void InitializeComponent()
	{
		this.components = new System.ComponentModel.Container();
		DevExpress.XtraLayout.ColumnDefinition columnDefinition1 = new DevExpress.XtraLayout.ColumnDefinition();
		DevExpress.XtraLayout.ColumnDefinition columnDefinition2 = new DevExpress.XtraLayout.ColumnDefinition();
		DevExpress.XtraLayout.ColumnDefinition columnDefinition3 = new DevExpress.XtraLayout.ColumnDefinition();
		DevExpress.XtraLayout.RowDefinition rowDefinition1 = new DevExpress.XtraLayout.RowDefinition();
		this.layoutControl = new DevExpress.XtraLayout.LayoutControl();
		this.teProjectName = new DevExpress.XtraEditors.TextEdit();
		this.teProjectNumber = new DevExpress.XtraEditors.TextEdit();
		this.teRevenueInvoices = new DevExpress.XtraEditors.TextEdit();
		this.teThirdPartyInvoices = new DevExpress.XtraEditors.TextEdit();
		this.teRevenueCreditNotes = new DevExpress.XtraEditors.TextEdit();
		this.teRevenueCorrections = new DevExpress.XtraEditors.TextEdit();
		this.teRevenueTotal = new DevExpress.XtraEditors.TextEdit();
		this.teThirdPartyCreditNotes = new DevExpress.XtraEditors.TextEdit();
		this.teThirdPartyCorrections = new DevExpress.XtraEditors.TextEdit();
		this.teThirdPartyTotal = new DevExpress.XtraEditors.TextEdit();
		this.teInternalServices = new DevExpress.XtraEditors.TextEdit();
		this.teInternalExpenses = new DevExpress.XtraEditors.TextEdit();
		this.teInternalTotal = new DevExpress.XtraEditors.TextEdit();
		this.teTotal = new DevExpress.XtraEditors.TextEdit();
		this.lcgRoot = new DevExpress.XtraLayout.LayoutControlGroup();
		this.lciProjectNumber = new DevExpress.XtraLayout.LayoutControlItem();
		this.emptySpaceItem2 = new DevExpress.XtraLayout.EmptySpaceItem();
		this.lciProjectName = new DevExpress.XtraLayout.LayoutControlItem();
		this.emptySpaceItem3 = new DevExpress.XtraLayout.EmptySpaceItem();
		this.lcgCosts = new DevExpress.XtraLayout.LayoutControlGroup();
		this.lcgRevenue = new DevExpress.XtraLayout.LayoutControlGroup();
		this.lciRevenueInvoices = new DevExpress.XtraLayout.LayoutControlItem();
		this.lciRevenueCreditNotes = new DevExpress.XtraLayout.LayoutControlItem();
		this.lciRevenueCorrections = new DevExpress.XtraLayout.LayoutControlItem();
		this.lciRevenueTotal = new DevExpress.XtraLayout.LayoutControlItem();
		this.sliRevenueGroup = new DevExpress.XtraLayout.SimpleLabelItem();
		this.lcgThirdParty = new DevExpress.XtraLayout.LayoutControlGroup();
		this.lciThirdPartyInvoices = new DevExpress.XtraLayout.LayoutControlItem();
		this.lciThirdPartyCreditNotes = new DevExpress.XtraLayout.LayoutControlItem();
		this.lciThirdPartyCorrections = new DevExpress.XtraLayout.LayoutControlItem();
		this.lciThirdPartyTotal = new DevExpress.XtraLayout.LayoutControlItem();
		this.sliThirdPartyGroup = new DevExpress.XtraLayout.SimpleLabelItem();
		this.lcgInternal = new DevExpress.XtraLayout.LayoutControlGroup();
		this.lciInternalServices = new DevExpress.XtraLayout.LayoutControlItem();
		this.lciInternalExpenses = new DevExpress.XtraLayout.LayoutControlItem();
		this.emptySpaceItem6 = new DevExpress.XtraLayout.EmptySpaceItem();
		this.lciInternalTotal = new DevExpress.XtraLayout.LayoutControlItem();
		this.sliInternalGroup = new DevExpress.XtraLayout.SimpleLabelItem();
		this.lciTotal = new DevExpress.XtraLayout.LayoutControlItem();
		this.emptySpaceItem8 = new DevExpress.XtraLayout.EmptySpaceItem();
		this.emptySpaceItem7 = new DevExpress.XtraLayout.EmptySpaceItem();
		this.layoutControlGroup1 = new DevExpress.XtraLayout.LayoutControlGroup();
		this.bindingSource = new System.Windows.Forms.BindingSource(this.components);
		((System.ComponentModel.ISupportInitialize)(this.layoutControl)).BeginInit();
		this.layoutControl.SuspendLayout();
		((System.ComponentModel.ISupportInitialize)(this.teProjectName.Properties)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.teProjectNumber.Properties)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.teRevenueInvoices.Properties)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.teThirdPartyInvoices.Properties)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.teRevenueCreditNotes.Properties)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.teRevenueCorrections.Properties)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.teRevenueTotal.Properties)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.teThirdPartyCreditNotes.Properties)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.teThirdPartyCorrections.Properties)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.teThirdPartyTotal.Properties)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.teInternalServices.Properties)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.teInternalExpenses.Properties)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.teInternalTotal.Properties)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.teTotal.Properties)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.lcgRoot)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.lciProjectNumber)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.emptySpaceItem2)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.lciProjectName)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.emptySpaceItem3)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.lcgCosts)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.lcgRevenue)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.lciRevenueInvoices)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.lciRevenueCreditNotes)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.lciRevenueCorrections)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.lciRevenueTotal)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.sliRevenueGroup)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.lcgThirdParty)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.lciThirdPartyInvoices)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.lciThirdPartyCreditNotes)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.lciThirdPartyCorrections)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.lciThirdPartyTotal)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.sliThirdPartyGroup)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.lcgInternal)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.lciInternalServices)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.lciInternalExpenses)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.emptySpaceItem6)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.lciInternalTotal)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.sliInternalGroup)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.lciTotal)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.emptySpaceItem8)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.emptySpaceItem7)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.layoutControlGroup1)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.bindingSource)).BeginInit();
		this.SuspendLayout();
		// 
		// layoutControl
		// 
		this.layoutControl.AllowCustomization = false;
		this.layoutControl.Appearance.ControlDisabled.ForeColor = System.Drawing.Color.Black;
		this.layoutControl.Appearance.ControlDisabled.Options.UseForeColor = true;
		this.layoutControl.Appearance.DisabledLayoutItem.ForeColor = System.Drawing.Color.Black;
		this.layoutControl.Appearance.DisabledLayoutItem.Options.UseForeColor = true;
		this.layoutControl.Controls.Add(this.teProjectName);
		this.layoutControl.Controls.Add(this.teProjectNumber);
		this.layoutControl.Controls.Add(this.teRevenueInvoices);
		this.layoutControl.Controls.Add(this.teThirdPartyInvoices);
		this.layoutControl.Controls.Add(this.teRevenueCreditNotes);
		this.layoutControl.Controls.Add(this.teRevenueCorrections);
		this.layoutControl.Controls.Add(this.teRevenueTotal);
		this.layoutControl.Controls.Add(this.teThirdPartyCreditNotes);
		this.layoutControl.Controls.Add(this.teThirdPartyCorrections);
		this.layoutControl.Controls.Add(this.teThirdPartyTotal);
		this.layoutControl.Controls.Add(this.teInternalServices);
		this.layoutControl.Controls.Add(this.teInternalExpenses);
		this.layoutControl.Controls.Add(this.teInternalTotal);
		this.layoutControl.Controls.Add(this.teTotal);
		this.layoutControl.Dock = System.Windows.Forms.DockStyle.Fill;
		this.layoutControl.Location = new System.Drawing.Point(0, 0);
		this.layoutControl.Name = "layoutControl";
		this.layoutControl.OptionsCustomizationForm.DesignTimeCustomizationFormPositionAndSize = new System.Drawing.Rectangle(525, 405, 650, 400);
		this.layoutControl.OptionsView.UseDefaultDragAndDropRendering = false;
		this.layoutControl.Root = this.lcgRoot;
		this.layoutControl.Size = new System.Drawing.Size(1028, 217);
		this.layoutControl.TabIndex = 0;
		this.layoutControl.Text = "layoutControl1";
		// 
		// teProjectName
		// 
		this.teProjectName.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bindingSource, "ProjectName", true));
		this.teProjectName.Enabled = false;
		this.teProjectName.Location = new System.Drawing.Point(107, 28);
		this.teProjectName.Name = "teProjectName";
		this.teProjectName.Properties.ReadOnly = true;
		this.teProjectName.Size = new System.Drawing.Size(430, 20);
		this.teProjectName.StyleController = this.layoutControl;
		this.teProjectName.TabIndex = 5;
		// 
		// teProjectNumber
		// 
		this.teProjectNumber.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bindingSource, "ProjectNumber", true));
		this.teProjectNumber.Enabled = false;
		this.teProjectNumber.Location = new System.Drawing.Point(107, 4);
		this.teProjectNumber.Name = "teProjectNumber";
		this.teProjectNumber.Properties.ReadOnly = true;
		this.teProjectNumber.Size = new System.Drawing.Size(105, 20);
		this.teProjectNumber.StyleController = this.layoutControl;
		this.teProjectNumber.TabIndex = 4;
		// 
		// teRevenueInvoices
		// 
		this.teRevenueInvoices.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bindingSource, "RevenueInvoices", true));
		this.teRevenueInvoices.EditValue = "";
		this.teRevenueInvoices.Enabled = false;
		this.teRevenueInvoices.Location = new System.Drawing.Point(107, 76);
		this.teRevenueInvoices.Name = "teRevenueInvoices";
		this.teRevenueInvoices.Properties.Appearance.Options.UseTextOptions = true;
		this.teRevenueInvoices.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far;
		this.teRevenueInvoices.Properties.DisplayFormat.FormatString = "n2";
		this.teRevenueInvoices.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
		this.teRevenueInvoices.Properties.EditFormat.FormatString = "n2";
		this.teRevenueInvoices.Properties.EditFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
		this.teRevenueInvoices.Properties.ReadOnly = true;
		this.teRevenueInvoices.Size = new System.Drawing.Size(241, 20);
		this.teRevenueInvoices.StyleController = this.layoutControl;
		this.teRevenueInvoices.TabIndex = 7;
		// 
		// teThirdPartyInvoices
		// 
		this.teThirdPartyInvoices.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bindingSource, "ThirdPartyInvoices", true));
		this.teThirdPartyInvoices.Enabled = false;
		this.teThirdPartyInvoices.Location = new System.Drawing.Point(455, 76);
		this.teThirdPartyInvoices.Name = "teThirdPartyInvoices";
		this.teThirdPartyInvoices.Properties.Appearance.Options.UseTextOptions = true;
		this.teThirdPartyInvoices.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far;
		this.teThirdPartyInvoices.Properties.DisplayFormat.FormatString = "n2";
		this.teThirdPartyInvoices.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
		this.teThirdPartyInvoices.Properties.EditFormat.FormatString = "n2";
		this.teThirdPartyInvoices.Properties.EditFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
		this.teThirdPartyInvoices.Properties.ReadOnly = true;
		this.teThirdPartyInvoices.Size = new System.Drawing.Size(241, 20);
		this.teThirdPartyInvoices.StyleController = this.layoutControl;
		this.teThirdPartyInvoices.TabIndex = 8;
		// 
		// teRevenueCreditNotes
		// 
		this.teRevenueCreditNotes.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bindingSource, "RevenueCreditNotes", true));
		this.teRevenueCreditNotes.Enabled = false;
		this.teRevenueCreditNotes.Location = new System.Drawing.Point(107, 100);
		this.teRevenueCreditNotes.Name = "teRevenueCreditNotes";
		this.teRevenueCreditNotes.Properties.Appearance.Options.UseTextOptions = true;
		this.teRevenueCreditNotes.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far;
		this.teRevenueCreditNotes.Properties.DisplayFormat.FormatString = "n2";
		this.teRevenueCreditNotes.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
		this.teRevenueCreditNotes.Properties.EditFormat.FormatString = "n2";
		this.teRevenueCreditNotes.Properties.EditFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
		this.teRevenueCreditNotes.Properties.ReadOnly = true;
		this.teRevenueCreditNotes.Size = new System.Drawing.Size(241, 20);
		this.teRevenueCreditNotes.StyleController = this.layoutControl;
		this.teRevenueCreditNotes.TabIndex = 9;
		// 
		// teRevenueCorrections
		// 
		this.teRevenueCorrections.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bindingSource, "RevenueCorrections", true));
		this.teRevenueCorrections.Enabled = false;
		this.teRevenueCorrections.Location = new System.Drawing.Point(107, 124);
		this.teRevenueCorrections.Name = "teRevenueCorrections";
		this.teRevenueCorrections.Properties.Appearance.Options.UseTextOptions = true;
		this.teRevenueCorrections.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far;
		this.teRevenueCorrections.Properties.DisplayFormat.FormatString = "n2";
		this.teRevenueCorrections.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
		this.teRevenueCorrections.Properties.EditFormat.FormatString = "n2";
		this.teRevenueCorrections.Properties.EditFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
		this.teRevenueCorrections.Properties.ReadOnly = true;
		this.teRevenueCorrections.Size = new System.Drawing.Size(241, 20);
		this.teRevenueCorrections.StyleController = this.layoutControl;
		this.teRevenueCorrections.TabIndex = 10;
		// 
		// teRevenueTotal
		// 
		this.teRevenueTotal.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bindingSource, "RevenueTotal", true));
		this.teRevenueTotal.EditValue = "";
		this.teRevenueTotal.Enabled = false;
		this.teRevenueTotal.Location = new System.Drawing.Point(107, 148);
		this.teRevenueTotal.Name = "teRevenueTotal";
		this.teRevenueTotal.Properties.Appearance.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
		this.teRevenueTotal.Properties.Appearance.Options.UseFont = true;
		this.teRevenueTotal.Properties.Appearance.Options.UseTextOptions = true;
		this.teRevenueTotal.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far;
		this.teRevenueTotal.Properties.DisplayFormat.FormatString = "n2";
		this.teRevenueTotal.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
		this.teRevenueTotal.Properties.EditFormat.FormatString = "n2";
		this.teRevenueTotal.Properties.EditFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
		this.teRevenueTotal.Properties.ReadOnly = true;
		this.teRevenueTotal.Size = new System.Drawing.Size(241, 20);
		this.teRevenueTotal.StyleController = this.layoutControl;
		this.teRevenueTotal.TabIndex = 11;
		// 
		// teThirdPartyCreditNotes
		// 
		this.teThirdPartyCreditNotes.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bindingSource, "ThirdPartyCreditNotes", true));
		this.teThirdPartyCreditNotes.Enabled = false;
		this.teThirdPartyCreditNotes.Location = new System.Drawing.Point(455, 100);
		this.teThirdPartyCreditNotes.Name = "teThirdPartyCreditNotes";
		this.teThirdPartyCreditNotes.Properties.Appearance.Options.UseTextOptions = true;
		this.teThirdPartyCreditNotes.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far;
		this.teThirdPartyCreditNotes.Properties.DisplayFormat.FormatString = "n2";
		this.teThirdPartyCreditNotes.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
		this.teThirdPartyCreditNotes.Properties.EditFormat.FormatString = "n2";
		this.teThirdPartyCreditNotes.Properties.EditFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
		this.teThirdPartyCreditNotes.Properties.ReadOnly = true;
		this.teThirdPartyCreditNotes.Size = new System.Drawing.Size(241, 20);
		this.teThirdPartyCreditNotes.StyleController = this.layoutControl;
		this.teThirdPartyCreditNotes.TabIndex = 12;
		// 
		// teThirdPartyCorrections
		// 
		this.teThirdPartyCorrections.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bindingSource, "ThirdPartyCorrections", true));
		this.teThirdPartyCorrections.Enabled = false;
		this.teThirdPartyCorrections.Location = new System.Drawing.Point(455, 124);
		this.teThirdPartyCorrections.Name = "teThirdPartyCorrections";
		this.teThirdPartyCorrections.Properties.Appearance.Options.UseTextOptions = true;
		this.teThirdPartyCorrections.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far;
		this.teThirdPartyCorrections.Properties.DisplayFormat.FormatString = "n2";
		this.teThirdPartyCorrections.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
		this.teThirdPartyCorrections.Properties.EditFormat.FormatString = "n2";
		this.teThirdPartyCorrections.Properties.EditFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
		this.teThirdPartyCorrections.Properties.ReadOnly = true;
		this.teThirdPartyCorrections.Size = new System.Drawing.Size(241, 20);
		this.teThirdPartyCorrections.StyleController = this.layoutControl;
		this.teThirdPartyCorrections.TabIndex = 13;
		// 
		// teThirdPartyTotal
		// 
		this.teThirdPartyTotal.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bindingSource, "ThirdPartyTotal", true));
		this.teThirdPartyTotal.Enabled = false;
		this.teThirdPartyTotal.Location = new System.Drawing.Point(455, 148);
		this.teThirdPartyTotal.Name = "teThirdPartyTotal";
		this.teThirdPartyTotal.Properties.Appearance.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
		this.teThirdPartyTotal.Properties.Appearance.Options.UseFont = true;
		this.teThirdPartyTotal.Properties.Appearance.Options.UseTextOptions = true;
		this.teThirdPartyTotal.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far;
		this.teThirdPartyTotal.Properties.DisplayFormat.FormatString = "n2";
		this.teThirdPartyTotal.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
		this.teThirdPartyTotal.Properties.EditFormat.FormatString = "n2";
		this.teThirdPartyTotal.Properties.EditFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
		this.teThirdPartyTotal.Properties.ReadOnly = true;
		this.teThirdPartyTotal.Size = new System.Drawing.Size(241, 20);
		this.teThirdPartyTotal.StyleController = this.layoutControl;
		this.teThirdPartyTotal.TabIndex = 14;
		// 
		// teInternalServices
		// 
		this.teInternalServices.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bindingSource, "InternalServices", true));
		this.teInternalServices.Enabled = false;
		this.teInternalServices.Location = new System.Drawing.Point(803, 76);
		this.teInternalServices.Name = "teInternalServices";
		this.teInternalServices.Properties.Appearance.Options.UseTextOptions = true;
		this.teInternalServices.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far;
		this.teInternalServices.Properties.DisplayFormat.FormatString = "n2";
		this.teInternalServices.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
		this.teInternalServices.Properties.EditFormat.FormatString = "n2";
		this.teInternalServices.Properties.EditFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
		this.teInternalServices.Properties.ReadOnly = true;
		this.teInternalServices.Size = new System.Drawing.Size(221, 20);
		this.teInternalServices.StyleController = this.layoutControl;
		this.teInternalServices.TabIndex = 15;
		// 
		// teInternalExpenses
		// 
		this.teInternalExpenses.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bindingSource, "InternalExpenses", true));
		this.teInternalExpenses.Enabled = false;
		this.teInternalExpenses.Location = new System.Drawing.Point(803, 100);
		this.teInternalExpenses.Name = "teInternalExpenses";
		this.teInternalExpenses.Properties.Appearance.Options.UseTextOptions = true;
		this.teInternalExpenses.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far;
		this.teInternalExpenses.Properties.DisplayFormat.FormatString = "n2";
		this.teInternalExpenses.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
		this.teInternalExpenses.Properties.EditFormat.FormatString = "n2";
		this.teInternalExpenses.Properties.EditFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
		this.teInternalExpenses.Properties.ReadOnly = true;
		this.teInternalExpenses.Size = new System.Drawing.Size(221, 20);
		this.teInternalExpenses.StyleController = this.layoutControl;
		this.teInternalExpenses.TabIndex = 16;
		// 
		// teInternalTotal
		// 
		this.teInternalTotal.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bindingSource, "InternalTotal", true));
		this.teInternalTotal.Enabled = false;
		this.teInternalTotal.Location = new System.Drawing.Point(803, 148);
		this.teInternalTotal.Name = "teInternalTotal";
		this.teInternalTotal.Properties.Appearance.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
		this.teInternalTotal.Properties.Appearance.Options.UseFont = true;
		this.teInternalTotal.Properties.Appearance.Options.UseTextOptions = true;
		this.teInternalTotal.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far;
		this.teInternalTotal.Properties.DisplayFormat.FormatString = "n2";
		this.teInternalTotal.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
		this.teInternalTotal.Properties.EditFormat.FormatString = "n2";
		this.teInternalTotal.Properties.EditFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
		this.teInternalTotal.Properties.ReadOnly = true;
		this.teInternalTotal.Size = new System.Drawing.Size(221, 20);
		this.teInternalTotal.StyleController = this.layoutControl;
		this.teInternalTotal.TabIndex = 17;
		// 
		// teTotal
		// 
		this.teTotal.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bindingSource, "Total", true));
		this.teTotal.Enabled = false;
		this.teTotal.Location = new System.Drawing.Point(107, 176);
		this.teTotal.Name = "teTotal";
		this.teTotal.Properties.Appearance.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
		this.teTotal.Properties.Appearance.Options.UseFont = true;
		this.teTotal.Properties.Appearance.Options.UseTextOptions = true;
		this.teTotal.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far;
		this.teTotal.Properties.DisplayFormat.FormatString = "n2";
		this.teTotal.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
		this.teTotal.Properties.EditFormat.FormatString = "n2";
		this.teTotal.Properties.EditFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
		this.teTotal.Properties.ReadOnly = true;
		this.teTotal.Size = new System.Drawing.Size(917, 20);
		this.teTotal.StyleController = this.layoutControl;
		this.teTotal.TabIndex = 18;
		// 
		// lcgRoot
		// 
		this.lcgRoot.EnableIndentsWithoutBorders = DevExpress.Utils.DefaultBoolean.True;
		this.lcgRoot.GroupBordersVisible = false;
		this.lcgRoot.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.lciProjectNumber,
            this.emptySpaceItem2,
            this.lciProjectName,
            this.emptySpaceItem3,
            this.lcgCosts,
            this.lciTotal,
            this.emptySpaceItem8});
		this.lcgRoot.Name = "Root";
		this.lcgRoot.Padding = new DevExpress.XtraLayout.Utils.Padding(2, 2, 2, 2);
		this.lcgRoot.Size = new System.Drawing.Size(1028, 217);
		this.lcgRoot.TextVisible = false;
		// 
		// lciProjectNumber
		// 
		this.lciProjectNumber.Control = this.teProjectNumber;
		this.lciProjectNumber.Location = new System.Drawing.Point(0, 0);
		this.lciProjectNumber.Name = "lciProjectNumber";
		this.lciProjectNumber.Size = new System.Drawing.Size(212, 24);
		this.lciProjectNumber.Text = "*_Number";
		this.lciProjectNumber.TextSize = new System.Drawing.Size(100, 13);
		// 
		// emptySpaceItem2
		// 
		this.emptySpaceItem2.AllowHotTrack = false;
		this.emptySpaceItem2.Location = new System.Drawing.Point(212, 0);
		this.emptySpaceItem2.Name = "emptySpaceItem2";
		this.emptySpaceItem2.Size = new System.Drawing.Size(812, 24);
		this.emptySpaceItem2.TextSize = new System.Drawing.Size(0, 0);
		// 
		// lciProjectName
		// 
		this.lciProjectName.Control = this.teProjectName;
		this.lciProjectName.Location = new System.Drawing.Point(0, 24);
		this.lciProjectName.Name = "lciProjectName";
		this.lciProjectName.Size = new System.Drawing.Size(537, 24);
		this.lciProjectName.Text = "Project";
		this.lciProjectName.TextSize = new System.Drawing.Size(100, 13);
		// 
		// emptySpaceItem3
		// 
		this.emptySpaceItem3.AllowHotTrack = false;
		this.emptySpaceItem3.Location = new System.Drawing.Point(537, 24);
		this.emptySpaceItem3.Name = "emptySpaceItem3";
		this.emptySpaceItem3.Size = new System.Drawing.Size(487, 24);
		this.emptySpaceItem3.TextSize = new System.Drawing.Size(0, 0);
		// 
		// lcgCosts
		// 
		this.lcgCosts.GroupBordersVisible = false;
		this.lcgCosts.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.lcgRevenue,
            this.lcgThirdParty,
            this.lcgInternal});
		this.lcgCosts.LayoutMode = DevExpress.XtraLayout.Utils.LayoutMode.Table;
		this.lcgCosts.Location = new System.Drawing.Point(0, 48);
		this.lcgCosts.Name = "lcgCosts";
		columnDefinition1.SizeType = System.Windows.Forms.SizeType.Percent;
		columnDefinition1.Width = 34D;
		columnDefinition2.SizeType = System.Windows.Forms.SizeType.Percent;
		columnDefinition2.Width = 34D;
		columnDefinition3.SizeType = System.Windows.Forms.SizeType.Percent;
		columnDefinition3.Width = 32D;
		this.lcgCosts.OptionsTableLayoutGroup.ColumnDefinitions.AddRange(new DevExpress.XtraLayout.ColumnDefinition[] {
            columnDefinition1,
            columnDefinition2,
            columnDefinition3});
		rowDefinition1.Height = 124D;
		rowDefinition1.SizeType = System.Windows.Forms.SizeType.Absolute;
		this.lcgCosts.OptionsTableLayoutGroup.RowDefinitions.AddRange(new DevExpress.XtraLayout.RowDefinition[] {
            rowDefinition1});
		this.lcgCosts.Padding = new DevExpress.XtraLayout.Utils.Padding(0, 0, 0, 0);
		this.lcgCosts.Size = new System.Drawing.Size(1024, 124);
		this.lcgCosts.TextVisible = false;
		// 
		// lcgRevenue
		// 
		this.lcgRevenue.AppearanceGroup.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
		this.lcgRevenue.AppearanceGroup.Options.UseFont = true;
		this.lcgRevenue.GroupBordersVisible = false;
		this.lcgRevenue.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.lciRevenueInvoices,
            this.lciRevenueCreditNotes,
            this.lciRevenueCorrections,
            this.lciRevenueTotal,
            this.sliRevenueGroup});
		this.lcgRevenue.Location = new System.Drawing.Point(0, 0);
		this.lcgRevenue.Name = "lcgRevenue";
		this.lcgRevenue.Padding = new DevExpress.XtraLayout.Utils.Padding(0, 0, 0, 0);
		this.lcgRevenue.Size = new System.Drawing.Size(348, 124);
		this.lcgRevenue.Text = "Revenue";
		// 
		// lciRevenueInvoices
		// 
		this.lciRevenueInvoices.Control = this.teRevenueInvoices;
		this.lciRevenueInvoices.Location = new System.Drawing.Point(0, 24);
		this.lciRevenueInvoices.MaxSize = new System.Drawing.Size(0, 24);
		this.lciRevenueInvoices.MinSize = new System.Drawing.Size(162, 24);
		this.lciRevenueInvoices.Name = "lciRevenueInvoices";
		this.lciRevenueInvoices.Size = new System.Drawing.Size(348, 24);
		this.lciRevenueInvoices.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
		this.lciRevenueInvoices.Text = "Invoices";
		this.lciRevenueInvoices.TextSize = new System.Drawing.Size(100, 13);
		// 
		// lciRevenueCreditNotes
		// 
		this.lciRevenueCreditNotes.Control = this.teRevenueCreditNotes;
		this.lciRevenueCreditNotes.Location = new System.Drawing.Point(0, 48);
		this.lciRevenueCreditNotes.MaxSize = new System.Drawing.Size(0, 24);
		this.lciRevenueCreditNotes.MinSize = new System.Drawing.Size(162, 24);
		this.lciRevenueCreditNotes.Name = "lciRevenueCreditNotes";
		this.lciRevenueCreditNotes.Size = new System.Drawing.Size(348, 24);
		this.lciRevenueCreditNotes.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
		this.lciRevenueCreditNotes.Text = "CreditNotes";
		this.lciRevenueCreditNotes.TextSize = new System.Drawing.Size(100, 13);
		// 
		// lciRevenueCorrections
		// 
		this.lciRevenueCorrections.Control = this.teRevenueCorrections;
		this.lciRevenueCorrections.Location = new System.Drawing.Point(0, 72);
		this.lciRevenueCorrections.MaxSize = new System.Drawing.Size(0, 24);
		this.lciRevenueCorrections.MinSize = new System.Drawing.Size(162, 24);
		this.lciRevenueCorrections.Name = "lciRevenueCorrections";
		this.lciRevenueCorrections.Size = new System.Drawing.Size(348, 24);
		this.lciRevenueCorrections.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
		this.lciRevenueCorrections.Text = "Corrections";
		this.lciRevenueCorrections.TextSize = new System.Drawing.Size(100, 13);
		// 
		// lciRevenueTotal
		// 
		this.lciRevenueTotal.AppearanceItemCaption.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
		this.lciRevenueTotal.AppearanceItemCaption.Options.UseFont = true;
		this.lciRevenueTotal.Control = this.teRevenueTotal;
		this.lciRevenueTotal.Location = new System.Drawing.Point(0, 96);
		this.lciRevenueTotal.MaxSize = new System.Drawing.Size(0, 25);
		this.lciRevenueTotal.MinSize = new System.Drawing.Size(162, 25);
		this.lciRevenueTotal.Name = "lciRevenueTotal";
		this.lciRevenueTotal.Size = new System.Drawing.Size(348, 28);
		this.lciRevenueTotal.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
		this.lciRevenueTotal.Text = "Subtotal";
		this.lciRevenueTotal.TextSize = new System.Drawing.Size(100, 13);
		// 
		// sliRevenueGroup
		// 
		this.sliRevenueGroup.AllowHotTrack = false;
		this.sliRevenueGroup.AppearanceItemCaption.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
		this.sliRevenueGroup.AppearanceItemCaption.Options.UseFont = true;
		this.sliRevenueGroup.Location = new System.Drawing.Point(0, 0);
		this.sliRevenueGroup.MaxSize = new System.Drawing.Size(0, 24);
		this.sliRevenueGroup.MinSize = new System.Drawing.Size(70, 24);
		this.sliRevenueGroup.Name = "sliRevenueGroup";
		this.sliRevenueGroup.Size = new System.Drawing.Size(348, 24);
		this.sliRevenueGroup.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
		this.sliRevenueGroup.Text = "Revenue";
		this.sliRevenueGroup.TextSize = new System.Drawing.Size(100, 13);
		// 
		// lcgThirdParty
		// 
		this.lcgThirdParty.AppearanceGroup.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
		this.lcgThirdParty.AppearanceGroup.Options.UseFont = true;
		this.lcgThirdParty.GroupBordersVisible = false;
		this.lcgThirdParty.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.lciThirdPartyInvoices,
            this.lciThirdPartyCreditNotes,
            this.lciThirdPartyCorrections,
            this.lciThirdPartyTotal,
            this.sliThirdPartyGroup});
		this.lcgThirdParty.Location = new System.Drawing.Point(348, 0);
		this.lcgThirdParty.Name = "lcgThirdParty";
		this.lcgThirdParty.OptionsTableLayoutItem.ColumnIndex = 1;
		this.lcgThirdParty.Padding = new DevExpress.XtraLayout.Utils.Padding(0, 0, 0, 0);
		this.lcgThirdParty.Size = new System.Drawing.Size(348, 124);
		this.lcgThirdParty.Text = "R_External_Costs";
		// 
		// lciThirdPartyInvoices
		// 
		this.lciThirdPartyInvoices.Control = this.teThirdPartyInvoices;
		this.lciThirdPartyInvoices.Location = new System.Drawing.Point(0, 24);
		this.lciThirdPartyInvoices.MaxSize = new System.Drawing.Size(0, 24);
		this.lciThirdPartyInvoices.MinSize = new System.Drawing.Size(162, 24);
		this.lciThirdPartyInvoices.Name = "lciThirdPartyInvoices";
		this.lciThirdPartyInvoices.Size = new System.Drawing.Size(348, 24);
		this.lciThirdPartyInvoices.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
		this.lciThirdPartyInvoices.Text = "Creditors";
		this.lciThirdPartyInvoices.TextSize = new System.Drawing.Size(100, 13);
		// 
		// lciThirdPartyCreditNotes
		// 
		this.lciThirdPartyCreditNotes.Control = this.teThirdPartyCreditNotes;
		this.lciThirdPartyCreditNotes.Location = new System.Drawing.Point(0, 48);
		this.lciThirdPartyCreditNotes.MaxSize = new System.Drawing.Size(0, 24);
		this.lciThirdPartyCreditNotes.MinSize = new System.Drawing.Size(162, 24);
		this.lciThirdPartyCreditNotes.Name = "lciThirdPartyCreditNotes";
		this.lciThirdPartyCreditNotes.Size = new System.Drawing.Size(348, 24);
		this.lciThirdPartyCreditNotes.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
		this.lciThirdPartyCreditNotes.Text = "CreditNotes";
		this.lciThirdPartyCreditNotes.TextSize = new System.Drawing.Size(100, 13);
		// 
		// lciThirdPartyCorrections
		// 
		this.lciThirdPartyCorrections.Control = this.teThirdPartyCorrections;
		this.lciThirdPartyCorrections.Location = new System.Drawing.Point(0, 72);
		this.lciThirdPartyCorrections.MaxSize = new System.Drawing.Size(0, 24);
		this.lciThirdPartyCorrections.MinSize = new System.Drawing.Size(162, 24);
		this.lciThirdPartyCorrections.Name = "lciThirdPartyCorrections";
		this.lciThirdPartyCorrections.Size = new System.Drawing.Size(348, 24);
		this.lciThirdPartyCorrections.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
		this.lciThirdPartyCorrections.Text = "Corrections";
		this.lciThirdPartyCorrections.TextSize = new System.Drawing.Size(100, 13);
		// 
		// lciThirdPartyTotal
		// 
		this.lciThirdPartyTotal.AppearanceItemCaption.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
		this.lciThirdPartyTotal.AppearanceItemCaption.Options.UseFont = true;
		this.lciThirdPartyTotal.Control = this.teThirdPartyTotal;
		this.lciThirdPartyTotal.Location = new System.Drawing.Point(0, 96);
		this.lciThirdPartyTotal.MaxSize = new System.Drawing.Size(0, 25);
		this.lciThirdPartyTotal.MinSize = new System.Drawing.Size(162, 25);
		this.lciThirdPartyTotal.Name = "lciThirdPartyTotal";
		this.lciThirdPartyTotal.Size = new System.Drawing.Size(348, 28);
		this.lciThirdPartyTotal.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
		this.lciThirdPartyTotal.Text = "Subtotal";
		this.lciThirdPartyTotal.TextSize = new System.Drawing.Size(100, 13);
		// 
		// sliThirdPartyGroup
		// 
		this.sliThirdPartyGroup.AllowHotTrack = false;
		this.sliThirdPartyGroup.AppearanceItemCaption.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
		this.sliThirdPartyGroup.AppearanceItemCaption.Options.UseFont = true;
		this.sliThirdPartyGroup.Location = new System.Drawing.Point(0, 0);
		this.sliThirdPartyGroup.MaxSize = new System.Drawing.Size(0, 24);
		this.sliThirdPartyGroup.MinSize = new System.Drawing.Size(90, 24);
		this.sliThirdPartyGroup.Name = "sliThirdPartyGroup";
		this.sliThirdPartyGroup.Size = new System.Drawing.Size(348, 24);
		this.sliThirdPartyGroup.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
		this.sliThirdPartyGroup.Text = "R_External_Costs";
		this.sliThirdPartyGroup.TextSize = new System.Drawing.Size(100, 13);
		// 
		// lcgInternal
		// 
		this.lcgInternal.AppearanceGroup.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
		this.lcgInternal.AppearanceGroup.Options.UseFont = true;
		this.lcgInternal.GroupBordersVisible = false;
		this.lcgInternal.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.lciInternalServices,
            this.lciInternalExpenses,
            this.emptySpaceItem6,
            this.lciInternalTotal,
            this.sliInternalGroup});
		this.lcgInternal.Location = new System.Drawing.Point(696, 0);
		this.lcgInternal.Name = "lcgInternal";
		this.lcgInternal.OptionsTableLayoutItem.ColumnIndex = 2;
		this.lcgInternal.Padding = new DevExpress.XtraLayout.Utils.Padding(0, 0, 0, 0);
		this.lcgInternal.Size = new System.Drawing.Size(328, 124);
		this.lcgInternal.Text = "R_Internal_Costs";
		// 
		// lciInternalServices
		// 
		this.lciInternalServices.Control = this.teInternalServices;
		this.lciInternalServices.Location = new System.Drawing.Point(0, 24);
		this.lciInternalServices.MaxSize = new System.Drawing.Size(0, 24);
		this.lciInternalServices.MinSize = new System.Drawing.Size(162, 24);
		this.lciInternalServices.Name = "lciInternalServices";
		this.lciInternalServices.Size = new System.Drawing.Size(328, 24);
		this.lciInternalServices.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
		this.lciInternalServices.Text = "Services";
		this.lciInternalServices.TextSize = new System.Drawing.Size(100, 13);
		// 
		// lciInternalExpenses
		// 
		this.lciInternalExpenses.Control = this.teInternalExpenses;
		this.lciInternalExpenses.Location = new System.Drawing.Point(0, 48);
		this.lciInternalExpenses.MaxSize = new System.Drawing.Size(0, 24);
		this.lciInternalExpenses.MinSize = new System.Drawing.Size(162, 24);
		this.lciInternalExpenses.Name = "lciInternalExpenses";
		this.lciInternalExpenses.Size = new System.Drawing.Size(328, 24);
		this.lciInternalExpenses.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
		this.lciInternalExpenses.Text = "R_Expense";
		this.lciInternalExpenses.TextSize = new System.Drawing.Size(100, 13);
		// 
		// emptySpaceItem6
		// 
		this.emptySpaceItem6.AllowHotTrack = false;
		this.emptySpaceItem6.Location = new System.Drawing.Point(0, 72);
		this.emptySpaceItem6.MaxSize = new System.Drawing.Size(0, 24);
		this.emptySpaceItem6.MinSize = new System.Drawing.Size(10, 24);
		this.emptySpaceItem6.Name = "emptySpaceItem6";
		this.emptySpaceItem6.Size = new System.Drawing.Size(328, 24);
		this.emptySpaceItem6.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
		this.emptySpaceItem6.TextSize = new System.Drawing.Size(0, 0);
		// 
		// lciInternalTotal
		// 
		this.lciInternalTotal.AppearanceItemCaption.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
		this.lciInternalTotal.AppearanceItemCaption.Options.UseFont = true;
		this.lciInternalTotal.Control = this.teInternalTotal;
		this.lciInternalTotal.Location = new System.Drawing.Point(0, 96);
		this.lciInternalTotal.MaxSize = new System.Drawing.Size(0, 25);
		this.lciInternalTotal.MinSize = new System.Drawing.Size(162, 25);
		this.lciInternalTotal.Name = "lciInternalTotal";
		this.lciInternalTotal.Size = new System.Drawing.Size(328, 28);
		this.lciInternalTotal.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
		this.lciInternalTotal.Text = "Subtotal";
		this.lciInternalTotal.TextSize = new System.Drawing.Size(100, 13);
		// 
		// sliInternalGroup
		// 
		this.sliInternalGroup.AllowHotTrack = false;
		this.sliInternalGroup.AppearanceItemCaption.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
		this.sliInternalGroup.AppearanceItemCaption.Options.UseFont = true;
		this.sliInternalGroup.Location = new System.Drawing.Point(0, 0);
		this.sliInternalGroup.MaxSize = new System.Drawing.Size(0, 24);
		this.sliInternalGroup.MinSize = new System.Drawing.Size(104, 24);
		this.sliInternalGroup.Name = "sliInternalGroup";
		this.sliInternalGroup.Size = new System.Drawing.Size(328, 24);
		this.sliInternalGroup.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
		this.sliInternalGroup.Text = "R_Internal_Costs";
		this.sliInternalGroup.TextSize = new System.Drawing.Size(100, 13);
		// 
		// lciTotal
		// 
		this.lciTotal.AppearanceItemCaption.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
		this.lciTotal.AppearanceItemCaption.Options.UseFont = true;
		this.lciTotal.Control = this.teTotal;
		this.lciTotal.ControlAlignment = System.Drawing.ContentAlignment.MiddleRight;
		this.lciTotal.Location = new System.Drawing.Point(0, 172);
		this.lciTotal.MaxSize = new System.Drawing.Size(0, 24);
		this.lciTotal.MinSize = new System.Drawing.Size(162, 24);
		this.lciTotal.Name = "lciTotal";
		this.lciTotal.Size = new System.Drawing.Size(1024, 24);
		this.lciTotal.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
		this.lciTotal.Text = "R_Net_Gain";
		this.lciTotal.TextSize = new System.Drawing.Size(100, 13);
		this.lciTotal.TrimClientAreaToControl = false;
		// 
		// emptySpaceItem8
		// 
		this.emptySpaceItem8.AllowHotTrack = false;
		this.emptySpaceItem8.Location = new System.Drawing.Point(0, 196);
		this.emptySpaceItem8.Name = "emptySpaceItem8";
		this.emptySpaceItem8.Size = new System.Drawing.Size(1024, 17);
		this.emptySpaceItem8.TextSize = new System.Drawing.Size(0, 0);
		// 
		// emptySpaceItem7
		// 
		this.emptySpaceItem7.AllowHotTrack = false;
		this.emptySpaceItem7.Location = new System.Drawing.Point(0, 0);
		this.emptySpaceItem7.Name = "emptySpaceItem7";
		this.emptySpaceItem7.Size = new System.Drawing.Size(1000, 10);
		this.emptySpaceItem7.TextSize = new System.Drawing.Size(0, 0);
		// 
		// layoutControlGroup1
		// 
		this.layoutControlGroup1.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.emptySpaceItem7});
		this.layoutControlGroup1.Location = new System.Drawing.Point(0, 226);
		this.layoutControlGroup1.Name = "layoutControlGroup1";
		this.layoutControlGroup1.OptionsItemText.TextToControlDistance = 5;
		this.layoutControlGroup1.Size = new System.Drawing.Size(1008, 35);
		// 
		// bindingSource
		// 
		this.bindingSource.DataSource = typeof(Nortavex.Controls.Preview.ProjectContributionMarginInfo);
		// 
		// ProjectContributionMarginControl
		// 
		this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
		this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		this.Controls.Add(this.layoutControl);
		this.Name = "ProjectContributionMarginControl";
		this.Size = new System.Drawing.Size(1028, 217);
		((System.ComponentModel.ISupportInitialize)(this.layoutControl)).EndInit();
		this.layoutControl.ResumeLayout(false);
		((System.ComponentModel.ISupportInitialize)(this.teProjectName.Properties)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.teProjectNumber.Properties)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.teRevenueInvoices.Properties)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.teThirdPartyInvoices.Properties)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.teRevenueCreditNotes.Properties)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.teRevenueCorrections.Properties)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.teRevenueTotal.Properties)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.teThirdPartyCreditNotes.Properties)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.teThirdPartyCorrections.Properties)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.teThirdPartyTotal.Properties)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.teInternalServices.Properties)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.teInternalExpenses.Properties)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.teInternalTotal.Properties)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.teTotal.Properties)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.lcgRoot)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.lciProjectNumber)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.emptySpaceItem2)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.lciProjectName)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.emptySpaceItem3)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.lcgCosts)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.lcgRevenue)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.lciRevenueInvoices)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.lciRevenueCreditNotes)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.lciRevenueCorrections)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.lciRevenueTotal)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.sliRevenueGroup)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.lcgThirdParty)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.lciThirdPartyInvoices)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.lciThirdPartyCreditNotes)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.lciThirdPartyCorrections)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.lciThirdPartyTotal)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.sliThirdPartyGroup)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.lcgInternal)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.lciInternalServices)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.lciInternalExpenses)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.emptySpaceItem6)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.lciInternalTotal)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.sliInternalGroup)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.lciTotal)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.emptySpaceItem8)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.emptySpaceItem7)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.layoutControlGroup1)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.bindingSource)).EndInit();
		this.ResumeLayout(false);

	}
	#endregion

	/// <summary>
	/// Created first in InitializeComponent and passed to the BindingSource constructor, which is
	/// how the binding source comes to be owned by it.
	/// </summary>
	private System.ComponentModel.IContainer components;
	/// <summary>
	/// Fills the control with customization turned off. Its disabled-control and disabled-item fore
	/// colours are black, so the disabled editors stay readable instead of greyed out.
	/// </summary>
	private DevExpress.XtraLayout.LayoutControl layoutControl;
	private DevExpress.XtraLayout.LayoutControlGroup lcgRoot;
	private DevExpress.XtraEditors.TextEdit teProjectNumber;
	private DevExpress.XtraLayout.LayoutControlItem lciProjectNumber;
	private DevExpress.XtraLayout.EmptySpaceItem emptySpaceItem2;
	private DevExpress.XtraEditors.TextEdit teProjectName;
	private DevExpress.XtraLayout.LayoutControlItem lciProjectName;
	private DevExpress.XtraLayout.EmptySpaceItem emptySpaceItem3;
	/// <summary>
	/// Every editor binds to this source, and its DataSource is either the current model or the
	/// model type as a placeholder.
	/// </summary>
	private System.Windows.Forms.BindingSource bindingSource;
	/// <summary>
	/// Table group whose three columns take 34, 34 and 32 percent of the width, holding revenue,
	/// external costs and internal costs side by side.
	/// </summary>
	private LayoutControlGroup lcgCosts;
	/// <summary>
	/// Stacks a 24-pixel heading, three 24-pixel rows and a 28-pixel subtotal. That adds up to 124,
	/// which fills the absolute row height of lcgCosts exactly, so adding a row here means raising
	/// that row height too.
	/// </summary>
	private LayoutControlGroup lcgRevenue;
	private DevExpress.XtraEditors.TextEdit teRevenueInvoices;
	private DevExpress.XtraEditors.TextEdit teThirdPartyInvoices;
	private LayoutControlItem lciRevenueInvoices;
	private LayoutControlGroup lcgThirdParty;
	private LayoutControlItem lciThirdPartyInvoices;
	private DevExpress.XtraEditors.TextEdit teRevenueCreditNotes;
	private LayoutControlItem lciRevenueCreditNotes;
	private DevExpress.XtraEditors.TextEdit teRevenueCorrections;
	private LayoutControlItem lciRevenueCorrections;
	private DevExpress.XtraEditors.TextEdit teRevenueTotal;
	private LayoutControlItem lciRevenueTotal;
	private DevExpress.XtraEditors.TextEdit teThirdPartyCreditNotes;
	private LayoutControlItem lciThirdPartyCreditNotes;
	private DevExpress.XtraEditors.TextEdit teThirdPartyCorrections;
	private LayoutControlItem lciThirdPartyCorrections;
	private DevExpress.XtraEditors.TextEdit teThirdPartyTotal;
	private LayoutControlItem lciThirdPartyTotal;
	private LayoutControlGroup lcgInternal;
	private DevExpress.XtraEditors.TextEdit teInternalServices;
	private LayoutControlItem lciInternalServices;
	private DevExpress.XtraEditors.TextEdit teInternalExpenses;
	private LayoutControlItem lciInternalExpenses;
	private DevExpress.XtraEditors.TextEdit teInternalTotal;
	private EmptySpaceItem emptySpaceItem6;
	private LayoutControlItem lciInternalTotal;
	private EmptySpaceItem emptySpaceItem7;
	private LayoutControlGroup layoutControlGroup1;
	/// <summary>
	/// Its width of 917 is the 1024-pixel row less the caption area, and lciTotal places it
	/// MiddleRight without trimming its client area.
	/// </summary>
	private DevExpress.XtraEditors.TextEdit teTotal;
	private LayoutControlItem lciTotal;
	private EmptySpaceItem emptySpaceItem8;
	/// <summary>
	/// The column headings are these bold label items rather than the captions of the column
	/// groups, which is why Init translates them one by one.
	/// </summary>
	private SimpleLabelItem sliRevenueGroup;
	private SimpleLabelItem sliThirdPartyGroup;
	private SimpleLabelItem sliInternalGroup;
}
