/*
 * Wraps an OpenGL ES surface view so that Skia drawing can come from any object implementing the
 * nested ISKRenderer interface. Initialize requests an ES 2 context and an 8-bit RGBA config with
 * no depth buffer and an 8-bit stencil buffer. It then creates a private InternalRenderer that
 * forwards each frame to the ISKRenderer most recently passed to SetRenderer.
 */
using Android.Content;
using Android.Util;

namespace SkiaSharp.Views
{
    [System.ComponentModel.DesignTimeVisible(false)]
    public class SKGLSurfaceView : Android.Opengl.GLSurfaceView
    {
        public SKGLSurfaceViewRenderer renderer;

        private ISKRenderer skRenderer;

        public SKGLSurfaceView(Context context)
            : base(context)
        {
            Initialize();
        }

        public SKGLSurfaceView(Context context, IAttributeSet attrs)
            : base(context, attrs)
        {
            Initialize();
        }

        public void Initialize()
        {
            // GLSurfaceView requires the context version and config chooser to be set before a
            // renderer is assigned, which is why they come first.
            SetEGLContextClientVersion(2);
            SetEGLConfigChooser(8, 8, 8, 8, 0, 8);
            renderer = new InternalRenderer(this);
            this.SetRenderer(renderer);
        }

        public virtual void SetRenderer(ISKRenderer renderer)
        {
            skRenderer = renderer;
        }

        /// <summary>
        /// Keeps a reference to the owning view rather than to a fixed renderer, so a later
        /// SetRenderer call takes effect on the next frame. While none is set, the null-conditional
        /// call skips drawing.
        /// </summary>
        private class InternalRenderer : SKGLSurfaceViewRenderer
        {
            private readonly SKGLSurfaceView surfaceView;

            public InternalRenderer(SKGLSurfaceView surfaceView)
            {
                this.surfaceView = surfaceView;
            }

            protected override void OnDrawFrame(SKSurface surface, GRBackendRenderTargetDesc renderTarget) =>
                surfaceView.skRenderer?.OnDrawFrame(surface, renderTarget);
        }

        public interface ISKRenderer
        {
            void OnDrawFrame(SKSurface surface, GRBackendRenderTargetDesc renderTarget);
        }
    }
}
