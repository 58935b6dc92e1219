namespace Nortavex.Controls.Gantt.Helpers
{
    using DevExpress.XtraEditors;
    using DevExpress.XtraGrid;
    using DevExpress.XtraGrid.Columns;
    using DevExpress.XtraGrid.Views.BandedGrid;
    using DevExpress.XtraGrid.Views.Base;
    using DevExpress.XtraGrid.Views.Grid;
    using DevExpress.XtraPrinting;
    using DevExpress.XtraScheduler;
    using DevExpress.XtraScheduler.Localization;
    using DevExpress.XtraScheduler.Native;
    using DevExpress.XtraScheduler.UI;
    using System;
    using System.Drawing;
    using System.Windows.Forms;

    internal class InitializeHelper
    {
        public static void InitControls(
            SchedulerControl schedulerControl, 
            ResourcesTree resourcesTree, 
            SplitContainerControl splitContainerControl,
            SchedulerStorage schedulerStorage,
            TranslationHelper translationHelper)
        {
            InitSchedulerStorage(schedulerStorage);
            InitSchedulerControl(schedulerControl, schedulerStorage);
            InitResourceTree(resourcesTree, schedulerControl, translationHelper);
            InitSplitter(splitContainerControl, resourcesTree, schedulerControl);
        }

        private static void InitGanttView(SchedulerControl schedulerControl)
        {
            var view = schedulerControl.Views.GanttView;
            var appearance = view.Appearance;

            appearance.AlternateHeaderCaption.BackColor = Color.FromArgb(225, 242, 250);
            appearance.AlternateHeaderCaption.BackColor2 = Color.FromArgb(225, 242, 250);
            appearance.AlternateHeaderCaption.Options.UseBackColor = true;
            appearance.AlternateHeaderCaptionLine.BackColor = Color.FromArgb(225, 242, 250);
            appearance.AlternateHeaderCaptionLine.BackColor2 = Color.FromArgb(225, 242, 250);
            appearance.AlternateHeaderCaptionLine.Options.UseBackColor = true;
            appearance.HeaderCaption.BackColor = Color.FromArgb(225, 242, 250);
            appearance.HeaderCaption.BackColor2 = Color.FromArgb(225, 242, 250);
            appearance.HeaderCaption.Options.UseBackColor = true;
            appearance.HeaderCaptionLine.BackColor = Color.FromArgb(225, 242, 250);
            appearance.HeaderCaptionLine.BackColor2 = Color.FromArgb(225, 242, 250);
            appearance.HeaderCaptionLine.Options.UseBackColor = true;
            appearance.ResourceHeaderCaption.BackColor = Color.FromArgb(225, 242, 250);
            appearance.ResourceHeaderCaption.BackColor2 = Color.FromArgb(225, 242, 250);
            appearance.ResourceHeaderCaption.Options.UseBackColor = true;
            appearance.ResourceHeaderCaptionLine.BackColor = Color.FromArgb(225, 242, 250);
            appearance.ResourceHeaderCaptionLine.BackColor2 = Color.FromArgb(225, 242, 250);
            appearance.ResourceHeaderCaptionLine.Options.UseBackColor = true;
            appearance.Appointment.TextOptions.Trimming = DevExpress.Utils.Trimming.EllipsisCharacter;
            view.AppointmentDisplayOptions.ContinueArrowDisplayType = AppointmentContinueArrowDisplayType.Never;
            view.CellsAutoHeightOptions.Enabled = false;
            view.AppointmentDisplayOptions.AppointmentAutoHeight = false;
            view.GroupSeparatorWidth = 2;
            view.NavigationButtonVisibility = NavigationButtonVisibility.Never;
            view.ShowMoreButtons = true;
            view.TimelineScrollBarVisible = true;
            view.ShowResourceHeaders = false;
            view.DateTimeScrollbarVisible = true;
            view.DeferredScrolling.Allow = true;

            // Onemli otherwise each resource takes same height, which is resource resourceTreeView height/ResourcesPerPage property.
            view.ResourcesPerPage = 5;
        }

        private static void InitResourceTree(ResourcesTree resourcesTree, SchedulerControl schedulerControl, TranslationHelper translationHelper)
        {
            resourcesTree.BeginInit();

            InitResourcesTreeColumns(resourcesTree, translationHelper);

            DevExpress.Utils.AppearanceObject headerPanel = resourcesTree.Appearance.HeaderPanel;
            headerPanel.BackColor = Color.FromArgb(225, 242, 250);
            headerPanel.BackColor2 = Color.FromArgb(225, 242, 250);
            headerPanel.BorderColor = Color.FromArgb(225, 242, 250);
            headerPanel.Options.UseBackColor = true;
            headerPanel.Options.UseBorderColor = true;
            resourcesTree.Appearance.Row.Options.UseTextOptions = true;
            resourcesTree.Appearance.Row.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center;

            resourcesTree.Dock = System.Windows.Forms.DockStyle.Fill;
            resourcesTree.Location = new Point(0, 0);
            resourcesTree.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.Flat;
            resourcesTree.LookAndFeel.UseDefaultLookAndFeel = false;
            resourcesTree.OptionsSelection.EnableAppearanceFocusedCell = false;
            resourcesTree.OptionsView.AllowGlyphSkinning = true;
            resourcesTree.OptionsView.ExpandButtonCentered = false;
            resourcesTree.OptionsView.ShowFocusedFrame = false;
            resourcesTree.OptionsView.ShowButtons = false;
            resourcesTree.OptionsMenu.EnableColumnMenu = false;
            resourcesTree.OptionsBehavior.AllowExpandOnDblClick = false;

            resourcesTree.SchedulerControl = schedulerControl;
            resourcesTree.ShowButtonMode = DevExpress.XtraTreeList.ShowButtonModeEnum.Default;
            resourcesTree.Size = new Size(202, 450);
            resourcesTree.TabIndex = 0;
            resourcesTree.VertScrollVisibility = DevExpress.XtraTreeList.ScrollVisibility.Never;
            resourcesTree.Visible = false;

            resourcesTree.EndInit();
        }

        private static void InitResourcesTreeColumns(ResourcesTree resourcesTree, TranslationHelper translationHelper)
        {
            ResourceTreeColumn colId = new ResourceTreeColumn
            {
                FieldName = "Id",
                Name = "colId"
            };

            ResourceTreeColumn colName = new ResourceTreeColumn
            {
                FieldName = "Title",
                Caption = translationHelper.Title,
                Name = "colName",
                Visible = true,
                VisibleIndex = 0,
                OptionsColumn = 
                {
                    AllowSort = false,
                    AllowMove = false, 
                    ReadOnly = true,
                }
            };

            ResourceTreeColumn colStartDate = new ResourceTreeColumn
            {
                FieldName = "StartDate",
                Caption = translationHelper.StartDate,
                Name = "colStartDate",
                Visible = true,
                VisibleIndex = 1,
                Width = 20,
                Format = 
                {
                    FormatType = DevExpress.Utils.FormatType.DateTime, 
                    FormatString = "g", 
                },
                OptionsColumn = 
                {
                    AllowSort = false,
                    AllowMove = false, 
                    ReadOnly = true,
                }
            };

            ResourceTreeColumn colEndDate = new ResourceTreeColumn
            {
                FieldName = "EndDate",
                Caption = translationHelper.EndDate,
                Name = "colEndDate",
                Width = 20,
                Visible = true,
                VisibleIndex = 1,
                Format = 
                {
                    FormatType = DevExpress.Utils.FormatType.DateTime, 
                    FormatString = "g", 
                },
                OptionsColumn = 
                {
                    AllowSort = false,
                    AllowMove = false, 
                    ReadOnly = true,
                }
            };

            resourcesTree.Columns.AddRange(new[] {
                colId,
                colName,
                colStartDate,
                colEndDate,
            });
        }

        private static void InitSchedulerControl(SchedulerControl schedulerControl, SchedulerStorage schedulerStorage)
        {
            SchedulerColorSchema colorSchema = new SchedulerColorSchema();
            TimeRuler timeRuler = new TimeRuler();
            TimeRuler timeRuler2 = new TimeRuler();

            schedulerControl.BeginInit();

            InitOptionsCustomization(schedulerControl);
            InitGanttView(schedulerControl);

            schedulerControl.Start = DateTime.Today;
            schedulerControl.ToolTipController = new DevExpress.Utils.ToolTipController();
            schedulerControl.GroupType = SchedulerGroupType.Resource;
            schedulerControl.ActiveViewType = SchedulerViewType.Gantt;
            schedulerControl.AllowDrop = false;
            schedulerControl.Appearance.AlternateHeaderCaption.BackColor = Color.FromArgb(225, 242, 250);
            schedulerControl.Appearance.AlternateHeaderCaption.BackColor2 = Color.FromArgb(225, 242, 250);
            schedulerControl.Appearance.AlternateHeaderCaption.Options.UseBackColor = true;
            schedulerControl.Appearance.Appointment.BackColor = Color.FromArgb(255, 128, 128);
            schedulerControl.Appearance.Appointment.BackColor2 = Color.FromArgb(255, 128, 128);
            schedulerControl.Appearance.Appointment.Options.UseBackColor = true;
            schedulerControl.Appearance.HeaderCaption.BackColor = Color.FromArgb(225, 242, 250);
            schedulerControl.Appearance.HeaderCaption.BackColor2 = Color.FromArgb(225, 242, 250);
            schedulerControl.Appearance.HeaderCaption.Options.UseBackColor = true;
            schedulerControl.BackColor = Color.FromArgb(225, 242, 250);
            schedulerControl.Dock = System.Windows.Forms.DockStyle.Fill;
            schedulerControl.DragDropMode = DragDropMode.Manual;
            schedulerControl.Location = new Point(0, 0);
            schedulerControl.LookAndFeel.SkinName = "Office 2010 Silver";
            schedulerControl.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.Style3D;
            schedulerControl.LookAndFeel.UseDefaultLookAndFeel = false;
            schedulerControl.OptionsView.NavigationButtons.Visibility = NavigationButtonVisibility.Never;
            schedulerControl.OptionsView.EnableAnimation = false;

            colorSchema.Cell = Color.FromArgb(240, 240, 240);
            colorSchema.CellBorder = SystemColors.ControlDark;
            colorSchema.CellBorderDark = SystemColors.ControlDark;
            colorSchema.CellLight = Color.White;
            colorSchema.CellLightBorder = SystemColors.ControlDark;
            colorSchema.CellLightBorderDark = SystemColors.ControlDark;

            schedulerControl.ResourceColorSchemas.Add(colorSchema);

            schedulerControl.ResourceNavigator.Buttons.First.Visible = false;

            schedulerControl.ResourceNavigator.Buttons.Last.Enabled = false;
            schedulerControl.ResourceNavigator.Buttons.Last.Visible = false;

            schedulerControl.ResourceNavigator.Buttons.Next.Enabled = false;
            schedulerControl.ResourceNavigator.Buttons.Next.Visible = false;

            schedulerControl.ResourceNavigator.Buttons.NextPage.Visible = false;

            schedulerControl.ResourceNavigator.Buttons.Prev.Enabled = false;
            schedulerControl.ResourceNavigator.Buttons.Prev.Visible = false;

            schedulerControl.ResourceNavigator.Buttons.PrevPage.Enabled = false;
            schedulerControl.ResourceNavigator.Buttons.PrevPage.Visible = false;

            schedulerControl.Size = new Size(919, 662);
            schedulerControl.Storage = schedulerStorage;
            schedulerControl.TabIndex = 0;


            schedulerControl.Views.DayView.TimeRulers.Add(timeRuler);
            schedulerControl.Views.WorkWeekView.TimeRulers.Add(timeRuler2);

            schedulerControl.EndInit();
        }

        private static void InitOptionsCustomization(SchedulerControl schedulerControl)
        {
            SchedulerOptionsCustomization optionsCustomization = schedulerControl.OptionsCustomization;
            optionsCustomization.AllowAppointmentDrag = UsedAppointmentType.All;
            optionsCustomization.AllowAppointmentDelete = UsedAppointmentType.All;
            optionsCustomization.AllowAppointmentResize = UsedAppointmentType.All;
            optionsCustomization.AllowInplaceEditor = UsedAppointmentType.None;
            optionsCustomization.AllowAppointmentMultiSelect = false;
            optionsCustomization.AllowAppointmentCreate = UsedAppointmentType.None;
            optionsCustomization.AllowDisplayAppointmentDependencyForm =
                AllowDisplayAppointmentDependencyForm.Always;
            optionsCustomization.AllowDisplayAppointmentForm = AllowDisplayAppointmentForm.Always;
        }

        private static void InitSchedulerStorage(SchedulerStorage schedulerStorage)
        {
            schedulerStorage.BeginInit();

            ResourceMappingInfo resourceMapping = schedulerStorage.Resources.Mappings;
            resourceMapping.Caption = "Title";
            resourceMapping.Id = "Id";
            resourceMapping.ParentId = "ParentId";

            AppointmentMappingInfo appointmentMapping = schedulerStorage.Appointments.Mappings;
            appointmentMapping.AppointmentId = "Id";
            appointmentMapping.Start = "StartDate";
            appointmentMapping.End = "EndDate";
            appointmentMapping.Subject = "Title";
            appointmentMapping.ResourceId = "ResourceId";
            appointmentMapping.PercentComplete = "PercentComplete";
            appointmentMapping.Status = "Status";

            AppointmentDependencyMappingInfo appointmentDependencyMapping = schedulerStorage.AppointmentDependencies.Mappings;
            appointmentDependencyMapping.ParentId = "ParentId";
            appointmentDependencyMapping.DependentId = "DependentId";

            AppointmentCustomFieldMappingCollection fieldMappings = schedulerStorage.Appointments.CustomFieldMappings;
            fieldMappings.Add(new AppointmentCustomFieldMapping("BusinessObjectId", "BusinessObjectId", FieldValueType.String));
            fieldMappings.Add(new AppointmentCustomFieldMapping("ItemType", "ItemType", FieldValueType.Integer));
            fieldMappings.Add(new AppointmentCustomFieldMapping("AllowDrag", "AllowDrag", FieldValueType.Boolean));
            fieldMappings.Add(new AppointmentCustomFieldMapping("AllowResize", "AllowResize", FieldValueType.Boolean));

            schedulerStorage.EndInit();
        }

        private static void InitSplitter(SplitContainerControl splitContainerControl1, ResourcesTree resourcesTree1,
            SchedulerControl schedulerControl)
        {
            splitContainerControl1.BeginInit();

            splitContainerControl1.Panel1.BeginInit();
            splitContainerControl1.Panel2.BeginInit();

            splitContainerControl1.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.Flat;
            splitContainerControl1.LookAndFeel.UseDefaultLookAndFeel = false;
            splitContainerControl1.Dock = DockStyle.Fill;
            splitContainerControl1.Location = new Point(0, 0);

            splitContainerControl1.Panel1.Controls.Add(resourcesTree1);
            splitContainerControl1.Panel1.Location = new Point(0, 0);
            splitContainerControl1.Panel1.TabIndex = 0;

            splitContainerControl1.Panel2.Controls.Add(schedulerControl);
            splitContainerControl1.Panel2.Location = new Point(207, 0);
            splitContainerControl1.Panel2.TabIndex = 1;

            splitContainerControl1.Size = new Size(1126, 662);
            splitContainerControl1.TabIndex = 0;

            splitContainerControl1.Panel1.EndInit();
            splitContainerControl1.Panel2.EndInit();

            splitContainerControl1.EndInit();
        }
    }
}
