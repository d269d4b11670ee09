// Engine stand-in: the flowsheet drawing surface (SkiaSharp): draws the graphic objects and the
// stream lines between their connectors, and selects and drags objects from press/move/release.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using PortableFlowsheetDrawing.GraphicObjects;
using PortableInterfaces;
using PortableInterfaces.Enums.GraphicObjects;
using SkiaSharp;

namespace PortableFlowsheetDrawing
{
    /// <summary>
    /// Drawing coordinates = screen coordinates / Zoom (panning moves the objects, OffsetAll).
    /// </summary>
    public class GraphicsSurface
    {
        public GraphicsSurface() { }

        public GraphicsSurface(IFlowsheet flowsheet)
        {
            Flowsheet = flowsheet;
        }

        public IFlowsheet Flowsheet { get; set; }
        public List<GraphicObject> DrawingObjects { get; } = new List<GraphicObject>();

        IGraphicObject _selected;

        public IGraphicObject SelectedObject
        {
            get { return _selected; }
            set
            {
                if (_selected == value) return;
                if (_selected is GraphicObject o) o.Selected = false;
                _selected = value;
                if (_selected is GraphicObject n) n.Selected = true;
                lastReported = _selected;
                SelectionChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        public event EventHandler SelectionChanged;
        /// <summary>Called when the surface needs a repaint.</summary>
        public Action InvalidateCallback { get; set; }

        public float Zoom { get; set; } = 1;
        public int Top { get; set; }
        public int Width { get; set; }
        public int Height { get; set; }
        public SKSize Size { get; set; }
        public bool ShowGrid { get; set; }
        public bool SnapToGrid { get; set; }
        public int GridSize { get; set; } = 20;
        /// <summary>Lists the selected object's visible properties in the top-left corner.</summary>
        public bool DrawPropertyList { get; set; }

        bool dragging, panning;
        float dragDX, dragDY;
        SKPoint pressPoint;

        public void AddObject(GraphicObject obj)
        {
            if (!DrawingObjects.Contains(obj)) DrawingObjects.Add(obj);
        }

        /// <summary>Removes the object and every link to or from it.</summary>
        public void RemoveObject(GraphicObject obj)
        {
            foreach (var c in obj.InputConnectors.Concat(obj.OutputConnectors).Append(obj.EnergyConnector).Where(c => c != null && c.IsAttached && c.AttachedConnector != null).ToList())
            {
                var link = c.AttachedConnector;
                foreach (var other in new[] { link.AttachedFrom, link.AttachedTo })
                {
                    if (other == null || other == obj) continue;
                    foreach (var oc in other.InputConnectors.Concat(other.OutputConnectors).Append(other.EnergyConnector))
                        if (oc != null && oc.AttachedConnector == link) { oc.IsAttached = false; oc.AttachedConnector = null; }
                }
                c.IsAttached = false;
                c.AttachedConnector = null;
            }
            DrawingObjects.Remove(obj);
            if (SelectedObject == obj) SelectedObject = null;
        }

        public GraphicObject FindObjectWithName(string name)
        {
            return DrawingObjects.FirstOrDefault(o => o.Name == name);
        }

        /// <summary>The topmost object under a point in drawing units (text and tables last drawn, so first hit).</summary>
        public GraphicObject FindObjectAtPoint(float x, float y)
        {
            for (int i = DrawingObjects.Count - 1; i >= 0; i--)
                if (DrawingObjects[i].HitTest(x, y)) return DrawingObjects[i];
            return null;
        }

        public void OffsetAll(int dx, int dy)
        {
            foreach (var o in DrawingObjects)
            {
                o.X += dx;
                o.Y += dy;
            }
            InvalidateCallback?.Invoke();
        }

        /// <summary>Bounding box of every object with its label (drawing units).</summary>
        public SKRect GetBounds()
        {
            if (DrawingObjects.Count == 0) return SKRect.Empty;
            float l = float.MaxValue, t = float.MaxValue, r = float.MinValue, b = float.MinValue;
            foreach (var o in DrawingObjects)
            {
                var bb = o.GetBounds();
                l = Math.Min(l, bb.Left);
                t = Math.Min(t, bb.Top);
                r = Math.Max(r, bb.Right);
                b = Math.Max(b, bb.Bottom + 14);
            }
            return new SKRect(l, t, r, b);
        }

        /// <summary>Fits every object into a view of width x height pixels.</summary>
        public void ZoomAll(int width, int height)
        {
            if (DrawingObjects.Count == 0 || width <= 0 || height <= 0) return;
            var bb = GetBounds();
            const float margin = 20;
            float w = Math.Max(bb.Width + 2 * margin, 1), h = Math.Max(bb.Height + 2 * margin, 1);
            Zoom = Math.Min(width / w, height / h);
            if (Zoom > 10) Zoom = 10;
            // Centre the objects in the view.
            float vw = width / Zoom, vh = height / Zoom;
            OffsetAll((int)Math.Round((vw - bb.Width) / 2 - bb.Left), (int)Math.Round((vh - bb.Height) / 2 - bb.Top));
        }

        public SKPoint ToDrawing(int x, int y)
        {
            return new SKPoint(x / Zoom, y / Zoom);
        }

        /// <summary>Press at screen (x, y): selects the object under it (or nothing) and starts a drag.</summary>
        public void InputPress(int x, int y)
        {
            pressPoint = ToDrawing(x, y);
            var hit = FindObjectAtPoint(pressPoint.X, pressPoint.Y);
            dragging = hit != null;
            panning = hit == null;
            if (hit != null)
            {
                dragDX = pressPoint.X - hit.X;
                dragDY = pressPoint.Y - hit.Y;
            }
            if (hit != null && _selected != hit)
            {
                if (_selected is GraphicObject o) o.Selected = false;
                _selected = hit;
                hit.Selected = true;
            }
            else if (hit == null && _selected != null)
            {
                if (_selected is GraphicObject o) o.Selected = false;
                _selected = null;
            }
            InvalidateCallback?.Invoke();
        }

        IGraphicObject lastReported;

        /// <summary>Move to screen (x, y): drags the pressed object (snapping to the grid if set),
        /// or pans the drawing when the press was on empty space.</summary>
        public void InputMove(int x, int y)
        {
            var p = ToDrawing(x, y);
            if (panning)
            {
                int dx = (int)Math.Round(p.X - pressPoint.X), dy = (int)Math.Round(p.Y - pressPoint.Y);
                if (dx == 0 && dy == 0) return;
                pressPoint = new SKPoint(pressPoint.X + dx, pressPoint.Y + dy);
                OffsetAll(dx, dy);
                return;
            }
            if (!dragging || !(_selected is GraphicObject g)) return;
            float nx = p.X - dragDX, ny = p.Y - dragDY;
            if (SnapToGrid && GridSize > 0)
            {
                nx = (float)Math.Round(nx / GridSize) * GridSize;
                ny = (float)Math.Round(ny / GridSize) * GridSize;
            }
            g.X = (int)Math.Round(nx);
            g.Y = (int)Math.Round(ny);
            InvalidateCallback?.Invoke();
        }

        /// <summary>Ends a drag; raises SelectionChanged when the selection differs from the last one reported.</summary>
        public void InputRelease()
        {
            dragging = false;
            panning = false;
            if (lastReported != _selected)
            {
                lastReported = _selected;
                SelectionChanged?.Invoke(this, EventArgs.Empty);
            }
            InvalidateCallback?.Invoke();
        }

        /// <summary>Draws the whole flowsheet (background, grid, stream lines, objects, selection, corner list).</summary>
        public void UpdateCanvas(SKCanvas canvas)
        {
            bool dark = PortableGlobalSettings.Settings.DarkMode;
            bool aa = PortableGlobalSettings.Settings.DrawingAntiAlias;
            canvas.Clear(dark ? new SKColor(0x20, 0x20, 0x24) : SKColors.White);
            canvas.Save();
            canvas.Scale(Zoom);

            float vw = (Width > 0 ? Width : Size.Width) / Zoom, vh = (Height > 0 ? Height : Size.Height) / Zoom;
            if (ShowGrid && GridSize > 0 && vw > 0 && vh > 0)
            {
                using (var gp = new SKPaint { Color = dark ? new SKColor(0x38, 0x38, 0x40) : new SKColor(0xE4, 0xE4, 0xE4), StrokeWidth = 0 })
                {
                    for (float gx = 0; gx <= vw; gx += GridSize) canvas.DrawLine(gx, 0, gx, vh, gp);
                    for (float gy = 0; gy <= vh; gy += GridSize) canvas.DrawLine(0, gy, vw, gy, gp);
                }
            }

            // Links: from each outlet (or energy connector) to the inlet it feeds.
            using (var lp = new SKPaint { IsAntialias = aa, Style = SKPaintStyle.Stroke, StrokeWidth = 1.5f })
            {
                foreach (var o in DrawingObjects)
                {
                    foreach (var c in o.OutputConnectors.Append(o.EnergyConnector))
                    {
                        if (c == null || !c.IsAttached || c.AttachedConnector == null || c.AttachedConnector.AttachedFrom != o) continue;
                        var link = c.AttachedConnector;
                        var target = link.AttachedTo;
                        if (target == null) continue;
                        var tc = TargetPoint(link);
                        if (tc == null) continue;
                        lp.Color = link.IsEnergyConnector || o.ObjectType == ObjectType.EnergyStream ? SKColors.Goldenrod : (dark ? SKColors.LightSkyBlue : SKColors.SteelBlue);
                        DrawLink(canvas, c.GetPosition(), tc.GetPosition(), lp);
                    }
                }
            }

            foreach (var o in DrawingObjects)
            {
                try { o.Draw(canvas); }
                catch (Exception) { }
            }

            if (_selected is GraphicObject sel)
            {
                using (var sp = new SKPaint { IsAntialias = aa, Style = SKPaintStyle.Stroke, StrokeWidth = 1, Color = SKColors.DodgerBlue,
                    PathEffect = SKPathEffect.CreateDash(new float[] { 3, 2 }, 0) })
                {
                    var r = sel.GetBounds();
                    r.Inflate(4, 4);
                    canvas.DrawRect(r, sp);
                }
            }
            canvas.Restore();

            if (DrawPropertyList) DrawCornerList(canvas);
        }

        static ConnectionPoint TargetPoint(Connector link)
        {
            var t = link.AttachedTo;
            var i = link.AttachedToConnectorIndex;
            if (link.IsEnergyConnector && t.EnergyConnector != null && t.EnergyConnector.AttachedConnector == link) return t.EnergyConnector;
            if (i >= 0 && i < t.InputConnectors.Count && t.InputConnectors[i].AttachedConnector == link) return t.InputConnectors[i];
            return t.InputConnectors.Append(t.EnergyConnector).FirstOrDefault(c => c != null && c.AttachedConnector == link);
        }

        /// <summary>An orthogonal line (horizontal, vertical, horizontal) between two points.</summary>
        static void DrawLink(SKCanvas canvas, SKPoint a, SKPoint b, SKPaint p)
        {
            using (var path = new SKPath())
            {
                float mx = (a.X + b.X) / 2;
                if (b.X < a.X + 10) mx = a.X + 10;
                path.MoveTo(a);
                path.LineTo(mx, a.Y);
                path.LineTo(mx, b.Y);
                path.LineTo(b);
                canvas.DrawPath(path, p);
            }
        }

        void DrawCornerList(SKCanvas canvas)
        {
            if (Flowsheet == null || !(_selected is GraphicObject sel) || sel.Owner == null) return;
            var opt = Flowsheet.FlowsheetOptions;
            var obj = sel.Owner;
            var su = opt?.SelectedUnitSystem;
            var key = obj.GetType().Name;
            IEnumerable<string> props = opt != null && opt.VisibleProperties.ContainsKey(key) ? opt.VisibleProperties[key] : obj.GetProperties(PortableInterfaces.Enums.PropertyType.ALL);
            var lines = new List<string> { sel.Tag + " (" + obj.GetDisplayName() + ")" };
            foreach (var p in props)
            {
                try
                {
                    var v = obj.GetPropertyValue(p, su);
                    var s = v is double d ? d.ToString(opt?.NumberFormat ?? "N4") : Convert.ToString(v, CultureInfo.CurrentCulture);
                    lines.Add(Flowsheet.GetTranslatedString(p) + ": " + s + " " + obj.GetPropertyUnit(p, su));
                }
                catch (Exception) { }
            }
            var colorName = opt?.DisplayCornerPropertyListFontColor ?? "White";
            var field = typeof(SKColors).GetField(colorName);
            var color = field != null ? (SKColor)field.GetValue(null) : SKColors.White;
            float size = opt?.DisplayCornerPropertyListFontSize ?? 12, pad = opt?.DisplayCornerPropertyListPadding ?? 4;
            using (var tp = new SKPaint { IsAntialias = PortableGlobalSettings.Settings.DrawingAntiAlias, TextSize = size, Color = color })
            using (var bp = new SKPaint { Color = (color.Red + color.Green + color.Blue > 384 ? SKColors.Black : SKColors.White).WithAlpha(160) })
            {
                float w = lines.Max(l => tp.MeasureText(l)) + 2 * pad, h = lines.Count * size * 1.3f + 2 * pad;
                canvas.DrawRect(0, 0, w, h, bp);
                for (int i = 0; i < lines.Count; i++) canvas.DrawText(lines[i], pad, pad + size * 1.3f * (i + 1) - size * 0.3f, tp);
            }
        }
    }
}
