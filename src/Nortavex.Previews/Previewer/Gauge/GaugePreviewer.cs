/*
 * Shows a single query value on a gauge whose scale runs from the view's MinValue to MaxValue, set
 * once when the control is created.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Preview;
using Nortavex.Previews.Models;

namespace Nortavex.Previews.Previewer.Gauge
{
    class GaugePreviewer : PreviewerBase<float, GaugePreviewControl, ViewGaugeInfo>
    {
        protected override GaugePreviewControl CreateViewControl(Color backColor)
        {
            var view = new GaugePreviewControl();

            view.Init(ViewType.MinValue, ViewType.MaxValue);

            return view;
        }

        protected async override Task<float> GetModel()
        {
            string sql = DataProvider.GetSQL(ViewType.SQL);

            var rows = (await DataProvider.GetTableAsync(sql)).GetTableRows();

            // Only the value field of the first row is read; with no rows the result is null, and
            // the gauge falls back to MinValue.
            object result = rows.Select(i => i[ViewType.ValueFieldName]).FirstOrDefault();

            return result == null ? ViewType.MinValue : Convert.ToSingle(result);
        }
    }
}
