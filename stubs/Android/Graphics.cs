// Phone stand-in: Android.Graphics (Color, Typeface, Bitmap, Canvas over SkiaSharp), Android.Opengl's
// GLSurfaceView and SkiaSharp.Views.SKCanvasView.
// The stand-in phone has NO GPU: a GLSurfaceView draws only when the view is drawn on a Canvas (for
// example GetDrawingCache), and its renderer gets a GLSurfaceView.RasterFramebuffer as the "gl"
// argument, whose Surface is a raster SKSurface over the canvas bitmap (the stand-in's EGL surface).
using System;
using System.Globalization;
using System.IO;
using Android.Content;
using Android.Util;
using SkiaSharp;

namespace Android.Graphics
{
    public struct Color
    {
        public Color(int argb)
        {
            A = (byte)(argb >> 24);
            R = (byte)(argb >> 16);
            G = (byte)(argb >> 8);
            B = (byte)argb;
        }

        public Color(int r, int g, int b) : this(r, g, b, 255)
        {
        }

        public Color(int r, int g, int b, int a)
        {
            R = (byte)r;
            G = (byte)g;
            B = (byte)b;
            A = (byte)a;
        }

        public byte A { get; set; }
        public byte R { get; set; }
        public byte G { get; set; }
        public byte B { get; set; }

        public static Color Black => new Color(0, 0, 0);
        public static Color White => new Color(255, 255, 255);
        public static Color Red => new Color(255, 0, 0);
        public static Color Transparent => new Color(0, 0, 0, 0);

        /// <summary>"#rrggbb" or "#aarrggbb".</summary>
        public static Color ParseColor(string colorString)
        {
            // Only hex with an optional leading '#' is read here. Unlike Android, a six-digit
            // string without '#' is accepted. Colour names such as "red" also differ: they fail
            // with a FormatException from uint.Parse, while Android recognises them.
            string hex = colorString.TrimStart('#');
            uint v = uint.Parse(hex, NumberStyles.HexNumber, CultureInfo.InvariantCulture);
            if (hex.Length == 6) v |= 0xff000000;
            else if (hex.Length != 8) throw new ArgumentException("Unknown color", nameof(colorString));
            return new Color((int)v);
        }

        public int ToArgb() => (A << 24) | (R << 16) | (G << 8) | B;

        public SKColor ToSKColor() => new SKColor(R, G, B, A);

        public override string ToString() => "#" + ((uint)ToArgb()).ToString("x8");
    }

    public enum TypefaceStyle
    {
        Normal = 0,
        Bold = 1,
        Italic = 2,
        BoldItalic = 3,
    }

    public class Typeface : Java.Lang.Object
    {
        private Typeface(string family, TypefaceStyle style)
        {
            Family = family;
            Style = style;
        }

        public string Family { get; }
        public TypefaceStyle Style { get; }

        public static Typeface Default { get; } = new Typeface("sans-serif", TypefaceStyle.Normal);
        public static Typeface Monospace { get; } = new Typeface("monospace", TypefaceStyle.Normal);

        public static Typeface Create(Typeface family, TypefaceStyle style) => new Typeface((family ?? Default).Family, style);
    }

    /// <summary>A bitmap held in an SKBitmap.</summary>
    public class Bitmap : Java.Lang.Object
    {
        private Bitmap(SKBitmap bitmap)
        {
            SKBitmap = bitmap;
        }

        public SKBitmap SKBitmap { get; }
        public int Width => SKBitmap.Width;
        public int Height => SKBitmap.Height;

        /// <summary>
        /// The Config argument is ignored, and every bitmap is RGBA 8888 with premultiplied alpha.
        /// Android allocates the pixel format that the config names.
        /// </summary>
        public static Bitmap CreateBitmap(int width, int height, Config config) =>
            new Bitmap(new SKBitmap(new SKImageInfo(width, height, SKColorType.Rgba8888, SKAlphaType.Premul)));

        /// <summary>Writes the image as PNG to the stream.</summary>
        public bool Compress(CompressFormat format, int quality, Stream stream)
        {
            // The format argument is not read, unlike Android, which encodes in the format asked
            // for.
            using (var image = SKImage.FromBitmap(SKBitmap))
            using (var data = image.Encode(SKEncodedImageFormat.Png, quality))
            {
                data.SaveTo(stream);
            }
            return true;
        }

        public sealed class Config : Java.Lang.Object
        {
            private Config()
            {
            }

            public static Config Argb8888 { get; } = new Config();
        }

        public sealed class CompressFormat : Java.Lang.Object
        {
            private CompressFormat()
            {
            }

            public static CompressFormat Png { get; } = new CompressFormat();
        }
    }

    /// <summary>A canvas drawing into a Bitmap through an SKCanvas.</summary>
    public class Canvas : Java.Lang.Object
    {
        public Canvas(Bitmap bitmap)
        {
            Bitmap = bitmap;
            SKCanvas = new SKCanvas(bitmap.SKBitmap);
        }

        public Bitmap Bitmap { get; }
        public SKCanvas SKCanvas { get; }
        public int Width => Bitmap.Width;
        public int Height => Bitmap.Height;

        /// <summary>
        /// SKCanvas.Clear replaces every pixel, so a translucent colour overwrites what is already
        /// drawn. Android's drawColor blends it over the existing pixels in source-over mode.
        /// </summary>
        public void DrawColor(Color color) => SKCanvas.Clear(color.ToSKColor());

        internal void Flush() => SKCanvas.Flush();

        /// <summary>A raster SKSurface over the bitmap's pixels (what the Skia views draw on).</summary>
        internal SKSurface CreateSurface()
        {
            SKCanvas.Flush();
            return SKSurface.Create(Bitmap.SKBitmap.Info, Bitmap.SKBitmap.GetPixels(), Bitmap.SKBitmap.RowBytes);
        }
    }
}

namespace Javax.Microedition.Khronos.Opengles
{
    public interface IGL10
    {
    }
}

namespace Javax.Microedition.Khronos.Egl
{
    public class EGLConfig : Java.Lang.Object
    {
    }
}

namespace Android.Opengl
{
    using Android.Graphics;
    using Android.Views;
    using Javax.Microedition.Khronos.Egl;
    using Javax.Microedition.Khronos.Opengles;

    public class GLSurfaceView : View
    {
        private IRenderer renderer;
        private bool created;
        private int frameWidth = -1;
        private int frameHeight = -1;

        public GLSurfaceView(Context context) : base(context)
        {
        }

        public GLSurfaceView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
        }

        /// <summary>
        /// This setter has an empty body here, as does SetEGLConfigChooser below. On Android they
        /// choose the OpenGL ES version and the EGL surface's channel and buffer sizes.
        /// </summary>
        public void SetEGLContextClientVersion(int version)
        {
        }

        public void SetEGLConfigChooser(int redSize, int greenSize, int blueSize, int alphaSize, int depthSize, int stencilSize)
        {
        }

        public void SetRenderer(IRenderer renderer) => this.renderer = renderer;

        /// <summary>One frame of the renderer on the canvas bitmap (created / changed / draw).</summary>
        protected override void OnDraw(Canvas canvas)
        {
            if (renderer == null) return;
            using (var surface = canvas.CreateSurface())
            {
                var gl = new RasterFramebuffer(surface);
                if (!created)
                {
                    created = true;
                    // The EGLConfig argument is always null in this stub, whereas Android passes
                    // the config it chose.
                    renderer.OnSurfaceCreated(gl, null);
                }
                if (canvas.Width != frameWidth || canvas.Height != frameHeight)
                {
                    frameWidth = canvas.Width;
                    frameHeight = canvas.Height;
                    renderer.OnSurfaceChanged(gl, frameWidth, frameHeight);
                }
                renderer.OnDrawFrame(gl);
                surface.Canvas.Flush();
            }
        }

        public interface IRenderer
        {
            void OnDrawFrame(IGL10 gl);
            void OnSurfaceChanged(IGL10 gl, int width, int height);
            void OnSurfaceCreated(IGL10 gl, EGLConfig config);
        }

        /// <summary>The stand-in's framebuffer: a raster SKSurface (there is no GPU).</summary>
        public sealed class RasterFramebuffer : Java.Lang.Object, IGL10
        {
            internal RasterFramebuffer(SKSurface surface)
            {
                Surface = surface;
            }

            public SKSurface Surface { get; }
        }
    }
}

// SkiaSharp's Android views live in SkiaSharp.Views.Android; here they are in SkiaSharp.Views, because a
// namespace SkiaSharp.Views.Android would hide the global Android namespace inside the app's
// SkiaSharp.Views code (SKGLSurfaceView names Android.Opengl.GLSurfaceView).
namespace SkiaSharp.Views
{
    using global::Android.Content;
    using global::Android.Graphics;
    using global::Android.Util;

    public class SKPaintSurfaceEventArgs : EventArgs
    {
        public SKPaintSurfaceEventArgs(SKSurface surface, SKImageInfo info)
        {
            Surface = surface;
            Info = info;
        }

        public SKSurface Surface { get; }
        public SKImageInfo Info { get; }
    }

    /// <summary>A view painted with SkiaSharp whenever it is drawn on a Canvas.</summary>
    public class SKCanvasView : global::Android.Views.View
    {
        public SKCanvasView(Context context) : base(context)
        {
        }

        public SKCanvasView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
        }

        public event EventHandler<SKPaintSurfaceEventArgs> PaintSurface;

        protected virtual void OnPaintSurface(SKPaintSurfaceEventArgs e) => PaintSurface?.Invoke(this, e);

        protected override void OnDraw(Canvas canvas)
        {
            using (var surface = canvas.CreateSurface())
            {
                OnPaintSurface(new SKPaintSurfaceEventArgs(surface, canvas.Bitmap.SKBitmap.Info));
                surface.Canvas.Flush();
            }
        }
    }
}
