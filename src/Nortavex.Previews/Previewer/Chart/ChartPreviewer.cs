/*
 * Shows query results as a chart. CreateViewControl adds one series description per configured
 * item to a new ChartPreviewControl, passing each item's name through the portal translation.
 * GetModel runs the view's SQL through the data provider and returns the result as a DataTable for
 * the control.
 */
using System;
using System.Data;
using System.Drawing;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls;
using Nortavex.Controls.Preview;
using Nortavex.Previews.Models;

namespace Nortavex.Previews.Previewer.Chart
{
    class ChartPreviewer : PreviewerBase<DataTable, ChartPreviewControl, ViewChartInfo>
    {
        protected override ChartPreviewControl CreateViewControl(Color backColor)
        {
            var view = new ChartPreviewControl();

            // Items are added in configuration order; an empty Items list gives a control with no
            // series.
            foreach (ViewChartItemInfo item in ViewType.Items)
            {
                view.AddView(new ChartPreviewInfo
                {
                    Name = DataProvider.Portal.Translation.GetTranslationText(item.Name),
                    ViewTypeName = item.ViewTypeName,
                    ArgumentFieldName = item.ArgumentFieldName,
                    ValueFieldName = item.ValueFieldName,
                    LegendTextPattern = item.LegendTextPattern,
                    CrosshairLabelPattern = item.CrosshairLabelPattern
                });
            }

            return view;
        }

        protected async override Task<DataTable> GetModel()
        {
            string sql = DataProvider.GetSQL(ViewType.SQL);
            
            var table = await DataProvider.GetTableAsync(sql);

            return table.GetDataTable("", false);
        }
    }
}
