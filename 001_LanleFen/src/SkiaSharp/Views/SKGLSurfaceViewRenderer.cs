using Android.Opengl;
using Javax.Microedition.Khronos.Egl;
using Javax.Microedition.Khronos.Opengles;

namespace SkiaSharp.Views
{
    /// <summary>
    /// GL renderer that draws the flowsheet surface on each frame's Skia surface and then hands
    /// the frame to OnDrawFrame(SKSurface, GRBackendRenderTargetDesc).
    /// </summary>
    public abstract class SKGLSurfaceViewRenderer : Java.Lang.Object, GLSurfaceView.IRenderer
    {
        public PortableFlowsheetDrawing.GraphicsSurface fsurface;

        protected abstract void OnDrawFrame(SKSurface surface, GRBackendRenderTargetDesc renderTarget);

        public void OnDrawFrame(IGL10 gl)
        {
            // The phone stand-in has no GPU: its frame buffer is a raster Skia surface.
            var surface = (gl as GLSurfaceView.RasterFramebuffer)?.Surface;
            if (surface == null) return;
            if (fsurface != null)
            {
                fsurface.UpdateCanvas(surface.Canvas);
            }
            var bounds = surface.Canvas.DeviceClipBounds;
            OnDrawFrame(surface, new GRBackendRenderTargetDesc
            {
                Width = bounds.Width,
                Height = bounds.Height,
                Config = GRPixelConfig.Rgba8888,
                Origin = GRSurfaceOrigin.BottomLeft,
            });
            surface.Canvas.Flush();
        }

        public void OnSurfaceChanged(IGL10 gl, int width, int height)
        {
        }

        public void OnSurfaceCreated(IGL10 gl, EGLConfig config)
        {
        }
    }
}
