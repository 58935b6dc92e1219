/*
 * Root data contract of the pivot settings XML: the dimension and measure field lists plus the
 * filter and SQL replacement values that ConfigManager copies into controller settings.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Nortavex.Controls.Pivot.PivotGrid.Configuration
{
    [DataContract]
    public class PivotSettings
    {
        [DataMember]
        public List<PivotDimensionFieldSetting> DimensionFields { get; set; }

        [DataMember]
        public string FilterIdColumn { get; set; }

        [DataMember]
        public string FilterKeys { get; set; }

        [DataMember]
        public List<PivotMeasureFieldSetting> MeasureFields { get; set; }

        /// <summary>
        /// May be absent from the XML without failing deserialization.
        /// </summary>
        [DataMember(IsRequired = false)]
        public string SqlStatementForReplace { get; set; }
    }
}
