// Stand-in for DevExpress.XtraPivotGrid.PivotGridField (no registry serves DevExpress): one field of the pivot grid: the data source
// column it reads (FieldName), where it stands (Area, AreaIndex, Visible) and how it is shown.
using System.Collections.Generic;
using DevExpress.Utils;

namespace DevExpress.XtraPivotGrid
{
    public class PivotGridField
    {
        private PivotArea _area = PivotArea.FilterArea;
        private int _areaIndex = -1;
        private bool _visible = true;

        public PivotGridField()
        {
        }

        public PivotGridField(string fieldName, PivotArea area)
        {
            FieldName = fieldName;
            _area = area;
        }

        internal PivotGridControl Owner { get; set; }

        /// <summary>Values of the field that the filter hides.</summary>
        internal HashSet<object> ExcludedValues { get; } = new HashSet<object>();

        public string Name { get; set; }

        public string FieldName { get; set; }

        public string Caption { get; set; }

        public string DisplayFolder { get; set; }

        public PivotGridAllowedAreas AllowedAreas { get; set; } = PivotGridAllowedAreas.All;

        public PivotSortMode SortMode { get; set; }

        public FormatInfo CellFormat { get; } = new FormatInfo();

        public PivotArea Area
        {
            get { return _area; }
            set
            {
                if (_area == value)
                {
                    return;
                }

                _area = value;
                _areaIndex = -1;
                Owner?.OnFieldChanged();
            }
        }

        /// <summary>The position among the visible fields of the area.</summary>
        public int AreaIndex
        {
            get
            {
                if (Owner != null && Visible)
                {
                    return Owner.GetAreaFields(Area).IndexOf(this);
                }

                return _areaIndex;
            }
            set
            {
                _areaIndex = value;
                Owner?.OnFieldChanged();
            }
        }

        internal int StoredAreaIndex => _areaIndex;

        public bool Visible
        {
            get { return _visible; }
            set
            {
                if (_visible == value)
                {
                    return;
                }

                _visible = value;
                Owner?.OnFieldVisibleChanged(this);
            }
        }

        /// <summary>The caption shown in headers: Caption, else FieldName.</summary>
        internal string HeaderText => string.IsNullOrEmpty(Caption) ? FieldName : Caption;
    }
}
