namespace Nortavex.Controls.Preview.AccountStatement
{
    using System;
    using DevExpress.XtraEditors;
    using DevExpress.XtraGrid;
    using DevExpress.XtraGrid.Columns;
    using DevExpress.XtraGrid.Views.Grid;
    using DevExpress.XtraLayout;

    partial class AccountStatementControl
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code
        private System.Windows.Forms.BindingSource bsModel;
        private System.Windows.Forms.BindingSource bsItems;
        private DevExpress.XtraLayout.LayoutControl layoutControl;
        private DevExpress.XtraLayout.LayoutControlGroup lcgRoot;
        private DevExpress.XtraEditors.TextEdit teMessageId;
        private DevExpress.XtraLayout.LayoutControlItem lciMessageId;
        private DevExpress.XtraEditors.TextEdit teDate;
        private DevExpress.XtraLayout.LayoutControlItem lciDate;
        private DevExpress.XtraGrid.GridControl gcPositions;
        private DevExpress.XtraGrid.Views.Grid.GridView gvPositions;
        private DevExpress.XtraGrid.Columns.GridColumn colPos;
        private DevExpress.XtraGrid.Columns.GridColumn colFinancialAccountCurrency;
        private DevExpress.XtraGrid.Columns.GridColumn colCurrency;
        private DevExpress.XtraGrid.Columns.GridColumn colRate;
        private DevExpress.XtraGrid.Columns.GridColumn colDate;
        private DevExpress.XtraGrid.Columns.GridColumn colValueDate;
        private DevExpress.XtraGrid.Columns.GridColumn colCode;
        private DevExpress.XtraGrid.Columns.GridColumn colBankTransactionCode;
        private DevExpress.XtraGrid.Columns.GridColumn colStatus;
        private DevExpress.XtraGrid.Columns.GridColumn colError;
        private DevExpress.XtraGrid.Columns.GridColumn colCreditorDocument;
        private DevExpress.XtraGrid.Columns.GridColumn colDebtorDocument;
        private DevExpress.XtraGrid.Columns.GridColumn colFinancialStatement;
        private DevExpress.XtraGrid.Columns.GridColumn colFinancialDocument;
        private DevExpress.XtraGrid.Columns.GridColumn colDebit;
        private DevExpress.XtraGrid.Columns.GridColumn colCredit;
        private DevExpress.XtraGrid.Columns.GridColumn colCounterParty;
        private DevExpress.XtraEditors.TextEdit teBank;
        private DevExpress.XtraLayout.LayoutControlGroup lcgPositions;
        private DevExpress.XtraLayout.LayoutControlItem layoutControlItem2;
        private DevExpress.XtraLayout.SimpleLabelItem sliPositions;
        private DevExpress.XtraLayout.LayoutControlGroup lcgGeneral;
        private DevExpress.XtraLayout.LayoutControlItem lciBank;
        private DevExpress.XtraEditors.TextEdit teOpeningBalance;
        private DevExpress.XtraLayout.LayoutControlItem lciOpeningBalance;
        private DevExpress.XtraEditors.TextEdit teClosingBalance;
        private DevExpress.XtraLayout.LayoutControlItem lciClosingBalance;
        private DevExpress.XtraLayout.EmptySpaceItem emptySpaceItem1;
        private DevExpress.XtraEditors.SimpleButton sbGeneralExpanded;
        private DevExpress.XtraLayout.LayoutControlGroup lcgGeneralGroup;
        private DevExpress.XtraLayout.LayoutControlItem layoutControlItem1;
        private DevExpress.XtraLayout.SimpleLabelItem sliGeneral;

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.bsModel = new System.Windows.Forms.BindingSource(this.components);
            this.bsItems = new System.Windows.Forms.BindingSource(this.components);
            this.layoutControl = new DevExpress.XtraLayout.LayoutControl();
            this.gcPositions = new GridControl();
            this.gvPositions = new GridView();
            this.colPos = new GridColumn();
            this.colFinancialAccountCurrency = new GridColumn();
            this.colCurrency = new GridColumn();
            this.colRate = new GridColumn();
            this.colDate = new GridColumn();
            this.colValueDate = new GridColumn();
            this.colCode = new GridColumn();
            this.colBankTransactionCode = new GridColumn();
            this.colStatus = new GridColumn();
            this.colError = new GridColumn();
            this.colCreditorDocument = new GridColumn();
            this.colDebtorDocument = new GridColumn();
            this.colFinancialDocument = new GridColumn();
            this.colDebit = new GridColumn();
            this.colCredit = new GridColumn();
            this.colCounterParty = new GridColumn();
            this.teMessageId = new DevExpress.XtraEditors.TextEdit();
            this.teDate = new DevExpress.XtraEditors.TextEdit();
            this.teBank = new DevExpress.XtraEditors.TextEdit();
            this.teOpeningBalance = new DevExpress.XtraEditors.TextEdit();
            this.teClosingBalance = new DevExpress.XtraEditors.TextEdit();
            this.sbGeneralExpanded = new DevExpress.XtraEditors.SimpleButton();
            this.lcgRoot = new DevExpress.XtraLayout.LayoutControlGroup();
            this.lcgPositions = new DevExpress.XtraLayout.LayoutControlGroup();
            this.layoutControlItem2 = new DevExpress.XtraLayout.LayoutControlItem();
            this.sliPositions = new DevExpress.XtraLayout.SimpleLabelItem();
            this.lcgGeneral = new DevExpress.XtraLayout.LayoutControlGroup();
            this.lciBank = new DevExpress.XtraLayout.LayoutControlItem();
            this.lciDate = new DevExpress.XtraLayout.LayoutControlItem();
            this.lciMessageId = new DevExpress.XtraLayout.LayoutControlItem();
            this.lciOpeningBalance = new DevExpress.XtraLayout.LayoutControlItem();
            this.lciClosingBalance = new DevExpress.XtraLayout.LayoutControlItem();
            this.emptySpaceItem1 = new DevExpress.XtraLayout.EmptySpaceItem();
            this.lcgGeneralGroup = new DevExpress.XtraLayout.LayoutControlGroup();
            this.layoutControlItem1 = new DevExpress.XtraLayout.LayoutControlItem();
            this.sliGeneral = new DevExpress.XtraLayout.SimpleLabelItem();
            this.colFinancialStatement = new GridColumn();
            ((System.ComponentModel.ISupportInitialize)(this.bsModel)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.bsItems)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControl)).BeginInit();
            this.layoutControl.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.gcPositions)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.gvPositions)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.teMessageId.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.teDate.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.teBank.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.teOpeningBalance.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.teClosingBalance.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgRoot)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgPositions)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControlItem2)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.sliPositions)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgGeneral)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciBank)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciDate)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciMessageId)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciOpeningBalance)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciClosingBalance)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.emptySpaceItem1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgGeneralGroup)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControlItem1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.sliGeneral)).BeginInit();
            this.SuspendLayout();
            // 
            // bsModel
            // 
            this.bsModel.DataSource = typeof(AccountStatementModel);
            // 
            // bsItems
            // 
            this.bsItems.DataSource = typeof(FinancialStatementItemModel);
            // 
            // layoutControl
            // 
            this.layoutControl.AllowCustomization = false;
            this.layoutControl.Appearance.ControlDisabled.ForeColor = System.Drawing.Color.Black;
            this.layoutControl.Appearance.ControlDisabled.Options.UseForeColor = true;
            this.layoutControl.Appearance.DisabledLayoutItem.ForeColor = System.Drawing.Color.Black;
            this.layoutControl.Appearance.DisabledLayoutItem.Options.UseForeColor = true;
            this.layoutControl.Controls.Add(this.gcPositions);
            this.layoutControl.Controls.Add(this.teMessageId);
            this.layoutControl.Controls.Add(this.teDate);
            this.layoutControl.Controls.Add(this.teBank);
            this.layoutControl.Controls.Add(this.teOpeningBalance);
            this.layoutControl.Controls.Add(this.teClosingBalance);
            this.layoutControl.Controls.Add(this.sbGeneralExpanded);
            this.layoutControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.layoutControl.Location = new System.Drawing.Point(0, 0);
            this.layoutControl.Name = "layoutControl";
            this.layoutControl.OptionsView.EnableIndentsInGroupsWithoutBorders = true;
            this.layoutControl.Root = this.lcgRoot;
            this.layoutControl.Size = new System.Drawing.Size(614, 357);
            this.layoutControl.TabIndex = 0;
            this.layoutControl.Text = "layoutControl1";
            // 
            // gcPositions
            // 
            this.gcPositions.DataSource = this.bsItems;
            this.gcPositions.Location = new System.Drawing.Point(7, 129);
            this.gcPositions.MainView = this.gvPositions;
            this.gcPositions.Name = "gcPositions";
            this.gcPositions.Size = new System.Drawing.Size(600, 221);
            this.gcPositions.TabIndex = 7;
            this.gcPositions.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] { this.gvPositions });
            // 
            // gvPositions
            // 
            this.gvPositions.Columns.AddRange(new DevExpress.XtraGrid.Columns.GridColumn[] {
            this.colPos,
            this.colFinancialAccountCurrency,
            this.colCurrency,
            this.colRate,
            this.colDate,
            this.colValueDate,
            this.colCode,
            this.colBankTransactionCode,
            this.colStatus,
            this.colError,
            this.colCreditorDocument,
            this.colDebtorDocument,
            this.colFinancialDocument,
            this.colFinancialStatement,
            this.colDebit,
            this.colCredit,
            this.colCounterParty});
            this.gvPositions.GridControl = this.gcPositions;
            this.gvPositions.Name = "gvPositions";
            this.gvPositions.OptionsBehavior.Editable = false;
            this.gvPositions.OptionsBehavior.ReadOnly = true;
            this.gvPositions.OptionsView.ShowGroupPanel = false;
            // 
            // colPos
            // 
            this.colPos.Caption = "Pos";
            this.colPos.FieldName = "Pos";
            this.colPos.Name = "colPos";
            this.colPos.Visible = true;
            this.colPos.VisibleIndex = 0;
            // 
            // colFinancialAccountCurrency
            // 
            this.colFinancialAccountCurrency.Caption = "FinancialAccountCurrency";
            this.colFinancialAccountCurrency.FieldName = "FinancialAccountCurrency";
            this.colFinancialAccountCurrency.Name = "colFinancialAccountCurrency";
            this.colFinancialAccountCurrency.Visible = true;
            this.colFinancialAccountCurrency.VisibleIndex = 1;
            // 
            // colCurrency
            // 
            this.colCurrency.Caption = "*_Currency_ID";
            this.colCurrency.FieldName = "Currency";
            this.colCurrency.Name = "colCurrency";
            this.colCurrency.Visible = true;
            this.colCurrency.VisibleIndex = 2;
            // 
            // colRate
            // 
            this.colRate.Caption = "*_CurrencyRate";
            this.colRate.DisplayFormat.FormatString = "n2";
            this.colRate.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
            this.colRate.FieldName = "Rate";
            this.colRate.Name = "colRate";
            this.colRate.Visible = true;
            this.colRate.VisibleIndex = 3;
            // 
            // colDate
            // 
            this.colDate.Caption = "*Date";
            this.colDate.DisplayFormat.FormatString = "d";
            this.colDate.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime;
            this.colDate.FieldName = "Date";
            this.colDate.Name = "colDate";
            this.colDate.Visible = true;
            this.colDate.VisibleIndex = 4;
            // 
            // colValueDate
            // 
            this.colValueDate.Caption = "ValueDate";
            this.colValueDate.DisplayFormat.FormatString = "d";
            this.colValueDate.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime;
            this.colValueDate.FieldName = "ValueDate";
            this.colValueDate.Name = "colValueDate";
            this.colValueDate.Visible = true;
            this.colValueDate.VisibleIndex = 5;
            // 
            // colCode
            // 
            this.colCode.FieldName = "Code";
            this.colCode.Name = "colCode";
            this.colCode.Visible = true;
            this.colCode.VisibleIndex = 6;
            // 
            // colBankTransactionCode
            // 
            this.colBankTransactionCode.FieldName = "BankTransactionCode";
            this.colBankTransactionCode.Name = "colBankTransactionCode";
            this.colBankTransactionCode.Visible = true;
            this.colBankTransactionCode.VisibleIndex = 6;
            // 
            // colStatus
            // 
            this.colStatus.FieldName = "Status";
            this.colStatus.Name = "colStatus";
            this.colStatus.Visible = true;
            this.colStatus.VisibleIndex = 7;
            // 
            // colError
            // 
            this.colError.Caption = "ErrorMessage";
            this.colError.FieldName = "Error";
            this.colError.Name = "colError";
            this.colError.Visible = true;
            this.colError.VisibleIndex = 8;
            // 
            // colCreditorDocument
            // 
            this.colCreditorDocument.AppearanceCell.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Underline);
            this.colCreditorDocument.AppearanceCell.Options.UseFont = true;
            this.colCreditorDocument.Caption = "CredVoucher";
            this.colCreditorDocument.FieldName = "CreditorDocument";
            this.colCreditorDocument.Name = "colCreditorDocument";
            this.colCreditorDocument.Visible = true;
            this.colCreditorDocument.VisibleIndex = 9;
            // 
            // colDebtorDocument
            // 
            this.colDebtorDocument.AppearanceCell.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Underline);
            this.colDebtorDocument.AppearanceCell.Options.UseFont = true;
            this.colDebtorDocument.Caption = "DebVoucher";
            this.colDebtorDocument.FieldName = "DebtorDocument";
            this.colDebtorDocument.Name = "colDebtorDocument";
            this.colDebtorDocument.Visible = true;
            this.colDebtorDocument.VisibleIndex = 10;
            // 
            // colFinancialDocument
            // 
            this.colFinancialDocument.AppearanceCell.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Underline);
            this.colFinancialDocument.AppearanceCell.Options.UseFont = true;
            this.colFinancialDocument.Caption = "*FinancialDocument_ID";
            this.colFinancialDocument.FieldName = "FinancialDocument";
            this.colFinancialDocument.Name = "colFinancialDocument";
            this.colFinancialDocument.Visible = true;
            this.colFinancialDocument.VisibleIndex = 11;
            // 
            // colDebit
            // 
            this.colDebit.Caption = "Debit";
            this.colDebit.DisplayFormat.FormatString = "n2";
            this.colDebit.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
            this.colDebit.FieldName = "Debit";
            this.colDebit.Name = "colDebit";
            this.colDebit.Visible = true;
            this.colDebit.VisibleIndex = 13;
            // 
            // colCredit
            // 
            this.colCredit.Caption = "Credit";
            this.colCredit.DisplayFormat.FormatString = "n2";
            this.colCredit.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
            this.colCredit.FieldName = "Credit";
            this.colCredit.Name = "colCredit";
            this.colCredit.Visible = true;
            this.colCredit.VisibleIndex = 14;
            // 
            // colCounterParty
            // 
            this.colCounterParty.Caption = "CounterParty";
            this.colCounterParty.FieldName = "CounterParty";
            this.colCounterParty.Name = "colCounterParty";
            this.colCounterParty.Visible = true;
            this.colCounterParty.VisibleIndex = 15;
            // 
            // teMessageId
            // 
            this.teMessageId.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bsModel, "MessageId", true));
            this.teMessageId.Enabled = false;
            this.teMessageId.Location = new System.Drawing.Point(98, 30);
            this.teMessageId.Name = "teMessageId";
            this.teMessageId.Properties.ReadOnly = true;
            this.teMessageId.Size = new System.Drawing.Size(133, 20);
            this.teMessageId.StyleController = this.layoutControl;
            this.teMessageId.TabIndex = 4;
            // 
            // teDate
            // 
            this.teDate.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bsModel, "Date", true));
            this.teDate.Enabled = false;
            this.teDate.Location = new System.Drawing.Point(98, 54);
            this.teDate.Name = "teDate";
            this.teDate.Properties.DisplayFormat.FormatString = "d";
            this.teDate.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime;
            this.teDate.Properties.EditFormat.FormatString = "d";
            this.teDate.Properties.EditFormat.FormatType = DevExpress.Utils.FormatType.DateTime;
            this.teDate.Properties.ReadOnly = true;
            this.teDate.Size = new System.Drawing.Size(133, 20);
            this.teDate.StyleController = this.layoutControl;
            this.teDate.TabIndex = 5;
            // 
            // teBank
            // 
            this.teBank.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bsModel, "Bank", true));
            this.teBank.Enabled = false;
            this.teBank.Location = new System.Drawing.Point(98, 78);
            this.teBank.Name = "teBank";
            this.teBank.Properties.ReadOnly = true;
            this.teBank.Size = new System.Drawing.Size(512, 20);
            this.teBank.StyleController = this.layoutControl;
            this.teBank.TabIndex = 6;
            // 
            // teOpeningBalance
            // 
            this.teOpeningBalance.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bsModel, "OpeningBalance", true));
            this.teOpeningBalance.Enabled = false;
            this.teOpeningBalance.Location = new System.Drawing.Point(429, 30);
            this.teOpeningBalance.Name = "teOpeningBalance";
            this.teOpeningBalance.Properties.DisplayFormat.FormatString = "n2";
            this.teOpeningBalance.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
            this.teOpeningBalance.Properties.EditFormat.FormatString = "n2";
            this.teOpeningBalance.Properties.EditFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
            this.teOpeningBalance.Properties.ReadOnly = true;
            this.teOpeningBalance.Size = new System.Drawing.Size(181, 20);
            this.teOpeningBalance.StyleController = this.layoutControl;
            this.teOpeningBalance.TabIndex = 8;
            // 
            // teClosingBalance
            // 
            this.teClosingBalance.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bsModel, "ClosingBalance", true));
            this.teClosingBalance.Enabled = false;
            this.teClosingBalance.Location = new System.Drawing.Point(429, 54);
            this.teClosingBalance.Name = "teClosingBalance";
            this.teClosingBalance.Properties.DisplayFormat.FormatString = "n2";
            this.teClosingBalance.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
            this.teClosingBalance.Properties.EditFormat.FormatString = "n2";
            this.teClosingBalance.Properties.EditFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
            this.teClosingBalance.Properties.ReadOnly = true;
            this.teClosingBalance.Size = new System.Drawing.Size(181, 20);
            this.teClosingBalance.StyleController = this.layoutControl;
            this.teClosingBalance.TabIndex = 9;
            // 
            // sbGeneralExpanded
            // 
            this.sbGeneralExpanded.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter;
            this.sbGeneralExpanded.Location = new System.Drawing.Point(586, 4);
            this.sbGeneralExpanded.Name = "sbGeneralExpanded";
            this.sbGeneralExpanded.Size = new System.Drawing.Size(24, 22);
            this.sbGeneralExpanded.StyleController = this.layoutControl;
            this.sbGeneralExpanded.TabIndex = 12;
            this.sbGeneralExpanded.Text = "˅";
            this.sbGeneralExpanded.Click += new System.EventHandler(this.GeneralExpandedClick);
            // 
            // lcgRoot
            // 
            this.lcgRoot.EnableIndentsWithoutBorders = DevExpress.Utils.DefaultBoolean.True;
            this.lcgRoot.GroupBordersVisible = false;
            this.lcgRoot.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.lcgPositions,
            this.lcgGeneral,
            this.lcgGeneralGroup});
            this.lcgRoot.Name = "lcgRoot";
            this.lcgRoot.Padding = new DevExpress.XtraLayout.Utils.Padding(2, 2, 2, 2);
            this.lcgRoot.Size = new System.Drawing.Size(614, 357);
            this.lcgRoot.TextVisible = false;
            // 
            // lcgPositions
            // 
            this.lcgPositions.GroupBordersVisible = false;
            this.lcgPositions.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.layoutControlItem2,
            this.sliPositions});
            this.lcgPositions.Location = new System.Drawing.Point(0, 98);
            this.lcgPositions.Name = "lcgPositions";
            this.lcgPositions.Padding = new DevExpress.XtraLayout.Utils.Padding(1, 1, 1, 1);
            this.lcgPositions.Size = new System.Drawing.Size(610, 255);
            this.lcgPositions.Text = "Positions";
            // 
            // layoutControlItem2
            // 
            this.layoutControlItem2.Control = this.gcPositions;
            this.layoutControlItem2.Location = new System.Drawing.Point(0, 24);
            this.layoutControlItem2.Name = "layoutControlItem2";
            this.layoutControlItem2.Size = new System.Drawing.Size(604, 225);
            this.layoutControlItem2.TextSize = new System.Drawing.Size(0, 0);
            this.layoutControlItem2.TextVisible = false;
            // 
            // sliPositions
            // 
            this.sliPositions.AllowHotTrack = false;
            this.sliPositions.Location = new System.Drawing.Point(0, 0);
            this.sliPositions.MaxSize = new System.Drawing.Size(0, 24);
            this.sliPositions.MinSize = new System.Drawing.Size(72, 24);
            this.sliPositions.Name = "sliPositions";
            this.sliPositions.Size = new System.Drawing.Size(604, 24);
            this.sliPositions.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
            this.sliPositions.Text = "Positions";
            this.sliPositions.TextSize = new System.Drawing.Size(91, 13);
            // 
            // lcgGeneral
            // 
            this.lcgGeneral.EnableIndentsWithoutBorders = DevExpress.Utils.DefaultBoolean.True;
            this.lcgGeneral.ExpandButtonVisible = true;
            this.lcgGeneral.GroupBordersVisible = false;
            this.lcgGeneral.HeaderButtonsLocation = DevExpress.Utils.GroupElementLocation.AfterText;
            this.lcgGeneral.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.lciBank,
            this.lciDate,
            this.lciMessageId,
            this.lciOpeningBalance,
            this.lciClosingBalance,
            this.emptySpaceItem1});
            this.lcgGeneral.Location = new System.Drawing.Point(0, 26);
            this.lcgGeneral.Name = "lcgGeneral";
            this.lcgGeneral.Padding = new DevExpress.XtraLayout.Utils.Padding(0, 0, 0, 0);
            this.lcgGeneral.Size = new System.Drawing.Size(610, 72);
            this.lcgGeneral.Spacing = new DevExpress.XtraLayout.Utils.Padding(0, 0, 0, 0);
            this.lcgGeneral.Text = "General";
            // 
            // lciBank
            // 
            this.lciBank.Control = this.teBank;
            this.lciBank.Location = new System.Drawing.Point(0, 48);
            this.lciBank.Name = "lciBank";
            this.lciBank.Size = new System.Drawing.Size(610, 24);
            this.lciBank.Text = "*_BankAccount_ID";
            this.lciBank.TextSize = new System.Drawing.Size(91, 13);
            // 
            // lciDate
            // 
            this.lciDate.Control = this.teDate;
            this.lciDate.Location = new System.Drawing.Point(0, 24);
            this.lciDate.Name = "lciDate";
            this.lciDate.Size = new System.Drawing.Size(231, 24);
            this.lciDate.Text = "*_Date";
            this.lciDate.TextSize = new System.Drawing.Size(91, 13);
            // 
            // lciMessageId
            // 
            this.lciMessageId.Control = this.teMessageId;
            this.lciMessageId.Location = new System.Drawing.Point(0, 0);
            this.lciMessageId.Name = "lciMessageId";
            this.lciMessageId.Size = new System.Drawing.Size(231, 24);
            this.lciMessageId.Text = "MessageId";
            this.lciMessageId.TextSize = new System.Drawing.Size(91, 13);
            // 
            // lciOpeningBalance
            // 
            this.lciOpeningBalance.Control = this.teOpeningBalance;
            this.lciOpeningBalance.Location = new System.Drawing.Point(331, 0);
            this.lciOpeningBalance.Name = "lciOpeningBalance";
            this.lciOpeningBalance.Size = new System.Drawing.Size(279, 24);
            this.lciOpeningBalance.Text = "*_OpeningBalance";
            this.lciOpeningBalance.TextSize = new System.Drawing.Size(91, 13);
            // 
            // lciClosingBalance
            // 
            this.lciClosingBalance.Control = this.teClosingBalance;
            this.lciClosingBalance.Location = new System.Drawing.Point(331, 24);
            this.lciClosingBalance.Name = "lciClosingBalance";
            this.lciClosingBalance.Size = new System.Drawing.Size(279, 24);
            this.lciClosingBalance.Text = "*_ClosingBalance";
            this.lciClosingBalance.TextSize = new System.Drawing.Size(91, 13);
            // 
            // emptySpaceItem1
            // 
            this.emptySpaceItem1.AllowHotTrack = false;
            this.emptySpaceItem1.Location = new System.Drawing.Point(231, 0);
            this.emptySpaceItem1.Name = "emptySpaceItem1";
            this.emptySpaceItem1.Size = new System.Drawing.Size(100, 48);
            this.emptySpaceItem1.TextSize = new System.Drawing.Size(0, 0);
            // 
            // lcgGeneralGroup
            // 
            this.lcgGeneralGroup.CustomizationFormText = "lcgGeneralGroup";
            this.lcgGeneralGroup.GroupBordersVisible = false;
            this.lcgGeneralGroup.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.layoutControlItem1,
            this.sliGeneral});
            this.lcgGeneralGroup.Location = new System.Drawing.Point(0, 0);
            this.lcgGeneralGroup.Name = "lcgGeneralGroup";
            this.lcgGeneralGroup.Padding = new DevExpress.XtraLayout.Utils.Padding(0, 0, 0, 0);
            this.lcgGeneralGroup.Size = new System.Drawing.Size(610, 26);
            this.lcgGeneralGroup.Spacing = new DevExpress.XtraLayout.Utils.Padding(0, 0, 0, 0);
            // 
            // layoutControlItem1
            // 
            this.layoutControlItem1.Control = this.sbGeneralExpanded;
            this.layoutControlItem1.CustomizationFormText = "layoutControlItem1";
            this.layoutControlItem1.Location = new System.Drawing.Point(582, 0);
            this.layoutControlItem1.MaxSize = new System.Drawing.Size(28, 26);
            this.layoutControlItem1.MinSize = new System.Drawing.Size(28, 26);
            this.layoutControlItem1.Name = "layoutControlItem1";
            this.layoutControlItem1.Size = new System.Drawing.Size(28, 26);
            this.layoutControlItem1.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
            this.layoutControlItem1.TextSize = new System.Drawing.Size(0, 0);
            this.layoutControlItem1.TextVisible = false;
            // 
            // sliGeneral
            // 
            this.sliGeneral.AllowHotTrack = false;
            this.sliGeneral.CustomizationFormText = "General";
            this.sliGeneral.Location = new System.Drawing.Point(0, 0);
            this.sliGeneral.MaxSize = new System.Drawing.Size(0, 24);
            this.sliGeneral.MinSize = new System.Drawing.Size(60, 24);
            this.sliGeneral.Name = "sliGeneral";
            this.sliGeneral.Size = new System.Drawing.Size(582, 26);
            this.sliGeneral.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
            this.sliGeneral.Text = "General";
            this.sliGeneral.TextSize = new System.Drawing.Size(91, 13);
            // 
            // colFinancialStatement
            // 
            this.colFinancialStatement.AppearanceCell.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Underline);
            this.colFinancialStatement.AppearanceCell.Options.UseFont = true;
            this.colFinancialStatement.Caption = "BusinessObject_6d2774a1-828c-42cb-b27c-9014dc62108e";
            this.colFinancialStatement.FieldName = "FinancialStatement";
            this.colFinancialStatement.Name = "colFinancialStatement";
            this.colFinancialStatement.Visible = true;
            this.colFinancialStatement.VisibleIndex = 12;
            // 
            // AccountStatementControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.layoutControl);
            this.Name = "AccountStatementControl";
            this.Size = new System.Drawing.Size(614, 357);
            ((System.ComponentModel.ISupportInitialize)(this.bsModel)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.bsItems)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControl)).EndInit();
            this.layoutControl.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.gcPositions)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.gvPositions)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.teMessageId.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.teDate.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.teBank.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.teOpeningBalance.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.teClosingBalance.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgRoot)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgPositions)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControlItem2)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.sliPositions)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgGeneral)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciBank)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciDate)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciMessageId)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciOpeningBalance)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciClosingBalance)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.emptySpaceItem1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgGeneralGroup)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControlItem1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.sliGeneral)).EndInit();
            this.ResumeLayout(false);

        }
        #endregion
    }
}
