/*
 * Serializable copy of a DevExpress FormatInfo's format type and format string, for keeping
 * display formats in the XML settings.
 */
using System.Runtime.Serialization;
using DevExpress.Utils;

namespace Nortavex.Controls.Pivot.PivotGrid.Configuration
{
    [DataContract]
    public class FormatInfoSetting
    {
        public FormatInfoSetting()
        {
        }

        /// <summary>
        /// Copies both values; a null formatInfo throws NullReferenceException.
        /// </summary>
        public FormatInfoSetting(FormatInfo formatInfo)
        {
            FormatType = formatInfo.FormatType;
            FormatString = formatInfo.FormatString;
        }

        [DataMember]
        public string FormatString { get; set; }
        
        [DataMember]
        public FormatType FormatType { get; set; }
    }
}
