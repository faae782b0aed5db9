/*
 * Shows a pie chart of time within range against time outside the top and bottom alert limits,
 * using a Windows Forms chart control. The constructor draws placeholder slices of 1, 2 and 3 so
 * the chart is not empty. UpdateChartBinding replaces them by clearing every series and building
 * the same pie series again over the caller's values.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms.DataVisualization.Charting;

namespace MiviTix
{
    /// <summary>
    /// Interaction logic for GroupViewZoomedAreaSummaryView.xaml
    /// </summary>
    public partial class GroupViewZoomedAreaSummaryView : UserControl
    {
        public GroupViewZoomedAreaSummaryView()
        {
            InitializeComponent();

            //Bind placeholder values.
            Series series = groupViewSummaryChart.Series.Add("Time Within\\Outside Range");
            series.ChartType = SeriesChartType.Pie;
            series["PieDrawingStyle"] = "SoftEdge";
            series.Points.DataBindXY(new string[] { "Time Within", "Time Outside Top Alert", "Time Outside Bottom Alert" }, new int[][] { new int[] { 1, 2, 3 } });
        }

        /// <summary>
        /// Perform an update to the chart view.
        /// </summary>
        public void UpdateChartBinding(int[] chartValues)
        {
            //Clear and Re-Bind.
            groupViewSummaryChart.Series.Clear();
            Series series = groupViewSummaryChart.Series.Add("Time Within\\Outside Range");
            series.ChartType = SeriesChartType.Pie;
            series["PieDrawingStyle"] = "SoftEdge";
            // The three labels pair with chartValues by position, so the first value is the
            // in-range slice, then the top-alert slice, then the bottom-alert slice.
            series.Points.DataBindXY(new string[] { "Time Within", "Time Outside Top Alert", "Time Outside Bottom Alert" }, new int[][] { chartValues });
        }
    }
}
