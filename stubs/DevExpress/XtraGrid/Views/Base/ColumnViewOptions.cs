// Stand-in for the option classes of DevExpress.XtraGrid.Views.Base.ColumnView (no registry
// serves DevExpress): behaviour, selection, find panel and filter settings of a view.
using DevExpress.Utils;

namespace DevExpress.XtraGrid.Views.Base
{
    public class ColumnViewOptionsBehavior
    {
        public bool Editable { get; set; } = true;

        public bool ReadOnly { get; set; }

        public DefaultBoolean AllowAddRows { get; set; } = DefaultBoolean.Default;

        public DefaultBoolean AllowDeleteRows { get; set; } = DefaultBoolean.Default;

        public bool AutoPopulateColumns { get; set; } = true;

        public bool AutoSelectAllInEditor { get; set; } = true;

        public DefaultBoolean AlignGroupSummaryInGroupRow { get; set; } = DefaultBoolean.Default;

        public DefaultBoolean AllowPartialGroups { get; set; } = DefaultBoolean.Default;

        public ScrollVisibility ScrollVisibility { get; set; }
    }

    public class ColumnViewOptionsSelection
    {
        public bool MultiSelect { get; set; }

        public bool EnableAppearanceFocusedRow { get; set; } = true;

        public bool EnableAppearanceFocusedCell { get; set; } = true;

        public bool EnableAppearanceHideSelection { get; set; } = true;

        public DefaultBoolean EnableAppearanceHotTrackedRow { get; set; } = DefaultBoolean.Default;

        public DevExpress.XtraGrid.Views.Grid.GridMultiSelectMode MultiSelectMode { get; set; }

        public int CheckBoxSelectorColumnWidth { get; set; }
    }

    public class ColumnViewOptionsFind
    {
        public bool AlwaysVisible { get; set; }

        public bool AllowFindPanel { get; set; } = true;

        public bool AllowMruItems { get; set; } = true;

        public FindMode FindMode { get; set; }
    }

    public class ColumnViewOptionsFilter
    {
        public bool AllowFilterEditor { get; set; } = true;

        public DefaultBoolean AllowAutoFilterConditionChange { get; set; } = DefaultBoolean.Default;

        public int ColumnFilterPopupRowCount { get; set; } = 20;

        public int ColumnFilterPopupMaxRecordsCount { get; set; } = -1;

        public bool AllowColumnMRUFilterList { get; set; } = true;
    }

    /// <summary>
    /// This stub's FindMode has only Default and FindClick, while the DevExpress enumeration also
    /// has an Always value.
    /// </summary>
    public enum FindMode
    {
        Default,
        FindClick,
    }
}
