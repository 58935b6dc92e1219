namespace Nortavex.Controls.PortalAdministration.CurrentActivitiesOverview
{
    internal partial class CurrentActivitiesView
    {
        private System.ComponentModel.IContainer components;

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.ChildRoot = new DevExpress.XtraLayout.LayoutControlGroup();
            this.simpleSeparator1 = new DevExpress.XtraLayout.SimpleSeparator();
            this.CurrentSessionsGrid = new DevExpress.XtraGrid.GridControl();
            this.gridView1 = new DevExpress.XtraGrid.Views.Grid.GridView();
            this.gridColumn_Icon = new DevExpress.XtraGrid.Columns.GridColumn();
            this.gridColumn_User = new DevExpress.XtraGrid.Columns.GridColumn();
            this.gridColumn_Start = new DevExpress.XtraGrid.Columns.GridColumn();
            this.gridColumn_LastActive = new DevExpress.XtraGrid.Columns.GridColumn();
            this.gridColumn_ComputerName = new DevExpress.XtraGrid.Columns.GridColumn();
            this.LockedItemsGrid = new DevExpress.XtraGrid.GridControl();
            this.gridView2 = new DevExpress.XtraGrid.Views.Grid.GridView();
            this.gridColumn_LockedIcon = new DevExpress.XtraGrid.Columns.GridColumn();
            this.gridColumn_Record = new DevExpress.XtraGrid.Columns.GridColumn();
            this.gridColumn_LockedUser = new DevExpress.XtraGrid.Columns.GridColumn();
            this.gridColumn_LockedDate = new DevExpress.XtraGrid.Columns.GridColumn();
            this.gridColumn_LockedComputerName = new DevExpress.XtraGrid.Columns.GridColumn();
            this.CheckedOutDocsGrid = new DevExpress.XtraGrid.GridControl();
            this.gridView3 = new DevExpress.XtraGrid.Views.Grid.GridView();
            this.gridColumn_CheckedOutDoc_DocName = new DevExpress.XtraGrid.Columns.GridColumn();
            this.gridColumn_CheckedOutDoc_LockedBy = new DevExpress.XtraGrid.Columns.GridColumn();
            this.gridColumn_CheckedOutDoc_LockedSince = new DevExpress.XtraGrid.Columns.GridColumn();
            this.gridColumn_CheckedOutDoc_LockedOn = new DevExpress.XtraGrid.Columns.GridColumn();
            this.SessionsGrid = new DevExpress.XtraGrid.GridControl();
            this.gridView4 = new DevExpress.XtraGrid.Views.Grid.GridView();
            this.gridColumn_SessionIcon = new DevExpress.XtraGrid.Columns.GridColumn();
            this.gridColumn_SessionUser = new DevExpress.XtraGrid.Columns.GridColumn();
            this.gridColumn_SessionType = new DevExpress.XtraGrid.Columns.GridColumn();
            this.gridColumn_SessionCount = new DevExpress.XtraGrid.Columns.GridColumn();
            this.gridColumn_SessionDate = new DevExpress.XtraGrid.Columns.GridColumn();
            this.currentSessionToolBar_Refresh = new DevExpress.XtraToolbox.ToolboxItem();
            this.Root = new DevExpress.XtraLayout.LayoutControlGroup();
            this.checkedOutDocumentsGroup = new DevExpress.XtraLayout.LayoutControlGroup();
            this.layoutControlItem3 = new DevExpress.XtraLayout.LayoutControlItem();
            this.currentlyLockedItemsGroup = new DevExpress.XtraLayout.LayoutControlGroup();
            this.layoutControlItem2 = new DevExpress.XtraLayout.LayoutControlItem();
            this.currentSessionsGroup = new DevExpress.XtraLayout.LayoutControlGroup();
            this.layoutControlItem1 = new DevExpress.XtraLayout.LayoutControlItem();
            this.sessionsGroup = new DevExpress.XtraLayout.LayoutControlGroup();
            this.layoutControlItem4 = new DevExpress.XtraLayout.LayoutControlItem();
            this.splitterItem1 = new DevExpress.XtraLayout.SplitterItem();
            this.splitterItem2 = new DevExpress.XtraLayout.SplitterItem();
            this.splitterItem3 = new DevExpress.XtraLayout.SplitterItem();
            this.layoutControl1 = new DevExpress.XtraLayout.LayoutControl();
            this.lockedItemsContextMenuStrip = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.currentSessionsContextMenuStrip = new System.Windows.Forms.ContextMenuStrip(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.ChildRoot)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.simpleSeparator1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.CurrentSessionsGrid)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.gridView1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.LockedItemsGrid)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.gridView2)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.CheckedOutDocsGrid)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.gridView3)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.SessionsGrid)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.gridView4)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.Root)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.checkedOutDocumentsGroup)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControlItem3)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.currentlyLockedItemsGroup)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControlItem2)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.currentSessionsGroup)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControlItem1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.sessionsGroup)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControlItem4)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.splitterItem1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.splitterItem2)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.splitterItem3)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControl1)).BeginInit();
            this.layoutControl1.SuspendLayout();
            this.SuspendLayout();
            // 
            // ChildRoot
            // 
            this.ChildRoot.EnableIndentsWithoutBorders = DevExpress.Utils.DefaultBoolean.True;
            this.ChildRoot.ExpandButtonVisible = true;
            this.ChildRoot.ExpandOnDoubleClick = true;
            this.ChildRoot.GroupStyle = DevExpress.Utils.GroupStyle.Card;
            this.ChildRoot.Location = new System.Drawing.Point(0, 0);
            this.ChildRoot.Name = "ChildRoot";
            this.ChildRoot.Size = new System.Drawing.Size(751, 464);
            this.ChildRoot.TextVisible = false;
            // 
            // simpleSeparator1
            // 
            this.simpleSeparator1.AllowHotTrack = false;
            this.simpleSeparator1.Location = new System.Drawing.Point(0, 215);
            this.simpleSeparator1.Name = "simpleSeparator1";
            this.simpleSeparator1.Size = new System.Drawing.Size(733, 1);
            // 
            // CurrentSessionsGrid
            // 
            this.CurrentSessionsGrid.Location = new System.Drawing.Point(14, 35);
            this.CurrentSessionsGrid.MainView = this.gridView1;
            this.CurrentSessionsGrid.Name = "CurrentSessionsGrid";
            this.CurrentSessionsGrid.Size = new System.Drawing.Size(881, 124);
            this.CurrentSessionsGrid.TabIndex = 4;
            this.CurrentSessionsGrid.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] {
            this.gridView1});
            // 
            // gridView1
            // 
            this.gridView1.Columns.AddRange(new DevExpress.XtraGrid.Columns.GridColumn[] {
            this.gridColumn_Icon,
            this.gridColumn_User,
            this.gridColumn_Start,
            this.gridColumn_LastActive,
            this.gridColumn_ComputerName});
            this.gridView1.GridControl = this.CurrentSessionsGrid;
            this.gridView1.Name = "gridView1";
            this.gridView1.OptionsBehavior.AlignGroupSummaryInGroupRow = DevExpress.Utils.DefaultBoolean.False;
            this.gridView1.OptionsBehavior.AllowAddRows = DevExpress.Utils.DefaultBoolean.False;
            this.gridView1.OptionsBehavior.AllowDeleteRows = DevExpress.Utils.DefaultBoolean.False;
            this.gridView1.OptionsBehavior.AllowPartialGroups = DevExpress.Utils.DefaultBoolean.False;
            this.gridView1.OptionsBehavior.AutoSelectAllInEditor = false;
            this.gridView1.OptionsBehavior.Editable = false;
            this.gridView1.OptionsBehavior.ReadOnly = true;
            this.gridView1.OptionsCustomization.AllowGroup = false;
            this.gridView1.OptionsCustomization.AllowMergedGrouping = DevExpress.Utils.DefaultBoolean.False;
            this.gridView1.OptionsCustomization.AllowQuickHideColumns = false;
            this.gridView1.OptionsSelection.EnableAppearanceFocusedCell = false;
            this.gridView1.OptionsView.GroupFooterShowMode = DevExpress.XtraGrid.Views.Grid.GroupFooterShowMode.Hidden;
            this.gridView1.OptionsView.ShowGroupPanel = false;
            this.gridView1.RowCellClick += new DevExpress.XtraGrid.Views.Grid.RowCellClickEventHandler(this.gridView1_RowCellClick);
            this.gridView1.CustomDrawCell += new DevExpress.XtraGrid.Views.Base.RowCellCustomDrawEventHandler(this.gridView1_CustomDrawCell);
            // 
            // gridColumn_Icon
            // 
            this.gridColumn_Icon.ImageOptions.Alignment = System.Drawing.StringAlignment.Center;
            this.gridColumn_Icon.MaxWidth = 20;
            this.gridColumn_Icon.Name = "gridColumn_Icon";
            this.gridColumn_Icon.OptionsColumn.AllowEdit = false;
            this.gridColumn_Icon.OptionsColumn.AllowSize = false;
            this.gridColumn_Icon.OptionsColumn.AllowSort = DevExpress.Utils.DefaultBoolean.False;
            this.gridColumn_Icon.OptionsColumn.FixedWidth = true;
            this.gridColumn_Icon.Visible = true;
            this.gridColumn_Icon.VisibleIndex = 0;
            this.gridColumn_Icon.Width = 20;
            // 
            // gridColumn_User
            // 
            this.gridColumn_User.AppearanceCell.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Underline);
            this.gridColumn_User.AppearanceCell.Options.UseFont = true;
            this.gridColumn_User.Caption = "User";
            this.gridColumn_User.FieldName = "User";
            this.gridColumn_User.Name = "gridColumn_User";
            this.gridColumn_User.Visible = true;
            this.gridColumn_User.VisibleIndex = 1;
            this.gridColumn_User.Width = 199;
            // 
            // gridColumn_Start
            // 
            this.gridColumn_Start.Caption = "Start";
            this.gridColumn_Start.DisplayFormat.FormatString = "g";
            this.gridColumn_Start.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime;
            this.gridColumn_Start.FieldName = "Start";
            this.gridColumn_Start.Name = "gridColumn_Start";
            this.gridColumn_Start.Visible = true;
            this.gridColumn_Start.VisibleIndex = 2;
            this.gridColumn_Start.Width = 199;
            // 
            // gridColumn_LastActive
            // 
            this.gridColumn_LastActive.Caption = "Last Active";
            this.gridColumn_LastActive.DisplayFormat.FormatString = "g";
            this.gridColumn_LastActive.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime;
            this.gridColumn_LastActive.FieldName = "LastActive";
            this.gridColumn_LastActive.Name = "gridColumn_LastActive";
            this.gridColumn_LastActive.Visible = true;
            this.gridColumn_LastActive.VisibleIndex = 3;
            this.gridColumn_LastActive.Width = 199;
            // 
            // gridColumn_ComputerName
            // 
            this.gridColumn_ComputerName.Caption = "Computer Name";
            this.gridColumn_ComputerName.FieldName = "ComputerName";
            this.gridColumn_ComputerName.Name = "gridColumn_ComputerName";
            this.gridColumn_ComputerName.Visible = true;
            this.gridColumn_ComputerName.VisibleIndex = 4;
            this.gridColumn_ComputerName.Width = 206;
            // 
            // LockedItemsGrid
            // 
            this.LockedItemsGrid.Location = new System.Drawing.Point(14, 218);
            this.LockedItemsGrid.MainView = this.gridView2;
            this.LockedItemsGrid.Name = "LockedItemsGrid";
            this.LockedItemsGrid.Size = new System.Drawing.Size(881, 113);
            this.LockedItemsGrid.TabIndex = 5;
            this.LockedItemsGrid.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] {
            this.gridView2});
            // 
            // gridView2
            // 
            this.gridView2.Columns.AddRange(new DevExpress.XtraGrid.Columns.GridColumn[] {
            this.gridColumn_LockedIcon,
            this.gridColumn_Record,
            this.gridColumn_LockedUser,
            this.gridColumn_LockedDate,
            this.gridColumn_LockedComputerName});
            this.gridView2.GridControl = this.LockedItemsGrid;
            this.gridView2.Name = "gridView2";
            this.gridView2.OptionsBehavior.AllowAddRows = DevExpress.Utils.DefaultBoolean.False;
            this.gridView2.OptionsBehavior.AllowDeleteRows = DevExpress.Utils.DefaultBoolean.False;
            this.gridView2.OptionsBehavior.Editable = false;
            this.gridView2.OptionsBehavior.ReadOnly = true;
            this.gridView2.OptionsSelection.EnableAppearanceFocusedCell = false;
            this.gridView2.OptionsSelection.MultiSelect = true;
            this.gridView2.OptionsView.ShowGroupPanel = false;
            this.gridView2.RowCellClick += new DevExpress.XtraGrid.Views.Grid.RowCellClickEventHandler(this.gridView2_RowCellClick);
            this.gridView2.CustomDrawCell += new DevExpress.XtraGrid.Views.Base.RowCellCustomDrawEventHandler(this.gridView2_CustomDrawCell);
            // 
            // gridColumn_LockedIcon
            // 
            this.gridColumn_LockedIcon.ImageOptions.Alignment = System.Drawing.StringAlignment.Center;
            this.gridColumn_LockedIcon.MaxWidth = 20;
            this.gridColumn_LockedIcon.Name = "gridColumn_LockedIcon";
            this.gridColumn_LockedIcon.OptionsColumn.AllowEdit = false;
            this.gridColumn_LockedIcon.OptionsColumn.AllowGroup = DevExpress.Utils.DefaultBoolean.False;
            this.gridColumn_LockedIcon.OptionsColumn.AllowMove = false;
            this.gridColumn_LockedIcon.OptionsColumn.AllowSize = false;
            this.gridColumn_LockedIcon.OptionsColumn.ReadOnly = true;
            this.gridColumn_LockedIcon.Visible = true;
            this.gridColumn_LockedIcon.VisibleIndex = 0;
            this.gridColumn_LockedIcon.Width = 20;
            // 
            // gridColumn_Record
            // 
            this.gridColumn_Record.AppearanceCell.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Underline);
            this.gridColumn_Record.AppearanceCell.Options.UseFont = true;
            this.gridColumn_Record.Caption = "Record";
            this.gridColumn_Record.FieldName = "Record";
            this.gridColumn_Record.Name = "gridColumn_Record";
            this.gridColumn_Record.Visible = true;
            this.gridColumn_Record.VisibleIndex = 1;
            // 
            // gridColumn_LockedUser
            // 
            this.gridColumn_LockedUser.AppearanceCell.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Underline);
            this.gridColumn_LockedUser.AppearanceCell.Options.UseFont = true;
            this.gridColumn_LockedUser.Caption = "User";
            this.gridColumn_LockedUser.FieldName = "User";
            this.gridColumn_LockedUser.Name = "gridColumn_LockedUser";
            this.gridColumn_LockedUser.Visible = true;
            this.gridColumn_LockedUser.VisibleIndex = 2;
            // 
            // gridColumn_LockedDate
            // 
            this.gridColumn_LockedDate.Caption = "Date";
            this.gridColumn_LockedDate.DisplayFormat.FormatString = "g";
            this.gridColumn_LockedDate.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime;
            this.gridColumn_LockedDate.FieldName = "Date";
            this.gridColumn_LockedDate.Name = "gridColumn_LockedDate";
            this.gridColumn_LockedDate.Visible = true;
            this.gridColumn_LockedDate.VisibleIndex = 3;
            // 
            // gridColumn_LockedComputerName
            // 
            this.gridColumn_LockedComputerName.Caption = "Computer Name";
            this.gridColumn_LockedComputerName.FieldName = "ComputerName";
            this.gridColumn_LockedComputerName.Name = "gridColumn_LockedComputerName";
            this.gridColumn_LockedComputerName.Visible = true;
            this.gridColumn_LockedComputerName.VisibleIndex = 4;
            // 
            // CheckedOutDocsGrid
            // 
            this.CheckedOutDocsGrid.Location = new System.Drawing.Point(14, 390);
            this.CheckedOutDocsGrid.MainView = this.gridView3;
            this.CheckedOutDocsGrid.Name = "CheckedOutDocsGrid";
            this.CheckedOutDocsGrid.Size = new System.Drawing.Size(881, 86);
            this.CheckedOutDocsGrid.TabIndex = 6;
            this.CheckedOutDocsGrid.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] {
            this.gridView3});
            // 
            // gridView3
            // 
            this.gridView3.Columns.AddRange(new DevExpress.XtraGrid.Columns.GridColumn[] {
            this.gridColumn_CheckedOutDoc_DocName,
            this.gridColumn_CheckedOutDoc_LockedBy,
            this.gridColumn_CheckedOutDoc_LockedSince,
            this.gridColumn_CheckedOutDoc_LockedOn});
            this.gridView3.GridControl = this.CheckedOutDocsGrid;
            this.gridView3.Name = "gridView3";
            this.gridView3.OptionsBehavior.Editable = false;
            this.gridView3.OptionsBehavior.ReadOnly = true;
            this.gridView3.OptionsSelection.EnableAppearanceFocusedCell = false;
            this.gridView3.OptionsView.ShowGroupPanel = false;
            this.gridView3.RowCellClick += new DevExpress.XtraGrid.Views.Grid.RowCellClickEventHandler(this.gridView3_RowCellClick);
            // 
            // gridColumn_CheckedOutDoc_DocName
            // 
            this.gridColumn_CheckedOutDoc_DocName.Caption = "Document name";
            this.gridColumn_CheckedOutDoc_DocName.FieldName = "DocumentName";
            this.gridColumn_CheckedOutDoc_DocName.Name = "gridColumn_CheckedOutDoc_DocName";
            this.gridColumn_CheckedOutDoc_DocName.Visible = true;
            this.gridColumn_CheckedOutDoc_DocName.VisibleIndex = 0;
            // 
            // gridColumn_CheckedOutDoc_LockedBy
            // 
            this.gridColumn_CheckedOutDoc_LockedBy.AppearanceCell.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Underline);
            this.gridColumn_CheckedOutDoc_LockedBy.AppearanceCell.Options.UseFont = true;
            this.gridColumn_CheckedOutDoc_LockedBy.Caption = "Locked by";
            this.gridColumn_CheckedOutDoc_LockedBy.FieldName = "LockedBy";
            this.gridColumn_CheckedOutDoc_LockedBy.Name = "gridColumn_CheckedOutDoc_LockedBy";
            this.gridColumn_CheckedOutDoc_LockedBy.Visible = true;
            this.gridColumn_CheckedOutDoc_LockedBy.VisibleIndex = 1;
            // 
            // gridColumn_CheckedOutDoc_LockedSince
            // 
            this.gridColumn_CheckedOutDoc_LockedSince.Caption = "Locked since";
            this.gridColumn_CheckedOutDoc_LockedSince.DisplayFormat.FormatString = "g";
            this.gridColumn_CheckedOutDoc_LockedSince.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime;
            this.gridColumn_CheckedOutDoc_LockedSince.FieldName = "LockedSince";
            this.gridColumn_CheckedOutDoc_LockedSince.Name = "gridColumn_CheckedOutDoc_LockedSince";
            this.gridColumn_CheckedOutDoc_LockedSince.OptionsColumn.AllowGroup = DevExpress.Utils.DefaultBoolean.True;
            this.gridColumn_CheckedOutDoc_LockedSince.Visible = true;
            this.gridColumn_CheckedOutDoc_LockedSince.VisibleIndex = 2;
            // 
            // gridColumn_CheckedOutDoc_LockedOn
            // 
            this.gridColumn_CheckedOutDoc_LockedOn.Caption = "Locked on";
            this.gridColumn_CheckedOutDoc_LockedOn.FieldName = "LockedOn";
            this.gridColumn_CheckedOutDoc_LockedOn.Name = "gridColumn_CheckedOutDoc_LockedOn";
            this.gridColumn_CheckedOutDoc_LockedOn.Visible = true;
            this.gridColumn_CheckedOutDoc_LockedOn.VisibleIndex = 3;
            // 
            // SessionsGrid
            // 
            this.SessionsGrid.Location = new System.Drawing.Point(14, 535);
            this.SessionsGrid.MainView = this.gridView4;
            this.SessionsGrid.Name = "SessionsGrid";
            this.SessionsGrid.Size = new System.Drawing.Size(881, 184);
            this.SessionsGrid.TabIndex = 7;
            this.SessionsGrid.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] {
            this.gridView4});
            // 
            // gridView4
            // 
            this.gridView4.Columns.AddRange(new DevExpress.XtraGrid.Columns.GridColumn[] {
            this.gridColumn_SessionIcon,
            this.gridColumn_SessionUser,
            this.gridColumn_SessionType,
            this.gridColumn_SessionCount,
            this.gridColumn_SessionDate});
            this.gridView4.GridControl = this.SessionsGrid;
            this.gridView4.GroupCount = 1;
            this.gridView4.Name = "gridView4";
            this.gridView4.OptionsBehavior.Editable = false;
            this.gridView4.OptionsBehavior.ReadOnly = true;
            this.gridView4.OptionsSelection.EnableAppearanceFocusedCell = false;
            this.gridView4.SortInfo.AddRange(new DevExpress.XtraGrid.Columns.GridColumnSortInfo[] {
            new DevExpress.XtraGrid.Columns.GridColumnSortInfo(this.gridColumn_SessionDate, DevExpress.Data.ColumnSortOrder.Ascending)});
            this.gridView4.RowCellClick += new DevExpress.XtraGrid.Views.Grid.RowCellClickEventHandler(this.gridView4_RowCellClick);
            this.gridView4.CustomDrawCell += new DevExpress.XtraGrid.Views.Base.RowCellCustomDrawEventHandler(this.gridView4_CustomDrawCell);
            // 
            // gridColumn_SessionIcon
            // 
            this.gridColumn_SessionIcon.Caption = "gridColumn1";
            this.gridColumn_SessionIcon.ImageOptions.Alignment = System.Drawing.StringAlignment.Center;
            this.gridColumn_SessionIcon.MaxWidth = 20;
            this.gridColumn_SessionIcon.Name = "gridColumn_SessionIcon";
            this.gridColumn_SessionIcon.OptionsColumn.AllowEdit = false;
            this.gridColumn_SessionIcon.OptionsColumn.AllowFocus = false;
            this.gridColumn_SessionIcon.OptionsColumn.AllowIncrementalSearch = false;
            this.gridColumn_SessionIcon.OptionsColumn.AllowMove = false;
            this.gridColumn_SessionIcon.OptionsColumn.AllowSize = false;
            this.gridColumn_SessionIcon.Visible = true;
            this.gridColumn_SessionIcon.VisibleIndex = 0;
            this.gridColumn_SessionIcon.Width = 20;
            // 
            // gridColumn_SessionUser
            // 
            this.gridColumn_SessionUser.AppearanceCell.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Underline);
            this.gridColumn_SessionUser.AppearanceCell.Options.UseFont = true;
            this.gridColumn_SessionUser.Caption = "User";
            this.gridColumn_SessionUser.FieldName = "User";
            this.gridColumn_SessionUser.Name = "gridColumn_SessionUser";
            this.gridColumn_SessionUser.Visible = true;
            this.gridColumn_SessionUser.VisibleIndex = 1;
            // 
            // gridColumn_SessionType
            // 
            this.gridColumn_SessionType.Caption = "Type";
            this.gridColumn_SessionType.FieldName = "Type";
            this.gridColumn_SessionType.Name = "gridColumn_SessionType";
            this.gridColumn_SessionType.Visible = true;
            this.gridColumn_SessionType.VisibleIndex = 2;
            // 
            // gridColumn_SessionCount
            // 
            this.gridColumn_SessionCount.AppearanceHeader.Options.UseTextOptions = true;
            this.gridColumn_SessionCount.AppearanceHeader.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center;
            this.gridColumn_SessionCount.Caption = "Count";
            this.gridColumn_SessionCount.FieldName = "Count";
            this.gridColumn_SessionCount.MaxWidth = 50;
            this.gridColumn_SessionCount.Name = "gridColumn_SessionCount";
            this.gridColumn_SessionCount.Visible = true;
            this.gridColumn_SessionCount.VisibleIndex = 3;
            this.gridColumn_SessionCount.Width = 20;
            // 
            // gridColumn_SessionDate
            // 
            this.gridColumn_SessionDate.Caption = "Date";
            this.gridColumn_SessionDate.FieldName = "Date";
            this.gridColumn_SessionDate.GroupInterval = DevExpress.XtraGrid.ColumnGroupInterval.Value;
            this.gridColumn_SessionDate.Name = "gridColumn_SessionDate";
            this.gridColumn_SessionDate.Visible = true;
            this.gridColumn_SessionDate.VisibleIndex = 3;
            // 
            // currentSessionToolBar_Refresh
            // 
            this.currentSessionToolBar_Refresh.BeginGroup = true;
            this.currentSessionToolBar_Refresh.Caption = "Refresh";
            this.currentSessionToolBar_Refresh.Name = "currentSessionToolBar_Refresh";
            // 
            // Root
            // 
            this.Root.ExpandButtonVisible = true;
            this.Root.ExpandOnDoubleClick = true;
            this.Root.GroupBordersVisible = false;
            this.Root.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.checkedOutDocumentsGroup,
            this.currentlyLockedItemsGroup,
            this.currentSessionsGroup,
            this.sessionsGroup,
            this.splitterItem1,
            this.splitterItem2,
            this.splitterItem3});
            this.Root.Name = "Root";
            this.Root.Size = new System.Drawing.Size(909, 733);
            this.Root.TextVisible = false;
            // 
            // checkedOutDocumentsGroup
            // 
            this.checkedOutDocumentsGroup.ExpandButtonVisible = true;
            this.checkedOutDocumentsGroup.ExpandOnDoubleClick = true;
            this.checkedOutDocumentsGroup.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.layoutControlItem3});
            this.checkedOutDocumentsGroup.Location = new System.Drawing.Point(0, 355);
            this.checkedOutDocumentsGroup.Name = "checkedOutDocumentsGroup";
            this.checkedOutDocumentsGroup.Size = new System.Drawing.Size(909, 135);
            this.checkedOutDocumentsGroup.Text = "Checked-out documents";
            // 
            // layoutControlItem3
            // 
            this.layoutControlItem3.Control = this.CheckedOutDocsGrid;
            this.layoutControlItem3.Location = new System.Drawing.Point(0, 0);
            this.layoutControlItem3.Name = "layoutControlItem3";
            this.layoutControlItem3.Size = new System.Drawing.Size(885, 90);
            this.layoutControlItem3.TextSize = new System.Drawing.Size(0, 0);
            this.layoutControlItem3.TextVisible = false;
            // 
            // currentlyLockedItemsGroup
            // 
            this.currentlyLockedItemsGroup.ExpandButtonVisible = true;
            this.currentlyLockedItemsGroup.ExpandOnDoubleClick = true;
            this.currentlyLockedItemsGroup.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.layoutControlItem2});
            this.currentlyLockedItemsGroup.Location = new System.Drawing.Point(0, 183);
            this.currentlyLockedItemsGroup.Name = "currentlyLockedItemsGroup";
            this.currentlyLockedItemsGroup.Size = new System.Drawing.Size(909, 162);
            this.currentlyLockedItemsGroup.Text = "Currently locked Items";
            // 
            // layoutControlItem2
            // 
            this.layoutControlItem2.Control = this.LockedItemsGrid;
            this.layoutControlItem2.Location = new System.Drawing.Point(0, 0);
            this.layoutControlItem2.Name = "layoutControlItem2";
            this.layoutControlItem2.Size = new System.Drawing.Size(885, 117);
            this.layoutControlItem2.TextSize = new System.Drawing.Size(0, 0);
            this.layoutControlItem2.TextVisible = false;
            // 
            // currentSessionsGroup
            // 
            this.currentSessionsGroup.ExpandButtonVisible = true;
            this.currentSessionsGroup.ExpandOnDoubleClick = true;
            this.currentSessionsGroup.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.layoutControlItem1});
            this.currentSessionsGroup.Location = new System.Drawing.Point(0, 0);
            this.currentSessionsGroup.Name = "currentSessionsGroup";
            this.currentSessionsGroup.Size = new System.Drawing.Size(909, 173);
            this.currentSessionsGroup.Text = "Current Sessions";
            // 
            // layoutControlItem1
            // 
            this.layoutControlItem1.Control = this.CurrentSessionsGrid;
            this.layoutControlItem1.Location = new System.Drawing.Point(0, 0);
            this.layoutControlItem1.Name = "layoutControlItem1";
            this.layoutControlItem1.Size = new System.Drawing.Size(885, 128);
            this.layoutControlItem1.TextSize = new System.Drawing.Size(0, 0);
            this.layoutControlItem1.TextVisible = false;
            // 
            // sessionsGroup
            // 
            this.sessionsGroup.ExpandButtonVisible = true;
            this.sessionsGroup.ExpandOnDoubleClick = true;
            this.sessionsGroup.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.layoutControlItem4});
            this.sessionsGroup.Location = new System.Drawing.Point(0, 500);
            this.sessionsGroup.Name = "sessionsGroup";
            this.sessionsGroup.Size = new System.Drawing.Size(909, 233);
            this.sessionsGroup.Text = "Sessions";
            // 
            // layoutControlItem4
            // 
            this.layoutControlItem4.Control = this.SessionsGrid;
            this.layoutControlItem4.Location = new System.Drawing.Point(0, 0);
            this.layoutControlItem4.Name = "layoutControlItem4";
            this.layoutControlItem4.Size = new System.Drawing.Size(885, 188);
            this.layoutControlItem4.TextSize = new System.Drawing.Size(0, 0);
            this.layoutControlItem4.TextVisible = false;
            // 
            // splitterItem1
            // 
            this.splitterItem1.AllowHotTrack = true;
            this.splitterItem1.Location = new System.Drawing.Point(0, 173);
            this.splitterItem1.Name = "splitterItem1";
            this.splitterItem1.Size = new System.Drawing.Size(909, 10);
            // 
            // splitterItem2
            // 
            this.splitterItem2.AllowHotTrack = true;
            this.splitterItem2.Location = new System.Drawing.Point(0, 345);
            this.splitterItem2.Name = "splitterItem2";
            this.splitterItem2.Size = new System.Drawing.Size(909, 10);
            // 
            // splitterItem3
            // 
            this.splitterItem3.AllowHotTrack = true;
            this.splitterItem3.Location = new System.Drawing.Point(0, 490);
            this.splitterItem3.Name = "splitterItem3";
            this.splitterItem3.Size = new System.Drawing.Size(909, 10);
            // 
            // layoutControl1
            // 
            this.layoutControl1.AllowCustomization = false;
            this.layoutControl1.Controls.Add(this.SessionsGrid);
            this.layoutControl1.Controls.Add(this.CheckedOutDocsGrid);
            this.layoutControl1.Controls.Add(this.LockedItemsGrid);
            this.layoutControl1.Controls.Add(this.CurrentSessionsGrid);
            this.layoutControl1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.layoutControl1.Location = new System.Drawing.Point(0, 0);
            this.layoutControl1.Name = "layoutControl1";
            this.layoutControl1.OptionsCustomizationForm.DesignTimeCustomizationFormPositionAndSize = new System.Drawing.Rectangle(953, 150, 650, 400);
            this.layoutControl1.Root = this.Root;
            this.layoutControl1.Size = new System.Drawing.Size(909, 733);
            this.layoutControl1.TabIndex = 0;
            this.layoutControl1.Text = "layoutControl1";
            // 
            // lockedItemsContextMenuStrip
            // 
            this.lockedItemsContextMenuStrip.Name = "lockedItemsContextMenuStrip";
            this.lockedItemsContextMenuStrip.Size = new System.Drawing.Size(61, 4);
            // 
            // currentSessionsContextMenuStrip
            // 
            this.currentSessionsContextMenuStrip.Name = "sessionsContextMenuStrip";
            this.currentSessionsContextMenuStrip.Size = new System.Drawing.Size(61, 4);
            // 
            // CurrentActivitiesView
            // 
            this.Controls.Add(this.layoutControl1);
            this.Name = "CurrentActivitiesView";
            this.Size = new System.Drawing.Size(909, 733);
            ((System.ComponentModel.ISupportInitialize)(this.ChildRoot)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.simpleSeparator1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.CurrentSessionsGrid)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.gridView1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.LockedItemsGrid)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.gridView2)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.CheckedOutDocsGrid)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.gridView3)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.SessionsGrid)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.gridView4)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.Root)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.checkedOutDocumentsGroup)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControlItem3)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.currentlyLockedItemsGroup)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControlItem2)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.currentSessionsGroup)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControlItem1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.sessionsGroup)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControlItem4)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.splitterItem1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.splitterItem2)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.splitterItem3)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControl1)).EndInit();
            this.layoutControl1.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        private DevExpress.XtraLayout.LayoutControlGroup ChildRoot;
        private DevExpress.XtraGrid.GridControl CurrentSessionsGrid;
        private DevExpress.XtraGrid.Views.Grid.GridView gridView1;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn_Icon;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn_User;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn_Start;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn_LastActive;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn_ComputerName;
        private DevExpress.XtraGrid.GridControl LockedItemsGrid;
        private DevExpress.XtraGrid.Views.Grid.GridView gridView2;
        private DevExpress.XtraGrid.GridControl CheckedOutDocsGrid;
        private DevExpress.XtraGrid.Views.Grid.GridView gridView3;
        private DevExpress.XtraGrid.GridControl SessionsGrid;
        private DevExpress.XtraGrid.Views.Grid.GridView gridView4;
        private DevExpress.XtraToolbox.ToolboxItem currentSessionToolBar_Refresh;
        private DevExpress.XtraLayout.LayoutControlGroup Root;
        private DevExpress.XtraLayout.LayoutControlGroup checkedOutDocumentsGroup;
        private DevExpress.XtraLayout.LayoutControlItem layoutControlItem3;
        private DevExpress.XtraLayout.LayoutControlGroup currentlyLockedItemsGroup;
        private DevExpress.XtraLayout.LayoutControlItem layoutControlItem2;
        private DevExpress.XtraLayout.LayoutControlGroup currentSessionsGroup;
        private DevExpress.XtraLayout.LayoutControlItem layoutControlItem1;
        private DevExpress.XtraLayout.LayoutControlGroup sessionsGroup;
        private DevExpress.XtraLayout.LayoutControlItem layoutControlItem4;
        private DevExpress.XtraLayout.LayoutControl layoutControl1;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn_Record;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn_LockedUser;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn_LockedDate;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn_LockedComputerName;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn_CheckedOutDoc_DocName;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn_CheckedOutDoc_LockedBy;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn_CheckedOutDoc_LockedSince;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn_CheckedOutDoc_LockedOn;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn_SessionUser;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn_SessionType;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn_SessionCount;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn_SessionDate;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn_LockedIcon;
        private DevExpress.XtraGrid.Columns.GridColumn gridColumn_SessionIcon;
        private DevExpress.XtraLayout.SplitterItem splitterItem1;
        private DevExpress.XtraLayout.SplitterItem splitterItem2;
        private DevExpress.XtraLayout.SplitterItem splitterItem3;
        private DevExpress.XtraLayout.SimpleSeparator simpleSeparator1;
        private System.Windows.Forms.ContextMenuStrip lockedItemsContextMenuStrip;
        private System.Windows.Forms.ContextMenuStrip currentSessionsContextMenuStrip;
    }
}
