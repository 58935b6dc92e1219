/*
 * Displays a DataTable as a DevExpress chart. Model binds the table as the chart's data source,
 * and each AddView call adds one series whose argument and value columns are picked by field name
 * from that table.
 */
using System.Data;
using System.Windows.Forms;
using DevExpress.XtraCharts;
using Nortavex.Utils;

namespace Nortavex.Controls.Preview
{
	public partial class ChartPreviewControl : UserControl, IViewControl<DataTable>
	{
		public DataTable Model
		{
			get { return innerControl.DataSource as DataTable; }
			set { innerControl.DataSource = value; }
		}

		public Control Control => this;

		public ChartPreviewControl()
		{
			InitializeComponent();
		}

		public void AddView(ChartPreviewInfo info)
		{
			Series series = new Series(info.Name, info.ViewTypeName.Parse<ViewType>());
			innerControl.Series.Add(series);

			series.ArgumentDataMember = info.ArgumentFieldName;
			series.ValueDataMembers.AddRange(new string[] { info.ValueFieldName });

			if (!info.LegendTextPattern.IsEmpty())
			{
				series.LegendTextPattern = info.LegendTextPattern;
			}

			if (!info.CrosshairLabelPattern.IsEmpty())
			{
				series.CrosshairLabelPattern = info.CrosshairLabelPattern;
			}

			// Only an XY diagram gets its X-axis date-time aggregation set to None, so rows that
			// fall in the same date-time interval are not combined into one point.
			if (innerControl.Diagram is XYDiagram diagram)
			{
				diagram.AxisX.DateTimeScaleOptions.AggregateFunction = AggregateFunction.None;
			}
		}
	}
}
