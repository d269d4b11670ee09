/*
 * Hosts a read-only results text box and an OxyPlot chart, both inflated from the textandchartview
 * layout. Buttons share or save the text and export the chart to PDF or PNG through shared
 * helpers. Whenever the view becomes visible, the chart's items are rescaled from the chart-scale
 * setting and the plot is redrawn.
 */
using Android.App;
using Android.Content;
using Android.Runtime;
using Android.Text;
using Android.Util;
using Android.Views;
using Android.Widget;
using OxyPlot.Xamarin.Android;
using static LanleFen.Code.Shared;

namespace LanleFen
{
    public class TextAndChartView : LinearLayout
    {
        public TextAndChartView(Context context) : base(context)
        {
            Initialize();
        }

        public TextAndChartView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
            Initialize();
        }

        public TextAndChartView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
        {
            Initialize();
        }

        void Initialize()
        {

            FocusableInTouchMode = true;

            AddView(View.Inflate(Context, Resource.Layout.textandchartview, null));

            var text = FindViewById<Android.Widget.EditText>(Resource.Id.textandchartview_text);

            text.TextSize = 10;
            text.Typeface = Android.Graphics.Typeface.Monospace;
            // A null input type means the field takes no typed input, so the results cannot be
            // edited. Monospace at size 10 keeps the columns of the text aligned.
            text.InputType = Android.Text.InputTypes.Null;
            text.SetSingleLine(false);

            var chart = FindViewById<PlotView>(Resource.Id.textandchartview_chart);
            // Click and long-click handling on the chart are turned off when zooming is enabled in
            // the shared options, and turned on when it is disabled.
            chart.Clickable = !SharedOptions.ChartZoomable;
            chart.LongClickable = !SharedOptions.ChartZoomable;

            var share = FindViewById<Button>(Resource.Id.textandchartview_button_share);
            // Each handler reads text.Text or the chart at click time, so it acts on whatever
            // results were filled in after construction.
            share.Click += (sender, e) =>
            {
                ShareText(Context, text.Text, "Share Results");
            };

            var save = FindViewById<Button>(Resource.Id.textandchartview_button_save);
            save.Click += (sender, e) =>
            {
                SaveText(Context, text.Text, "Results.txt");
            };

            var pdf = FindViewById<Button>(Resource.Id.textandchartview_button_pdf);
            pdf.Click += (sender, e) =>
            {
                ExportChartToPDF(Context, chart, "Chart.pdf");
            };

            var png = FindViewById<Button>(Resource.Id.textandchartview_button_png);
            png.Click += (sender, e) =>
            {
                ExportChartToPNG(Context, chart, "Chart.png");
            };

        }

        protected override void OnVisibilityChanged(View changedView, [GeneratedEnum] ViewStates visibility)
        {
            base.OnVisibilityChanged(changedView, visibility);

            if (visibility == ViewStates.Visible)
            {
                var plot = FindViewById<PlotView>(Resource.Id.textandchartview_chart);
                // A plot with no model yet is skipped. ChartScale is a percentage, so a setting of
                // 150 passes a factor of 1.5 to ScaleChartItems. InvalidatePlot(true) then redraws
                // with the updated data.
                if (plot.Model != null)
                {
                    PortableDTL.OxyPlot.ScaleChartItems(plot.Model, SharedOptions.ChartScale / 100d);
                    plot.InvalidatePlot(true);
                }
            }
        }
    }
}
