namespace Nortavex.Controls.Preview.PaymentOrder
{
    partial class PaymentOrderControl
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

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

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.bsModel = new System.Windows.Forms.BindingSource(this.components);
            this.layoutControl = new DevExpress.XtraLayout.LayoutControl();
            this.gcPayments = new DevExpress.XtraGrid.GridControl();
            this.bsItems = new System.Windows.Forms.BindingSource(this.components);
            this.gvPayments = new DevExpress.XtraGrid.Views.Grid.GridView();
            this.colType = new DevExpress.XtraGrid.Columns.GridColumn();
            this.riPictureEdit = new DevExpress.XtraEditors.Repository.RepositoryItemPictureEdit();
            this.colPriority = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colFlag = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colNumber = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colReferenceDate = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colAccount = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colAmount = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colInvoiceTotal = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colCashDiscount = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colCurrency = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colInstructionDate = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colPaymentDate = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colCurrencyRate = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colStatus = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colError = new DevExpress.XtraGrid.Columns.GridColumn();
            this.teBank = new DevExpress.XtraEditors.TextEdit();
            this.teCaption = new DevExpress.XtraEditors.TextEdit();
            this.teEmployee = new DevExpress.XtraEditors.TextEdit();
            this.teStatus = new DevExpress.XtraEditors.TextEdit();
            this.teTotal = new DevExpress.XtraEditors.TextEdit();
            this.teCount = new DevExpress.XtraEditors.TextEdit();
            this.sbGeneralExpanded = new DevExpress.XtraEditors.SimpleButton();
            this.lcgRoot = new DevExpress.XtraLayout.LayoutControlGroup();
            this.lcgGeneral = new DevExpress.XtraLayout.LayoutControlGroup();
            this.lciBank = new DevExpress.XtraLayout.LayoutControlItem();
            this.lciCaption = new DevExpress.XtraLayout.LayoutControlItem();
            this.lciEmployee = new DevExpress.XtraLayout.LayoutControlItem();
            this.lciStatus = new DevExpress.XtraLayout.LayoutControlItem();
            this.lciTotal = new DevExpress.XtraLayout.LayoutControlItem();
            this.lciCount = new DevExpress.XtraLayout.LayoutControlItem();
            this.emptySpaceItem1 = new DevExpress.XtraLayout.EmptySpaceItem();
            this.emptySpaceItem2 = new DevExpress.XtraLayout.EmptySpaceItem();
            this.lcgPayments = new DevExpress.XtraLayout.LayoutControlGroup();
            this.lciPayments = new DevExpress.XtraLayout.LayoutControlItem();
            this.lcgGeneralGroup = new DevExpress.XtraLayout.LayoutControlGroup();
            this.layoutControlItem1 = new DevExpress.XtraLayout.LayoutControlItem();
            this.sliGeneral = new DevExpress.XtraLayout.SimpleLabelItem();
            this.lcgPositionsGroup = new DevExpress.XtraLayout.LayoutControlGroup();
            this.sliPositions = new DevExpress.XtraLayout.SimpleLabelItem();
            ((System.ComponentModel.ISupportInitialize)(this.bsModel)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControl)).BeginInit();
            this.layoutControl.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.gcPayments)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.bsItems)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.gvPayments)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.riPictureEdit)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.teBank.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.teCaption.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.teEmployee.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.teStatus.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.teTotal.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.teCount.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgRoot)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgGeneral)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciBank)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciCaption)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciEmployee)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciStatus)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciTotal)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciCount)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.emptySpaceItem1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.emptySpaceItem2)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgPayments)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciPayments)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgGeneralGroup)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControlItem1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.sliGeneral)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgPositionsGroup)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.sliPositions)).BeginInit();
            this.SuspendLayout();
            // 
            // bsModel
            // 
            this.bsModel.DataSource = typeof(PaymentOrderModel);
            // 
            // layoutControl
            // 
            this.layoutControl.AllowCustomization = false;
            this.layoutControl.Appearance.ControlDisabled.ForeColor = System.Drawing.Color.Black;
            this.layoutControl.Appearance.ControlDisabled.Options.UseForeColor = true;
            this.layoutControl.Appearance.DisabledLayoutItem.ForeColor = System.Drawing.Color.Black;
            this.layoutControl.Appearance.DisabledLayoutItem.Options.UseForeColor = true;
            this.layoutControl.Controls.Add(this.gcPayments);
            this.layoutControl.Controls.Add(this.teBank);
            this.layoutControl.Controls.Add(this.teCaption);
            this.layoutControl.Controls.Add(this.teEmployee);
            this.layoutControl.Controls.Add(this.teStatus);
            this.layoutControl.Controls.Add(this.teTotal);
            this.layoutControl.Controls.Add(this.teCount);
            this.layoutControl.Controls.Add(this.sbGeneralExpanded);
            this.layoutControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.layoutControl.Location = new System.Drawing.Point(0, 0);
            this.layoutControl.Name = "layoutControl";
            this.layoutControl.OptionsView.UseDefaultDragAndDropRendering = false;
            this.layoutControl.Root = this.lcgRoot;
            this.layoutControl.Size = new System.Drawing.Size(740, 456);
            this.layoutControl.TabIndex = 0;
            this.layoutControl.Text = "layoutControl1";
            // 
            // gcPayments
            // 
            this.gcPayments.DataSource = this.bsItems;
            this.gcPayments.Location = new System.Drawing.Point(4, 150);
            this.gcPayments.MainView = this.gvPayments;
            this.gcPayments.Name = "gcPayments";
            this.gcPayments.RepositoryItems.AddRange(new DevExpress.XtraEditors.Repository.RepositoryItem[] {
            this.riPictureEdit});
            this.gcPayments.Size = new System.Drawing.Size(732, 302);
            this.gcPayments.TabIndex = 5;
            this.gcPayments.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] {
            this.gvPayments});
            // 
            // bsItems
            // 
            this.bsItems.DataSource = typeof(PaymentOrderItemModel);
            // 
            // gvPayments
            // 
            this.gvPayments.Columns.AddRange(new DevExpress.XtraGrid.Columns.GridColumn[] {
            this.colType,
            this.colPriority,
            this.colFlag,
            this.colNumber,
            this.colReferenceDate,
            this.colAccount,
            this.colAmount,
            this.colInvoiceTotal,
            this.colCashDiscount,
            this.colCurrency,
            this.colInstructionDate,
            this.colPaymentDate,
            this.colCurrencyRate,
            this.colStatus,
            this.colError});
            this.gvPayments.GridControl = this.gcPayments;
            this.gvPayments.Name = "gvPayments";
            this.gvPayments.OptionsBehavior.AutoPopulateColumns = false;
            this.gvPayments.OptionsBehavior.Editable = false;
            this.gvPayments.OptionsBehavior.ReadOnly = true;
            this.gvPayments.OptionsView.ShowGroupPanel = false;
            // 
            // colType
            // 
            this.colType.Caption = " ";
            this.colType.ColumnEdit = this.riPictureEdit;
            this.colType.FieldName = "Type";
            this.colType.MaxWidth = 27;
            this.colType.MinWidth = 27;
            this.colType.Name = "colType";
            this.colType.UnboundType = DevExpress.Data.UnboundColumnType.Object;
            this.colType.Visible = true;
            this.colType.VisibleIndex = 0;
            this.colType.Width = 27;
            // 
            // riPictureEdit
            // 
            this.riPictureEdit.Name = "riPictureEdit";
            this.riPictureEdit.NullText = " ";
            // 
            // colPriority
            // 
            this.colPriority.Caption = " ";
            this.colPriority.ColumnEdit = this.riPictureEdit;
            this.colPriority.FieldName = "Priority";
            this.colPriority.MaxWidth = 27;
            this.colPriority.MinWidth = 27;
            this.colPriority.Name = "colPriority";
            this.colPriority.UnboundType = DevExpress.Data.UnboundColumnType.Object;
            this.colPriority.Visible = true;
            this.colPriority.VisibleIndex = 1;
            this.colPriority.Width = 27;
            // 
            // colFlag
            // 
            this.colFlag.Caption = " ";
            this.colFlag.ColumnEdit = this.riPictureEdit;
            this.colFlag.FieldName = "Flag";
            this.colFlag.MaxWidth = 27;
            this.colFlag.MinWidth = 27;
            this.colFlag.Name = "colFlag";
            this.colFlag.UnboundType = DevExpress.Data.UnboundColumnType.Object;
            this.colFlag.Visible = true;
            this.colFlag.VisibleIndex = 2;
            this.colFlag.Width = 27;
            // 
            // colNumber
            // 
            this.colNumber.Caption = "*_Number";
            this.colNumber.FieldName = "Number";
            this.colNumber.Name = "colNumber";
            this.colNumber.Visible = true;
            this.colNumber.VisibleIndex = 3;
            // 
            // colReferenceDate
            // 
            this.colReferenceDate.Caption = "ReferenceDate";
            this.colReferenceDate.DisplayFormat.FormatString = "d";
            this.colReferenceDate.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime;
            this.colReferenceDate.FieldName = "ReferenceDate";
            this.colReferenceDate.Name = "colReferenceDate";
            this.colReferenceDate.Visible = true;
            this.colReferenceDate.VisibleIndex = 4;
            // 
            // colAccount
            // 
            this.colAccount.Caption = "*Account_ID";
            this.colAccount.FieldName = "Account";
            this.colAccount.Name = "colAccount";
            this.colAccount.Visible = true;
            this.colAccount.VisibleIndex = 5;
            // 
            // colAmount
            // 
            this.colAmount.Caption = "*_Amount";
            this.colAmount.DisplayFormat.FormatString = "n2";
            this.colAmount.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
            this.colAmount.FieldName = "Amount";
            this.colAmount.Name = "colAmount";
            this.colAmount.Visible = true;
            this.colAmount.VisibleIndex = 6;
            // 
            // colInvoiceTotal
            // 
            this.colInvoiceTotal.Caption = "PurchaseDocument_InvoiceTotal";
            this.colInvoiceTotal.DisplayFormat.FormatString = "n2";
            this.colInvoiceTotal.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
            this.colInvoiceTotal.FieldName = "InvoiceTotal";
            this.colInvoiceTotal.Name = "colInvoiceTotal";
            this.colInvoiceTotal.Visible = true;
            this.colInvoiceTotal.VisibleIndex = 7;
            // 
            // colCashDiscount
            // 
            this.colCashDiscount.Caption = "*CashDiscount";
            this.colCashDiscount.DisplayFormat.FormatString = "n2";
            this.colCashDiscount.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
            this.colCashDiscount.FieldName = "CashDiscount";
            this.colCashDiscount.Name = "colCashDiscount";
            this.colCashDiscount.Visible = true;
            this.colCashDiscount.VisibleIndex = 8;
            // 
            // colCurrency
            // 
            this.colCurrency.Caption = "*_Currency_ID";
            this.colCurrency.FieldName = "Currency";
            this.colCurrency.Name = "colCurrency";
            this.colCurrency.Visible = true;
            this.colCurrency.VisibleIndex = 9;
            // 
            // colInstructionDate
            // 
            this.colInstructionDate.Caption = "*_InstructionDate";
            this.colInstructionDate.DisplayFormat.FormatString = "d";
            this.colInstructionDate.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime;
            this.colInstructionDate.FieldName = "InstructionDate";
            this.colInstructionDate.Name = "colInstructionDate";
            this.colInstructionDate.Visible = true;
            this.colInstructionDate.VisibleIndex = 10;
            // 
            // colPaymentDate
            // 
            this.colPaymentDate.Caption = "*_DatePayment";
            this.colPaymentDate.DisplayFormat.FormatString = "d";
            this.colPaymentDate.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime;
            this.colPaymentDate.FieldName = "PaymentDate";
            this.colPaymentDate.Name = "colPaymentDate";
            this.colPaymentDate.Visible = true;
            this.colPaymentDate.VisibleIndex = 11;
            // 
            // colCurrencyRate
            // 
            this.colCurrencyRate.Caption = "*_CurrencyRate";
            this.colCurrencyRate.DisplayFormat.FormatString = "n2";
            this.colCurrencyRate.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
            this.colCurrencyRate.FieldName = "CurrencyRate";
            this.colCurrencyRate.Name = "colCurrencyRate";
            this.colCurrencyRate.Visible = true;
            this.colCurrencyRate.VisibleIndex = 12;
            // 
            // colStatus
            // 
            this.colStatus.Caption = "*_Status_Dimension_ID";
            this.colStatus.FieldName = "Status";
            this.colStatus.Name = "colStatus";
            this.colStatus.Visible = true;
            this.colStatus.VisibleIndex = 13;
            // 
            // colError
            // 
            this.colError.Caption = "Error";
            this.colError.FieldName = "Error";
            this.colError.Name = "colError";
            this.colError.Visible = true;
            this.colError.VisibleIndex = 14;
            // 
            // teBank
            // 
            this.teBank.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bsModel, "Bank", true));
            this.teBank.Enabled = false;
            this.teBank.Location = new System.Drawing.Point(121, 30);
            this.teBank.Name = "teBank";
            this.teBank.Properties.ReadOnly = true;
            this.teBank.Size = new System.Drawing.Size(615, 20);
            this.teBank.StyleController = this.layoutControl;
            this.teBank.TabIndex = 4;
            // 
            // teCaption
            // 
            this.teCaption.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bsModel, "Caption", true));
            this.teCaption.Enabled = false;
            this.teCaption.Location = new System.Drawing.Point(121, 54);
            this.teCaption.Name = "teCaption";
            this.teCaption.Properties.ReadOnly = true;
            this.teCaption.Size = new System.Drawing.Size(615, 20);
            this.teCaption.StyleController = this.layoutControl;
            this.teCaption.TabIndex = 6;
            // 
            // teEmployee
            // 
            this.teEmployee.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bsModel, "Employee", true));
            this.teEmployee.Enabled = false;
            this.teEmployee.Location = new System.Drawing.Point(121, 78);
            this.teEmployee.Name = "teEmployee";
            this.teEmployee.Properties.ReadOnly = true;
            this.teEmployee.Size = new System.Drawing.Size(303, 20);
            this.teEmployee.StyleController = this.layoutControl;
            this.teEmployee.TabIndex = 7;
            // 
            // teStatus
            // 
            this.teStatus.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bsModel, "Status", true));
            this.teStatus.Enabled = false;
            this.teStatus.Location = new System.Drawing.Point(121, 102);
            this.teStatus.Name = "teStatus";
            this.teStatus.Properties.ReadOnly = true;
            this.teStatus.Size = new System.Drawing.Size(303, 20);
            this.teStatus.StyleController = this.layoutControl;
            this.teStatus.TabIndex = 8;
            // 
            // teTotal
            // 
            this.teTotal.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bsModel, "Total", true));
            this.teTotal.Enabled = false;
            this.teTotal.Location = new System.Drawing.Point(585, 78);
            this.teTotal.Name = "teTotal";
            this.teTotal.Properties.DisplayFormat.FormatString = "n2";
            this.teTotal.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
            this.teTotal.Properties.EditFormat.FormatString = "n2";
            this.teTotal.Properties.EditFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
            this.teTotal.Properties.ReadOnly = true;
            this.teTotal.Size = new System.Drawing.Size(151, 20);
            this.teTotal.StyleController = this.layoutControl;
            this.teTotal.TabIndex = 9;
            // 
            // teCount
            // 
            this.teCount.DataBindings.Add(new System.Windows.Forms.Binding("EditValue", this.bsModel, "Count", true));
            this.teCount.Enabled = false;
            this.teCount.Location = new System.Drawing.Point(585, 102);
            this.teCount.Name = "teCount";
            this.teCount.Properties.ReadOnly = true;
            this.teCount.Size = new System.Drawing.Size(151, 20);
            this.teCount.StyleController = this.layoutControl;
            this.teCount.TabIndex = 10;
            // 
            // sbGeneralExpanded
            // 
            this.sbGeneralExpanded.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter;
            this.sbGeneralExpanded.Location = new System.Drawing.Point(712, 4);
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
            this.lcgPayments,
            this.lcgGeneralGroup,
            this.lcgPositionsGroup});
            this.lcgRoot.Name = "lcgRoot";
            this.lcgRoot.Padding = new DevExpress.XtraLayout.Utils.Padding(2, 2, 2, 2);
            this.lcgRoot.Size = new System.Drawing.Size(740, 456);
            this.lcgRoot.TextVisible = false;
            // 
            // lcgGeneral
            // 
            this.lcgGeneral.ExpandButtonVisible = true;
            this.lcgGeneral.GroupBordersVisible = false;
            this.lcgGeneral.HeaderButtonsLocation = DevExpress.Utils.GroupElementLocation.AfterText;
            this.lcgGeneral.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.lciBank,
            this.lciCaption,
            this.lciEmployee,
            this.lciStatus,
            this.lciTotal,
            this.lciCount,
            this.emptySpaceItem1,
            this.emptySpaceItem2});
            this.lcgGeneral.Location = new System.Drawing.Point(0, 26);
            this.lcgGeneral.Name = "lcgGeneral";
            this.lcgGeneral.Size = new System.Drawing.Size(736, 96);
            this.lcgGeneral.Text = "General";
            // 
            // lciBank
            // 
            this.lciBank.Control = this.teBank;
            this.lciBank.Location = new System.Drawing.Point(0, 0);
            this.lciBank.Name = "lciBank";
            this.lciBank.Size = new System.Drawing.Size(736, 24);
            this.lciBank.Text = "*_BankAccount_ID";
            this.lciBank.TextSize = new System.Drawing.Size(114, 13);
            // 
            // lciCaption
            // 
            this.lciCaption.Control = this.teCaption;
            this.lciCaption.Location = new System.Drawing.Point(0, 24);
            this.lciCaption.Name = "lciCaption";
            this.lciCaption.Size = new System.Drawing.Size(736, 24);
            this.lciCaption.Text = "Caption";
            this.lciCaption.TextSize = new System.Drawing.Size(114, 13);
            // 
            // lciEmployee
            // 
            this.lciEmployee.Control = this.teEmployee;
            this.lciEmployee.Location = new System.Drawing.Point(0, 48);
            this.lciEmployee.Name = "lciEmployee";
            this.lciEmployee.Size = new System.Drawing.Size(424, 24);
            this.lciEmployee.Text = "Personnel_ID";
            this.lciEmployee.TextSize = new System.Drawing.Size(114, 13);
            // 
            // lciStatus
            // 
            this.lciStatus.Control = this.teStatus;
            this.lciStatus.Location = new System.Drawing.Point(0, 72);
            this.lciStatus.Name = "lciStatus";
            this.lciStatus.Size = new System.Drawing.Size(424, 24);
            this.lciStatus.Text = "*_Status_Dimension_ID";
            this.lciStatus.TextSize = new System.Drawing.Size(114, 13);
            // 
            // lciTotal
            // 
            this.lciTotal.Control = this.teTotal;
            this.lciTotal.Location = new System.Drawing.Point(464, 48);
            this.lciTotal.Name = "lciTotal";
            this.lciTotal.Size = new System.Drawing.Size(272, 24);
            this.lciTotal.Text = "Total";
            this.lciTotal.TextSize = new System.Drawing.Size(114, 13);
            // 
            // lciCount
            // 
            this.lciCount.Control = this.teCount;
            this.lciCount.Location = new System.Drawing.Point(464, 72);
            this.lciCount.Name = "lciCount";
            this.lciCount.Size = new System.Drawing.Size(272, 24);
            this.lciCount.Text = "*Count";
            this.lciCount.TextSize = new System.Drawing.Size(114, 13);
            // 
            // emptySpaceItem1
            // 
            this.emptySpaceItem1.AllowHotTrack = false;
            this.emptySpaceItem1.Location = new System.Drawing.Point(424, 48);
            this.emptySpaceItem1.Name = "emptySpaceItem1";
            this.emptySpaceItem1.Size = new System.Drawing.Size(40, 24);
            this.emptySpaceItem1.TextSize = new System.Drawing.Size(0, 0);
            // 
            // emptySpaceItem2
            // 
            this.emptySpaceItem2.AllowHotTrack = false;
            this.emptySpaceItem2.Location = new System.Drawing.Point(424, 72);
            this.emptySpaceItem2.Name = "emptySpaceItem2";
            this.emptySpaceItem2.Size = new System.Drawing.Size(40, 24);
            this.emptySpaceItem2.TextSize = new System.Drawing.Size(0, 0);
            // 
            // lcgPayments
            // 
            this.lcgPayments.GroupBordersVisible = false;
            this.lcgPayments.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.lciPayments});
            this.lcgPayments.Location = new System.Drawing.Point(0, 146);
            this.lcgPayments.Name = "lcgPayments";
            this.lcgPayments.Padding = new DevExpress.XtraLayout.Utils.Padding(2, 2, 2, 2);
            this.lcgPayments.Size = new System.Drawing.Size(736, 306);
            this.lcgPayments.Text = "Payments";
            // 
            // lciPayments
            // 
            this.lciPayments.Control = this.gcPayments;
            this.lciPayments.Location = new System.Drawing.Point(0, 0);
            this.lciPayments.Name = "lciPayments";
            this.lciPayments.Size = new System.Drawing.Size(736, 306);
            this.lciPayments.TextSize = new System.Drawing.Size(0, 0);
            this.lciPayments.TextVisible = false;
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
            this.lcgGeneralGroup.Size = new System.Drawing.Size(736, 26);
            // 
            // layoutControlItem1
            // 
            this.layoutControlItem1.Control = this.sbGeneralExpanded;
            this.layoutControlItem1.CustomizationFormText = "layoutControlItem1";
            this.layoutControlItem1.Location = new System.Drawing.Point(708, 0);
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
            this.sliGeneral.Size = new System.Drawing.Size(708, 26);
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
            this.lcgPositionsGroup.Location = new System.Drawing.Point(0, 122);
            this.lcgPositionsGroup.Name = "lcgPositionsGroup";
            this.lcgPositionsGroup.Size = new System.Drawing.Size(736, 24);
            // 
            // sliPositions
            // 
            this.sliPositions.AllowHotTrack = false;
            this.sliPositions.CustomizationFormText = "General";
            this.sliPositions.Location = new System.Drawing.Point(0, 0);
            this.sliPositions.MaxSize = new System.Drawing.Size(0, 24);
            this.sliPositions.MinSize = new System.Drawing.Size(60, 24);
            this.sliPositions.Name = "sliPositions";
            this.sliPositions.Size = new System.Drawing.Size(736, 24);
            this.sliPositions.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
            this.sliPositions.Text = "Positions";
            this.sliPositions.TextSize = new System.Drawing.Size(114, 13);
            // 
            // PaymentOrderControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.layoutControl);
            this.Name = "PaymentOrderControl";
            this.Size = new System.Drawing.Size(740, 456);
            ((System.ComponentModel.ISupportInitialize)(this.bsModel)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControl)).EndInit();
            this.layoutControl.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.gcPayments)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.bsItems)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.gvPayments)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.riPictureEdit)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.teBank.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.teCaption.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.teEmployee.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.teStatus.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.teTotal.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.teCount.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgRoot)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgGeneral)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciBank)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciCaption)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciEmployee)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciStatus)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciTotal)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciCount)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.emptySpaceItem1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.emptySpaceItem2)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgPayments)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciPayments)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgGeneralGroup)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControlItem1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.sliGeneral)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgPositionsGroup)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.sliPositions)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.BindingSource bsModel;
        private DevExpress.XtraLayout.LayoutControl layoutControl;
        private DevExpress.XtraLayout.LayoutControlGroup lcgRoot;
        private DevExpress.XtraGrid.GridControl gcPayments;
        private DevExpress.XtraGrid.Views.Grid.GridView gvPayments;
        private DevExpress.XtraEditors.TextEdit teBank;
        private DevExpress.XtraLayout.LayoutControlGroup lcgGeneral;
        private DevExpress.XtraLayout.LayoutControlItem lciBank;
        private DevExpress.XtraLayout.LayoutControlItem lciPayments;
        private DevExpress.XtraEditors.TextEdit teCaption;
        private DevExpress.XtraLayout.LayoutControlItem lciCaption;
        private DevExpress.XtraEditors.TextEdit teEmployee;
        private DevExpress.XtraLayout.LayoutControlItem lciEmployee;
        private DevExpress.XtraEditors.TextEdit teStatus;
        private DevExpress.XtraLayout.LayoutControlItem lciStatus;
        private DevExpress.XtraEditors.TextEdit teTotal;
        private DevExpress.XtraLayout.LayoutControlItem lciTotal;
        private DevExpress.XtraEditors.TextEdit teCount;
        private DevExpress.XtraLayout.LayoutControlItem lciCount;
        private DevExpress.XtraLayout.EmptySpaceItem emptySpaceItem1;
        private DevExpress.XtraLayout.EmptySpaceItem emptySpaceItem2;
        private System.Windows.Forms.BindingSource bsItems;
        private DevExpress.XtraLayout.LayoutControlGroup lcgPayments;
        private DevExpress.XtraGrid.Columns.GridColumn colType;
        private DevExpress.XtraGrid.Columns.GridColumn colPriority;
        private DevExpress.XtraGrid.Columns.GridColumn colFlag;
        private DevExpress.XtraGrid.Columns.GridColumn colNumber;
        private DevExpress.XtraGrid.Columns.GridColumn colReferenceDate;
        private DevExpress.XtraGrid.Columns.GridColumn colAccount;
        private DevExpress.XtraGrid.Columns.GridColumn colAmount;
        private DevExpress.XtraGrid.Columns.GridColumn colInvoiceTotal;
        private DevExpress.XtraGrid.Columns.GridColumn colCashDiscount;
        private DevExpress.XtraGrid.Columns.GridColumn colCurrency;
        private DevExpress.XtraGrid.Columns.GridColumn colInstructionDate;
        private DevExpress.XtraGrid.Columns.GridColumn colPaymentDate;
        private DevExpress.XtraGrid.Columns.GridColumn colCurrencyRate;
        private DevExpress.XtraGrid.Columns.GridColumn colStatus;
        private DevExpress.XtraGrid.Columns.GridColumn colError;
        private DevExpress.XtraEditors.Repository.RepositoryItemPictureEdit riPictureEdit;
        private DevExpress.XtraEditors.SimpleButton sbGeneralExpanded;
        private DevExpress.XtraLayout.LayoutControlGroup lcgGeneralGroup;
        private DevExpress.XtraLayout.LayoutControlItem layoutControlItem1;
        private DevExpress.XtraLayout.SimpleLabelItem sliGeneral;
        private DevExpress.XtraLayout.LayoutControlGroup lcgPositionsGroup;
        private DevExpress.XtraLayout.SimpleLabelItem sliPositions;
    }
}
