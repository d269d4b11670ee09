// Stand-in for OxyPlot.Xamarin.Android's PlotView: a view that keeps its PlotModel (OxyPlot.Core)
// and draws nothing on screen.
using Android.Content;
using Android.Util;
using OxyPlot;

namespace OxyPlot.Xamarin.Android
{
    public class PlotView : global::Android.Views.View
    {
        public PlotView(Context context) : base(context)
        {
        }

        public PlotView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
        }

        public PlotModel Model { get; set; }

        public void InvalidatePlot(bool updateData = true)
        {
        }
    }
}
