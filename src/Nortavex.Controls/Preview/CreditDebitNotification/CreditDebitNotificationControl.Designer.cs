namespace Nortavex.Controls.Preview.CreditDebitNotification
{
    partial class CreditDebitNotificationControl
    {
        /// <summary> 
        /// Обязательная переменная конструктора.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.BindingSource bsModel;
        private DevExpress.XtraLayout.LayoutControl layoutControl;
        private DevExpress.XtraLayout.LayoutControlGroup lcgRoot;

        /// <summary> 
        /// Освободить все используемые ресурсы.
        /// </summary>
        /// <param name="disposing">истинно, если управляемый ресурс должен быть удален; иначе ложно.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Код, автоматически созданный конструктором компонентов

        /// <summary> 
        /// Требуемый метод для поддержки конструктора — не изменяйте 
        /// содержимое этого метода с помощью редактора кода.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.layoutControl = new DevExpress.XtraLayout.LayoutControl();
            this.gcPositions = new DevExpress.XtraGrid.GridControl();
            this.bsItems = new System.Windows.Forms.BindingSource(this.components);
            this.gvPositions = new DevExpress.XtraGrid.Views.Grid.GridView();
            this.colPos = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colFinancialAccountCurrency = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colCurrency = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colRate = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colDate = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colValueDate = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colCode = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colBankTransactionCode = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colStatus = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colError = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colCreditorDocument = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colDebtorDocument = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colFinancialDocument = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colDebit = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colCredit = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colInformation = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colCounterParty = new DevExpress.XtraGrid.Columns.GridColumn();
            this.teMessageId = new DevExpress.XtraEditors.TextEdit();
            this.bsModel = new System.Windows.Forms.BindingSource(this.components);
            this.teDate = new DevExpress.XtraEditors.TextEdit();
            this.teStatus = new DevExpress.XtraEditors.TextEdit();
            this.teBank = new DevExpress.XtraEditors.TextEdit();
            this.teAmount = new DevExpress.XtraEditors.TextEdit();
            this.teCount = new DevExpress.XtraEditors.TextEdit();
            this.teCurrency = new DevExpress.XtraEditors.TextEdit();
            this.sbGeneralExpanded = new DevExpress.XtraEditors.SimpleButton();
            this.lcgRoot = new DevExpress.XtraLayout.LayoutControlGroup();
            this.lcgGeneral = new DevExpress.XtraLayout.LayoutControlGroup();
            this.lciMessageId = new DevExpress.XtraLayout.LayoutControlItem();
            this.lciDate = new DevExpress.XtraLayout.LayoutControlItem();
            this.lciStatus = new DevExpress.XtraLayout.LayoutControlItem();
            this.lciBank = new DevExpress.XtraLayout.LayoutControlItem();
            this.lciAmount = new DevExpress.XtraLayout.LayoutControlItem();
            this.lciCount = new DevExpress.XtraLayout.LayoutControlItem();
            this.lciCurrency = new DevExpress.XtraLayout.LayoutControlItem();
            this.emptySpaceItem3 = new DevExpress.XtraLayout.EmptySpaceItem();
            this.lcgPositions = new DevExpress.XtraLayout.LayoutControlGroup();
            this.layoutControlItem3 = new DevExpress.XtraLayout.LayoutControlItem();
            this.lcgGeneralGroup = new DevExpress.XtraLayout.LayoutControlGroup();
            this.layoutControlItem1 = new DevExpress.XtraLayout.LayoutControlItem();
            this.sliGeneral = new DevExpress.XtraLayout.SimpleLabelItem();
            this.lcgPositionsGroup = new DevExpress.XtraLayout.LayoutControlGroup();
            this.sliPositions = new DevExpress.XtraLayout.SimpleLabelItem();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControl)).BeginInit();
            this.layoutControl.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.gcPositions)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.bsItems)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.gvPositions)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.teMessageId.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.bsModel)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.teDate.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.teStatus.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.teBank.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.teAmount.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.teCount.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.teCurrency.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgRoot)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgGeneral)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciMessageId)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciDate)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciStatus)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciBank)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciAmount)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciCount)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciCurrency)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.emptySpaceItem3)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgPositions)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControlItem3)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgGeneralGroup)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControlItem1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.sliGeneral)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgPositionsGroup)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.sliPositions)).BeginInit();
            this.SuspendLayout();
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
            this.layoutControl.Controls.Add(this.teStatus);
            this.layoutControl.Controls.Add(this.teBank);
            this.layoutControl.Controls.Add(this.teAmount);
            this.layoutControl.Controls.Add(this.teCount);
            this.layoutControl.Controls.Add(this.teCurrency);
            this.layoutControl.Controls.Add(this.sbGeneralExpanded);
            this.layoutControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.layoutControl.Location = new System.Drawing.Point(0, 0);
            this.layoutControl.Name = "layoutControl";
            this.layoutControl.OptionsView.UseDefaultDragAndDropRendering = false;
            this.layoutControl.Root = this.lcgRoot;
            this.layoutControl.Size = new System.Drawing.Size(817, 426);
            this.layoutControl.TabIndex = 0;
            this.layoutControl.Text = "layoutControl";
            // 
            // gcPositions
            // 
            this.gcPositions.DataSource = this.bsItems;
            this.gcPositions.Location = new System.Drawing.Point(4, 126);
            this.gcPositions.MainView = this.gvPositions;
            this.gcPositions.Name = "gcPositions";
            this.gcPositions.Size = new System.Drawing.Size(809, 296);
            this.gcPositions.TabIndex = 10;
            this.gcPositions.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] {
            this.gvPositions});
            // 
            // bsItems
            // 
            this.bsItems.DataSource = typeof(Nortavex.Controls.Preview.CreditDebitNotification.CreditDebitNotificationItemModel);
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
            this.colDebit,
            this.colCredit,
            this.colInformation,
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
            this.colRate.Caption = "ExchangeRateShort";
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
            this.colBankTransactionCode.VisibleIndex = 7;
            // 
            // colStatus
            // 
            this.colStatus.Caption = "*_Status_Dimension_ID";
            this.colStatus.FieldName = "Status";
            this.colStatus.Name = "colStatus";
            this.colStatus.Visible = true;
            this.colStatus.VisibleIndex = 8;
            // 
            // colError
            // 
            this.colError.Caption = "ErrorMessage";
            this.colError.FieldName = "Error";
            this.colError.Name = "colError";
            this.colError.Visible = true;
            this.colError.VisibleIndex = 9;
            // 
            // colCreditorDocument
            // 
            this.colCreditorDocument.AppearanceCell.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Underline);
            this.colCreditorDocument.AppearanceCell.Options.UseFont = true;
            this.colCreditorDocument.Caption = "CredVoucher";
            this.colCreditorDocument.FieldName = "CreditorDocument";
            this.colCreditorDocument.Name = "colCreditorDocument";
            this.colCreditorDocument.Visible = true;
            this.colCreditorDocument.VisibleIndex = 10;
            // 
            // colDebtorDocument
            // 
            this.colDebtorDocument.AppearanceCell.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Underline);
            this.colDebtorDocument.AppearanceCell.Options.UseFont = true;
            this.colDebtorDocument.Caption = "DebVoucher";
            this.colDebtorDocument.FieldName = "DebtorDocument";
            this.colDebtorDocument.Name = "colDebtorDocument";
            this.colDebtorDocument.Visible = true;
            this.colDebtorDocument.VisibleIndex = 11;
            // 
            // colFinancialDocument
            // 
            this.colFinancialDocument.AppearanceCell.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Underline);
            this.colFinancialDocument.AppearanceCell.Options.UseFont = true;
            this.colFinancialDocument.Caption = "*FinancialDocument_ID";
            this.colFinancialDocument.FieldName = "FinancialDocument";
            this.colFinancialDocument.Name = "colFinancialDocument";
            this.colFinancialDocument.Visible = true;
            this.colFinancialDocument.VisibleIndex = 12;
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
            // colInformation
            // 
            this.colInformation.Caption = "Information";
            this.colInformation.FieldName = "Information";
            this.colInformation.Name = "colInformation";
            this.colInformation.Visible = true;
            this.colInformation.VisibleIndex = 15;
            // 
            // colCounterParty
            // 
            this.colCounterParty.Caption = "CounterParty";
            this.colCounterParty.FieldName = "CounterParty";
            this.colCounterParty.Name = "colCounterParty";
            this.colCounterParty.Visible = true;
            this.colCounterParty.VisibleIndex = 16;
            // 
            // teMessageId
            // 
            this.teMessageId.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bsModel, "MessageId", true));
            this.teMessageId.Enabled = false;
            this.teMessageId.Location = new System.Drawing.Point(121, 30);
            this.teMessageId.Name = "teMessageId";
            this.teMessageId.Properties.ReadOnly = true;
            this.teMessageId.Size = new System.Drawing.Size(212, 20);
            this.teMessageId.StyleController = this.layoutControl;
            this.teMessageId.TabIndex = 4;
            // 
            // bsModel
            // 
            this.bsModel.DataSource = typeof(Nortavex.Controls.Preview.CreditDebitNotification.CreditDebitNotificationModel);
            // 
            // teDate
            // 
            this.teDate.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bsModel, "Date", true));
            this.teDate.Enabled = false;
            this.teDate.Location = new System.Drawing.Point(121, 54);
            this.teDate.Name = "teDate";
            this.teDate.Properties.DisplayFormat.FormatString = "d";
            this.teDate.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime;
            this.teDate.Properties.EditFormat.FormatString = "d";
            this.teDate.Properties.EditFormat.FormatType = DevExpress.Utils.FormatType.DateTime;
            this.teDate.Properties.ReadOnly = true;
            this.teDate.Size = new System.Drawing.Size(212, 20);
            this.teDate.StyleController = this.layoutControl;
            this.teDate.TabIndex = 5;
            // 
            // teStatus
            // 
            this.teStatus.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bsModel, "Status", true));
            this.teStatus.Enabled = false;
            this.teStatus.Location = new System.Drawing.Point(121, 78);
            this.teStatus.Name = "teStatus";
            this.teStatus.Properties.ReadOnly = true;
            this.teStatus.Size = new System.Drawing.Size(212, 20);
            this.teStatus.StyleController = this.layoutControl;
            this.teStatus.TabIndex = 6;
            // 
            // teBank
            // 
            this.teBank.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bsModel, "Bank", true));
            this.teBank.Enabled = false;
            this.teBank.Location = new System.Drawing.Point(512, 30);
            this.teBank.Name = "teBank";
            this.teBank.Properties.ReadOnly = true;
            this.teBank.Size = new System.Drawing.Size(301, 20);
            this.teBank.StyleController = this.layoutControl;
            this.teBank.TabIndex = 7;
            // 
            // teAmount
            // 
            this.teAmount.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bsModel, "Amount", true));
            this.teAmount.Enabled = false;
            this.teAmount.Location = new System.Drawing.Point(512, 54);
            this.teAmount.Name = "teAmount";
            this.teAmount.Properties.DisplayFormat.FormatString = "n2";
            this.teAmount.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
            this.teAmount.Properties.EditFormat.FormatString = "n2";
            this.teAmount.Properties.EditFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
            this.teAmount.Properties.ReadOnly = true;
            this.teAmount.Size = new System.Drawing.Size(168, 20);
            this.teAmount.StyleController = this.layoutControl;
            this.teAmount.TabIndex = 8;
            // 
            // teCount
            // 
            this.teCount.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bsModel, "Count", true));
            this.teCount.Enabled = false;
            this.teCount.Location = new System.Drawing.Point(512, 78);
            this.teCount.Name = "teCount";
            this.teCount.Properties.ReadOnly = true;
            this.teCount.Size = new System.Drawing.Size(301, 20);
            this.teCount.StyleController = this.layoutControl;
            this.teCount.TabIndex = 9;
            // 
            // teCurrency
            // 
            this.teCurrency.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bsModel, "Currency", true));
            this.teCurrency.Enabled = false;
            this.teCurrency.Location = new System.Drawing.Point(684, 54);
            this.teCurrency.Name = "teCurrency";
            this.teCurrency.Properties.ReadOnly = true;
            this.teCurrency.Size = new System.Drawing.Size(129, 20);
            this.teCurrency.StyleController = this.layoutControl;
            this.teCurrency.TabIndex = 11;
            // 
            // sbGeneralExpanded
            // 
            this.sbGeneralExpanded.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter;
            this.sbGeneralExpanded.Location = new System.Drawing.Point(789, 4);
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
            this.lcgGeneral,
            this.lcgPositions,
            this.lcgGeneralGroup,
            this.lcgPositionsGroup});
            this.lcgRoot.Name = "Root";
            this.lcgRoot.Padding = new DevExpress.XtraLayout.Utils.Padding(2, 2, 2, 2);
            this.lcgRoot.Size = new System.Drawing.Size(817, 426);
            this.lcgRoot.TextVisible = false;
            // 
            // lcgGeneral
            // 
            this.lcgGeneral.ExpandButtonVisible = true;
            this.lcgGeneral.GroupBordersVisible = false;
            this.lcgGeneral.HeaderButtonsLocation = DevExpress.Utils.GroupElementLocation.AfterText;
            this.lcgGeneral.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.lciMessageId,
            this.lciDate,
            this.lciStatus,
            this.lciBank,
            this.lciAmount,
            this.lciCount,
            this.lciCurrency,
            this.emptySpaceItem3});
            this.lcgGeneral.Location = new System.Drawing.Point(0, 26);
            this.lcgGeneral.Name = "lcgGeneral";
            this.lcgGeneral.Padding = new DevExpress.XtraLayout.Utils.Padding(1, 1, 1, 1);
            this.lcgGeneral.Size = new System.Drawing.Size(813, 72);
            this.lcgGeneral.Text = "General";
            // 
            // lciMessageId
            // 
            this.lciMessageId.Control = this.teMessageId;
            this.lciMessageId.Location = new System.Drawing.Point(0, 0);
            this.lciMessageId.Name = "lciMessageId";
            this.lciMessageId.Size = new System.Drawing.Size(333, 24);
            this.lciMessageId.Text = "MessageId";
            this.lciMessageId.TextSize = new System.Drawing.Size(114, 13);
            // 
            // lciDate
            // 
            this.lciDate.Control = this.teDate;
            this.lciDate.Location = new System.Drawing.Point(0, 24);
            this.lciDate.Name = "lciDate";
            this.lciDate.Size = new System.Drawing.Size(333, 24);
            this.lciDate.Text = "*_Date";
            this.lciDate.TextSize = new System.Drawing.Size(114, 13);
            // 
            // lciStatus
            // 
            this.lciStatus.Control = this.teStatus;
            this.lciStatus.Location = new System.Drawing.Point(0, 48);
            this.lciStatus.Name = "lciStatus";
            this.lciStatus.Size = new System.Drawing.Size(333, 24);
            this.lciStatus.Text = "*_Status_Dimension_ID";
            this.lciStatus.TextSize = new System.Drawing.Size(114, 13);
            // 
            // lciBank
            // 
            this.lciBank.Control = this.teBank;
            this.lciBank.Location = new System.Drawing.Point(391, 0);
            this.lciBank.Name = "lciBank";
            this.lciBank.Size = new System.Drawing.Size(422, 24);
            this.lciBank.Text = "*_BankAccount_ID";
            this.lciBank.TextSize = new System.Drawing.Size(114, 13);
            // 
            // lciAmount
            // 
            this.lciAmount.Control = this.teAmount;
            this.lciAmount.Location = new System.Drawing.Point(391, 24);
            this.lciAmount.Name = "lciAmount";
            this.lciAmount.Size = new System.Drawing.Size(289, 24);
            this.lciAmount.Text = "Amount";
            this.lciAmount.TextSize = new System.Drawing.Size(114, 13);
            // 
            // lciCount
            // 
            this.lciCount.Control = this.teCount;
            this.lciCount.Location = new System.Drawing.Point(391, 48);
            this.lciCount.Name = "lciCount";
            this.lciCount.Size = new System.Drawing.Size(422, 24);
            this.lciCount.Text = "*Count";
            this.lciCount.TextSize = new System.Drawing.Size(114, 13);
            // 
            // lciCurrency
            // 
            this.lciCurrency.Control = this.teCurrency;
            this.lciCurrency.Location = new System.Drawing.Point(680, 24);
            this.lciCurrency.Name = "lciCurrency";
            this.lciCurrency.Size = new System.Drawing.Size(133, 24);
            this.lciCurrency.TextSize = new System.Drawing.Size(0, 0);
            this.lciCurrency.TextVisible = false;
            // 
            // emptySpaceItem3
            // 
            this.emptySpaceItem3.AllowHotTrack = false;
            this.emptySpaceItem3.Location = new System.Drawing.Point(333, 0);
            this.emptySpaceItem3.Name = "emptySpaceItem3";
            this.emptySpaceItem3.Size = new System.Drawing.Size(58, 72);
            this.emptySpaceItem3.TextSize = new System.Drawing.Size(0, 0);
            // 
            // lcgPositions
            // 
            this.lcgPositions.GroupBordersVisible = false;
            this.lcgPositions.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.layoutControlItem3});
            this.lcgPositions.Location = new System.Drawing.Point(0, 122);
            this.lcgPositions.Name = "lcgPositions";
            this.lcgPositions.Padding = new DevExpress.XtraLayout.Utils.Padding(2, 2, 2, 2);
            this.lcgPositions.Size = new System.Drawing.Size(813, 300);
            this.lcgPositions.Text = "Positions";
            // 
            // layoutControlItem3
            // 
            this.layoutControlItem3.Control = this.gcPositions;
            this.layoutControlItem3.Location = new System.Drawing.Point(0, 0);
            this.layoutControlItem3.Name = "layoutControlItem3";
            this.layoutControlItem3.Size = new System.Drawing.Size(813, 300);
            this.layoutControlItem3.TextSize = new System.Drawing.Size(0, 0);
            this.layoutControlItem3.TextVisible = false;
            // 
            // lcgGeneralGroup
            // 
            this.lcgGeneralGroup.GroupBordersVisible = false;
            this.lcgGeneralGroup.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.layoutControlItem1,
            this.sliGeneral});
            this.lcgGeneralGroup.Location = new System.Drawing.Point(0, 0);
            this.lcgGeneralGroup.Name = "lcgGeneralGroup";
            this.lcgGeneralGroup.Size = new System.Drawing.Size(813, 26);
            // 
            // layoutControlItem1
            // 
            this.layoutControlItem1.Control = this.sbGeneralExpanded;
            this.layoutControlItem1.Location = new System.Drawing.Point(785, 0);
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
            this.sliGeneral.Location = new System.Drawing.Point(0, 0);
            this.sliGeneral.MaxSize = new System.Drawing.Size(0, 24);
            this.sliGeneral.MinSize = new System.Drawing.Size(60, 24);
            this.sliGeneral.Name = "sliGeneral";
            this.sliGeneral.Size = new System.Drawing.Size(785, 26);
            this.sliGeneral.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
            this.sliGeneral.Text = "General";
            this.sliGeneral.TextSize = new System.Drawing.Size(114, 13);
            // 
            // lcgPositionsGroup
            // 
            this.lcgPositionsGroup.CustomizationFormText = "lcgGeneralGroup";
            this.lcgPositionsGroup.GroupBordersVisible = false;
            this.lcgPositionsGroup.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.sliPositions});
            this.lcgPositionsGroup.Location = new System.Drawing.Point(0, 98);
            this.lcgPositionsGroup.Name = "lcgPositionsGroup";
            this.lcgPositionsGroup.Size = new System.Drawing.Size(813, 24);
            // 
            // sliPositions
            // 
            this.sliPositions.AllowHotTrack = false;
            this.sliPositions.CustomizationFormText = "General";
            this.sliPositions.Location = new System.Drawing.Point(0, 0);
            this.sliPositions.MaxSize = new System.Drawing.Size(0, 24);
            this.sliPositions.MinSize = new System.Drawing.Size(60, 24);
            this.sliPositions.Name = "sliPositions";
            this.sliPositions.Size = new System.Drawing.Size(813, 24);
            this.sliPositions.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
            this.sliPositions.Text = "Positions";
            this.sliPositions.TextSize = new System.Drawing.Size(114, 13);
            // 
            // CreditDebitNotificationControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.layoutControl);
            this.Name = "CreditDebitNotificationControl";
            this.Size = new System.Drawing.Size(817, 426);
            ((System.ComponentModel.ISupportInitialize)(this.layoutControl)).EndInit();
            this.layoutControl.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.gcPositions)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.bsItems)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.gvPositions)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.teMessageId.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.bsModel)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.teDate.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.teStatus.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.teBank.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.teAmount.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.teCount.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.teCurrency.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgRoot)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgGeneral)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciMessageId)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciDate)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciStatus)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciBank)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciAmount)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciCount)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciCurrency)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.emptySpaceItem3)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgPositions)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControlItem3)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgGeneralGroup)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControlItem1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.sliGeneral)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgPositionsGroup)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.sliPositions)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private DevExpress.XtraEditors.TextEdit teMessageId;
        private DevExpress.XtraLayout.LayoutControlItem lciMessageId;
        private DevExpress.XtraLayout.LayoutControlGroup lcgGeneral;
        private DevExpress.XtraEditors.TextEdit teDate;
        private DevExpress.XtraLayout.LayoutControlItem lciDate;
        private DevExpress.XtraEditors.TextEdit teStatus;
        private DevExpress.XtraLayout.LayoutControlItem lciStatus;
        private DevExpress.XtraEditors.TextEdit teBank;
        private DevExpress.XtraLayout.LayoutControlItem lciBank;
        private DevExpress.XtraEditors.TextEdit teAmount;
        private DevExpress.XtraEditors.TextEdit teCount;
        private DevExpress.XtraLayout.LayoutControlItem lciAmount;
        private DevExpress.XtraLayout.EmptySpaceItem emptySpaceItem3;
        private DevExpress.XtraLayout.LayoutControlItem lciCount;
        private DevExpress.XtraGrid.GridControl gcPositions;
        private DevExpress.XtraGrid.Views.Grid.GridView gvPositions;
        private DevExpress.XtraLayout.LayoutControlGroup lcgPositions;
        private DevExpress.XtraLayout.LayoutControlItem layoutControlItem3;
        private DevExpress.XtraEditors.TextEdit teCurrency;
        private DevExpress.XtraLayout.LayoutControlItem lciCurrency;
        private System.Windows.Forms.BindingSource bsItems;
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
        private DevExpress.XtraGrid.Columns.GridColumn colFinancialDocument;
        private DevExpress.XtraGrid.Columns.GridColumn colDebit;
        private DevExpress.XtraGrid.Columns.GridColumn colCredit;
        private DevExpress.XtraGrid.Columns.GridColumn colInformation;
        private DevExpress.XtraGrid.Columns.GridColumn colCounterParty;
        private DevExpress.XtraLayout.LayoutControlGroup lcgGeneralGroup;
        private DevExpress.XtraLayout.SimpleLabelItem sliGeneral;
        private DevExpress.XtraEditors.SimpleButton sbGeneralExpanded;
        private DevExpress.XtraLayout.LayoutControlItem layoutControlItem1;
        private DevExpress.XtraLayout.LayoutControlGroup lcgPositionsGroup;
        private DevExpress.XtraLayout.SimpleLabelItem sliPositions;
    }
}
