// Stand-in for OxyPlot.Xamarin.Android's PlotView: a view that keeps its PlotModel (OxyPlot.Core)
// and draws it with OxyPlot.SkiaSharp when the view is drawn (for example into GetDrawingCache).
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

        protected override void OnDraw(global::Android.Graphics.Canvas canvas)
        {
            if (Model == null) return;
            // No text shaping: it would need HarfBuzz's native library, which the phone stand-in lacks.
            var rc = new OxyPlot.SkiaSharp.SkiaRenderContext { SkCanvas = canvas.SKCanvas, RenderTarget = OxyPlot.SkiaSharp.RenderTarget.PixelGraphic, UseTextShaping = false };
            ((IPlotModel)Model).Update(true);
            ((IPlotModel)Model).Render(rc, new OxyRect(0, 0, canvas.Width, canvas.Height));
        }
    }
}
