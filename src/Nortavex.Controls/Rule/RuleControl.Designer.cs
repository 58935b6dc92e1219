namespace Nortavex.Controls.Rule
{
    partial class RuleControl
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
            this.layoutControl = new DevExpress.XtraLayout.LayoutControl();
            this.teName = new DevExpress.XtraEditors.TextEdit();
            this.fcCondition = new DevExpress.XtraEditors.FilterControl();
            this.gcActions = new DevExpress.XtraGrid.GridControl();
            this.gvActions = new DevExpress.XtraGrid.Views.Grid.GridView();
            this.colActionIsActive = new DevExpress.XtraGrid.Columns.GridColumn();
            this.riceActionIsActive = new DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit();
            this.colActionName = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colActionValue = new DevExpress.XtraGrid.Columns.GridColumn();
            this.ribeActionValue = new DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit();
            this.lcgRoot = new DevExpress.XtraLayout.LayoutControlGroup();
            this.lcgMain = new DevExpress.XtraLayout.LayoutControlGroup();
            this.lcgActions = new DevExpress.XtraLayout.LayoutControlGroup();
            this.lciActions = new DevExpress.XtraLayout.LayoutControlItem();
            this.lcgCondition = new DevExpress.XtraLayout.LayoutControlGroup();
            this.lciCondition = new DevExpress.XtraLayout.LayoutControlItem();
            this.splitterItem = new DevExpress.XtraLayout.SplitterItem();
            this.lciName = new DevExpress.XtraLayout.LayoutControlItem();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControl)).BeginInit();
            this.layoutControl.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.teName.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.gcActions)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.gvActions)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.riceActionIsActive)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.ribeActionValue)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgRoot)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgMain)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgActions)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciActions)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgCondition)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciCondition)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.splitterItem)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciName)).BeginInit();
            this.SuspendLayout();
            // 
            // layoutControl
            // 
            this.layoutControl.AllowCustomization = false;
            this.layoutControl.Controls.Add(this.teName);
            this.layoutControl.Controls.Add(this.fcCondition);
            this.layoutControl.Controls.Add(this.gcActions);
            this.layoutControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.layoutControl.Location = new System.Drawing.Point(0, 0);
            this.layoutControl.Name = "layoutControl";
            this.layoutControl.OptionsCustomizationForm.DesignTimeCustomizationFormPositionAndSize = new System.Drawing.Rectangle(751, 105, 650, 400);
            this.layoutControl.Root = this.lcgRoot;
            this.layoutControl.Size = new System.Drawing.Size(704, 382);
            this.layoutControl.TabIndex = 0;
            this.layoutControl.Text = "dataLayoutControl";
            // 
            // teName
            // 
            this.teName.Location = new System.Drawing.Point(38, 4);
            this.teName.Name = "teName";
            this.teName.Size = new System.Drawing.Size(662, 20);
            this.teName.StyleController = this.layoutControl;
            this.teName.TabIndex = 7;
            // 
            // fcCondition
            // 
            this.fcCondition.Cursor = System.Windows.Forms.Cursors.Arrow;
            this.fcCondition.Location = new System.Drawing.Point(7, 49);
            this.fcCondition.Name = "fcCondition";
            this.fcCondition.Size = new System.Drawing.Size(690, 129);
            this.fcCondition.TabIndex = 6;
            // 
            // gcActions
            // 
            this.gcActions.Location = new System.Drawing.Point(7, 211);
            this.gcActions.MainView = this.gvActions;
            this.gcActions.Name = "gcActions";
            this.gcActions.RepositoryItems.AddRange(new DevExpress.XtraEditors.Repository.RepositoryItem[] {
            this.riceActionIsActive,
            this.ribeActionValue});
            this.gcActions.Size = new System.Drawing.Size(690, 164);
            this.gcActions.TabIndex = 5;
            this.gcActions.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] {
            this.gvActions});
            // 
            // gvActions
            // 
            this.gvActions.Columns.AddRange(new DevExpress.XtraGrid.Columns.GridColumn[] {
            this.colActionIsActive,
            this.colActionName,
            this.colActionValue});
            this.gvActions.GridControl = this.gcActions;
            this.gvActions.Name = "gvActions";
            this.gvActions.OptionsCustomization.AllowColumnMoving = false;
            this.gvActions.OptionsCustomization.AllowGroup = false;
            this.gvActions.OptionsCustomization.AllowQuickHideColumns = false;
            this.gvActions.OptionsView.ShowGroupPanel = false;
            this.gvActions.OptionsView.ShowIndicator = false;
            // 
            // colActionIsActive
            // 
            this.colActionIsActive.ColumnEdit = this.riceActionIsActive;
            this.colActionIsActive.FieldName = "IsActive";
            this.colActionIsActive.Name = "colActionIsActive";
            this.colActionIsActive.OptionsColumn.FixedWidth = true;
            this.colActionIsActive.OptionsColumn.ImmediateUpdateRowPosition = DevExpress.Utils.DefaultBoolean.True;
            this.colActionIsActive.OptionsColumn.ShowCaption = false;
            this.colActionIsActive.OptionsColumn.ShowInCustomizationForm = false;
            this.colActionIsActive.Visible = true;
            this.colActionIsActive.VisibleIndex = 0;
            this.colActionIsActive.Width = 20;
            // 
            // riceActionIsActive
            // 
            this.riceActionIsActive.AutoHeight = false;
            this.riceActionIsActive.Name = "riceActionIsActive";
            this.riceActionIsActive.NullStyle = DevExpress.XtraEditors.Controls.StyleIndeterminate.Grayed;
            // 
            // colActionName
            // 
            this.colActionName.Caption = "Name";
            this.colActionName.FieldName = "Name";
            this.colActionName.Name = "colActionName";
            this.colActionName.OptionsColumn.AllowEdit = false;
            this.colActionName.OptionsColumn.ReadOnly = true;
            this.colActionName.Visible = true;
            this.colActionName.VisibleIndex = 1;
            this.colActionName.Width = 312;
            // 
            // colActionValue
            // 
            this.colActionValue.Caption = "Value";
            this.colActionValue.ColumnEdit = this.ribeActionValue;
            this.colActionValue.FieldName = "DisplayText";
            this.colActionValue.Name = "colActionValue";
            this.colActionValue.OptionsColumn.ImmediateUpdateRowPosition = DevExpress.Utils.DefaultBoolean.True;
            this.colActionValue.OptionsColumn.ReadOnly = true;
            this.colActionValue.Visible = true;
            this.colActionValue.VisibleIndex = 2;
            this.colActionValue.Width = 330;
            // 
            // ribeActionValue
            // 
            this.ribeActionValue.AutoHeight = false;
            this.ribeActionValue.Buttons.AddRange(new DevExpress.XtraEditors.Controls.EditorButton[] {
            new DevExpress.XtraEditors.Controls.EditorButton()});
            this.ribeActionValue.Name = "ribeActionValue";
            this.ribeActionValue.ReadOnly = true;
            this.ribeActionValue.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.HideTextEditor;
            // 
            // lcgRoot
            // 
            this.lcgRoot.EnableIndentsWithoutBorders = DevExpress.Utils.DefaultBoolean.True;
            this.lcgRoot.GroupBordersVisible = false;
            this.lcgRoot.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.lcgMain});
            this.lcgRoot.Name = "Root";
            this.lcgRoot.Padding = new DevExpress.XtraLayout.Utils.Padding(2, 2, 2, 2);
            this.lcgRoot.Size = new System.Drawing.Size(704, 382);
            this.lcgRoot.TextVisible = false;
            // 
            // lcgMain
            // 
            this.lcgMain.AllowDrawBackground = false;
            this.lcgMain.GroupBordersVisible = false;
            this.lcgMain.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.lcgActions,
            this.lcgCondition,
            this.splitterItem,
            this.lciName});
            this.lcgMain.Location = new System.Drawing.Point(0, 0);
            this.lcgMain.Name = "lcgMain";
            this.lcgMain.Size = new System.Drawing.Size(700, 378);
            // 
            // lcgActions
            // 
            this.lcgActions.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.lciActions});
            this.lcgActions.Location = new System.Drawing.Point(0, 186);
            this.lcgActions.Name = "lcgActions";
            this.lcgActions.Padding = new DevExpress.XtraLayout.Utils.Padding(0, 0, 0, 0);
            this.lcgActions.Size = new System.Drawing.Size(700, 192);
            this.lcgActions.Text = "Actions:";
            // 
            // lciActions
            // 
            this.lciActions.Control = this.gcActions;
            this.lciActions.Location = new System.Drawing.Point(0, 0);
            this.lciActions.Name = "lciActions";
            this.lciActions.Size = new System.Drawing.Size(694, 168);
            this.lciActions.StartNewLine = true;
            this.lciActions.Text = "Actions";
            this.lciActions.TextSize = new System.Drawing.Size(0, 0);
            this.lciActions.TextVisible = false;
            // 
            // lcgCondition
            // 
            this.lcgCondition.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.lciCondition});
            this.lcgCondition.Location = new System.Drawing.Point(0, 24);
            this.lcgCondition.Name = "lcgCondition";
            this.lcgCondition.Padding = new DevExpress.XtraLayout.Utils.Padding(0, 0, 0, 0);
            this.lcgCondition.Size = new System.Drawing.Size(700, 157);
            this.lcgCondition.Text = "Condition:";
            // 
            // lciCondition
            // 
            this.lciCondition.Control = this.fcCondition;
            this.lciCondition.Location = new System.Drawing.Point(0, 0);
            this.lciCondition.Name = "lciCondition";
            this.lciCondition.Size = new System.Drawing.Size(694, 133);
            this.lciCondition.TextSize = new System.Drawing.Size(0, 0);
            this.lciCondition.TextVisible = false;
            // 
            // splitterItem
            // 
            this.splitterItem.AllowHotTrack = true;
            this.splitterItem.Location = new System.Drawing.Point(0, 181);
            this.splitterItem.Name = "splitterItem";
            this.splitterItem.Size = new System.Drawing.Size(700, 5);
            // 
            // lciName
            // 
            this.lciName.Control = this.teName;
            this.lciName.Location = new System.Drawing.Point(0, 0);
            this.lciName.Name = "lciName";
            this.lciName.Size = new System.Drawing.Size(700, 24);
            this.lciName.Text = "Name:";
            this.lciName.TextSize = new System.Drawing.Size(31, 13);
            // 
            // RuleControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.layoutControl);
            this.Name = "EmailRuleControl";
            this.Size = new System.Drawing.Size(704, 382);
            ((System.ComponentModel.ISupportInitialize)(this.layoutControl)).EndInit();
            this.layoutControl.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.teName.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.gcActions)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.gvActions)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.riceActionIsActive)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.ribeActionValue)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgRoot)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgMain)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgActions)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciActions)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgCondition)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciCondition)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.splitterItem)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciName)).EndInit();
            this.ResumeLayout(false);
        }

        #endregion

        private DevExpress.XtraLayout.LayoutControl layoutControl;
        private DevExpress.XtraLayout.LayoutControlGroup lcgRoot;
        private DevExpress.XtraGrid.GridControl gcActions;
        private DevExpress.XtraGrid.Views.Grid.GridView gvActions;
        private DevExpress.XtraLayout.LayoutControlGroup lcgMain;
        private DevExpress.XtraLayout.LayoutControlItem lciActions;
        private DevExpress.XtraGrid.Columns.GridColumn colActionIsActive;
        private DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit riceActionIsActive;
        private DevExpress.XtraGrid.Columns.GridColumn colActionName;
        private DevExpress.XtraGrid.Columns.GridColumn colActionValue;
        private DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit ribeActionValue;
        private DevExpress.XtraLayout.LayoutControlGroup lcgActions;
        private DevExpress.XtraEditors.FilterControl fcCondition;
        private DevExpress.XtraLayout.LayoutControlItem lciCondition;
        private DevExpress.XtraLayout.LayoutControlGroup lcgCondition;
        private DevExpress.XtraLayout.SplitterItem splitterItem;
        private DevExpress.XtraEditors.TextEdit teName;
        private DevExpress.XtraLayout.LayoutControlItem lciName;
    }
}
