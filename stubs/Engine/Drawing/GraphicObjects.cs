// Engine stand-in: the flowsheet's drawable objects (block shapes with connectors, text labels,
// property tables, adjust links) drawn on a SkiaSharp canvas.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using Newtonsoft.Json;
using PortableInterfaces;
using PortableInterfaces.Enums.GraphicObjects;
using SkiaSharp;

namespace PortableFlowsheetDrawing.GraphicObjects
{
    public enum ConType
    {
        ConIn = 0,
        ConOut = 1,
        ConEn = 2,
    }

    /// <summary>A link from an outlet (AttachedFrom) to an inlet (AttachedTo).</summary>
    public class Connector : IConnector
    {
        public Connector() { }

        public Connector(GraphicObject from, GraphicObject to, int fromIndex, int toIndex, bool isEnergy = false)
        {
            AttachedFrom = from;
            AttachedTo = to;
            AttachedFromConnectorIndex = fromIndex;
            AttachedToConnectorIndex = toIndex;
            IsEnergyConnector = isEnergy;
        }

        public GraphicObject AttachedFrom { get; set; }
        public GraphicObject AttachedTo { get; set; }
        public int AttachedFromConnectorIndex { get; set; }
        public int AttachedToConnectorIndex { get; set; }
        public bool IsEnergyConnector { get; set; }

        IGraphicObject IConnector.AttachedFrom => AttachedFrom;
        IGraphicObject IConnector.AttachedTo => AttachedTo;
    }

    /// <summary>A port on a graphic, at a position relative to its box (0..1 each way).</summary>
    public class ConnectionPoint : IConnectionPoint
    {
        public ConnectionPoint() { }

        public ConnectionPoint(GraphicObject owner, ConType type, string name, float relX, float relY)
        {
            Owner = owner;
            Type = type;
            ConnectorName = name;
            RelativeX = relX;
            RelativeY = relY;
        }

        [JsonIgnore] public GraphicObject Owner { get; set; }
        public ConType Type { get; set; }
        public string ConnectorName { get; set; } = "";
        public float RelativeX { get; set; }
        public float RelativeY { get; set; }
        public bool IsAttached { get; set; }
        [JsonIgnore] public Connector AttachedConnector { get; set; }
        IConnector IConnectionPoint.AttachedConnector => AttachedConnector;

        /// <summary>Absolute position in drawing units, honouring flips and rotation.</summary>
        public SKPoint GetPosition()
        {
            var o = Owner;
            if (o == null) return SKPoint.Empty;
            float rx = o.FlippedH ? 1 - RelativeX : RelativeX;
            float ry = o.FlippedV ? 1 - RelativeY : RelativeY;
            float cx = o.X + o.Width / 2f, cy = o.Y + o.Height / 2f;
            float dx = o.X + rx * o.Width - cx, dy = o.Y + ry * o.Height - cy;
            double a = o.Rotation * Math.PI / 180;
            return new SKPoint(cx + (float)(dx * Math.Cos(a) - dy * Math.Sin(a)), cy + (float)(dx * Math.Sin(a) + dy * Math.Cos(a)));
        }
    }

    /// <summary>Base of every drawable object. X, Y is the top-left corner in drawing units.</summary>
    public class GraphicObject : IGraphicObject
    {
        public GraphicObject() { }

        public GraphicObject(ObjectType type, int x, int y)
        {
            ObjectType = type;
            X = x;
            Y = y;
            var size = DefaultSize(type);
            Width = size.w;
            Height = size.h;
            CreateConnectors();
        }

        public string Name { get; set; } = "";
        public string Tag { get; set; } = "";
        public string Description { get; set; } = "";
        public ObjectType ObjectType { get; set; } = ObjectType.GO_Invalid;
        public int X { get; set; }
        public int Y { get; set; }
        public int Width { get; set; } = 40;
        public int Height { get; set; } = 40;
        /// <summary>Degrees, clockwise.</summary>
        public int Rotation { get; set; }
        public bool FlippedH { get; set; }
        public bool FlippedV { get; set; }
        public bool Active { get; set; } = true;
        [JsonIgnore] public bool Selected { get; set; }

        bool _calculated;

        /// <summary>The owner's calculated flag (own flag for objects without an owner).</summary>
        public bool Calculated
        {
            get { return Owner != null ? Owner.Calculated : _calculated; }
            set { if (Owner != null) Owner.Calculated = value; else _calculated = value; }
        }

        /// <summary>True when the owner reports an error from its last calculation.</summary>
        public bool HasError
        {
            get { return Owner != null && !Owner.Calculated && !string.IsNullOrEmpty(Owner.ErrorMessage); }
        }

        [JsonIgnore] public ISimulationObject Owner { get; set; }

        public List<ConnectionPoint> InputConnectors { get; set; } = new List<ConnectionPoint>();
        public List<ConnectionPoint> OutputConnectors { get; set; } = new List<ConnectionPoint>();
        public ConnectionPoint EnergyConnector { get; set; }

        IReadOnlyList<IConnectionPoint> IGraphicObject.InputConnectors => InputConnectors;
        IReadOnlyList<IConnectionPoint> IGraphicObject.OutputConnectors => OutputConnectors;
        IConnectionPoint IGraphicObject.EnergyConnector => EnergyConnector;

        public static (int w, int h) DefaultSize(ObjectType t)
        {
            switch (t)
            {
                case ObjectType.MaterialStream:
                case ObjectType.EnergyStream:
                    return (20, 20);
                case ObjectType.DistillationColumn:
                case ObjectType.AbsorptionColumn:
                    return (40, 100);
                case ObjectType.ShortcutColumn:
                    return (40, 80);
                case ObjectType.Vessel:
                    return (40, 60);
                case ObjectType.Pipe:
                    return (60, 20);
                case ObjectType.OT_Adjust:
                case ObjectType.Recycle:
                case ObjectType.OT_Reciclo:
                    return (30, 30);
                default:
                    return (40, 40);
            }
        }

        ConnectionPoint In(string name, float rx, float ry, ConType t = ConType.ConIn)
        {
            var c = new ConnectionPoint(this, t, name, rx, ry);
            InputConnectors.Add(c);
            return c;
        }

        ConnectionPoint Out(string name, float rx, float ry, ConType t = ConType.ConOut)
        {
            var c = new ConnectionPoint(this, t, name, rx, ry);
            OutputConnectors.Add(c);
            return c;
        }

        void Ins(int n, string name = "Inlet")
        {
            for (int i = 0; i < n; i++) In(n == 1 ? name : name + " " + (i + 1), 0, (i + 1f) / (n + 1));
        }

        void Outs(int n, string name = "Outlet")
        {
            for (int i = 0; i < n; i++) Out(n == 1 ? name : name + " " + (i + 1), 1, (i + 1f) / (n + 1));
        }

        void Energy(string name = "Energy")
        {
            EnergyConnector = new ConnectionPoint(this, ConType.ConEn, name, 0.5f, 1);
        }

        /// <summary>
        /// Builds the connectors for the object type (see core-api notes for the layout).
        /// Inlets are on the left, outlets on the right, the energy connector at the bottom.
        /// </summary>
        public void CreateConnectors()
        {
            InputConnectors = new List<ConnectionPoint>();
            OutputConnectors = new List<ConnectionPoint>();
            EnergyConnector = null;
            switch (ObjectType)
            {
                case ObjectType.MaterialStream:
                case ObjectType.EnergyStream:
                    Ins(1);
                    Outs(1);
                    break;
                case ObjectType.Mixer:
                    Ins(6);
                    Outs(1);
                    break;
                case ObjectType.Splitter:
                    Ins(1);
                    Outs(3);
                    break;
                case ObjectType.Heater:
                case ObjectType.OT_Cooler:
                case ObjectType.Pump:
                case ObjectType.ExpanderCompressor:
                case ObjectType.OT_Expander:
                case ObjectType.Pipe:
                case ObjectType.CSTR:
                case ObjectType.PFR:
                    Ins(1);
                    Outs(1);
                    Energy();
                    break;
                case ObjectType.Valve:
                case ObjectType.Recycle:
                case ObjectType.OT_Reciclo:
                    Ins(1);
                    Outs(1);
                    break;
                case ObjectType.Vessel:
                    Ins(6);
                    Out("Vapor Outlet", 1, 0.2f);
                    Out("Liquid Outlet", 1, 0.8f);
                    Energy();
                    break;
                case ObjectType.HeatExchanger:
                    In("Inlet 1", 0, 0.3f);
                    In("Inlet 2", 0, 0.7f);
                    Out("Outlet 1", 1, 0.3f);
                    Out("Outlet 2", 1, 0.7f);
                    break;
                case ObjectType.ComponentSeparator:
                    Ins(6);
                    Out("Separated Outlet", 1, 0.2f);
                    Out("Remaining Outlet", 1, 0.8f);
                    Energy();
                    break;
                case ObjectType.SeparatorSectionSeparation:
                case ObjectType.SolidSeparator:
                    Ins(1);
                    Out("Solids Outlet", 1, 0.8f);
                    Out("Fluids Outlet", 1, 0.2f);
                    break;
                case ObjectType.ConversionReactor:
                case ObjectType.EquilibriumReactor:
                case ObjectType.GibbsReactor:
                    Ins(1);
                    Out("Vapor Outlet", 1, 0.2f);
                    Out("Liquid Outlet", 1, 0.8f);
                    Energy();
                    break;
                case ObjectType.ShortcutColumn:
                    In("Feed", 0, 0.5f);
                    In("Reboiler Duty", 1, 0.95f, ConType.ConEn);
                    Out("Distillate", 1, 0.1f);
                    Out("Bottoms", 1, 0.9f);
                    Out("Condenser Duty", 1, 0.02f, ConType.ConEn);
                    break;
                case ObjectType.DistillationColumn:
                    for (int i = 0; i < 10; i++) In("Column Feed " + (i + 1), 0, 0.1f + 0.08f * i);
                    In("Reboiler Duty", 0.5f, 1, ConType.ConEn);
                    Out("Distillate", 1, 0.08f);
                    Out("Bottoms", 1, 0.95f);
                    Out("Condenser Duty", 0.5f, 0, ConType.ConEn);
                    for (int i = 0; i < 5; i++) Out("Side Draw " + (i + 1), 1, 0.2f + 0.13f * i);
                    break;
                case ObjectType.AbsorptionColumn:
                    for (int i = 0; i < 10; i++) In("Column Feed " + (i + 1), 0, 0.05f + 0.1f * i);
                    Out("Top Product", 1, 0.05f);
                    Out("Bottoms Product", 1, 0.95f);
                    for (int i = 0; i < 5; i++) Out("Side Draw " + (i + 1), 1, 0.2f + 0.13f * i);
                    break;
                case ObjectType.NodeIn:
                    Ins(6);
                    Outs(1);
                    break;
                case ObjectType.NodeOut:
                    Ins(1);
                    Outs(6);
                    break;
            }
        }

        public virtual SKRect GetBounds()
        {
            return new SKRect(X, Y, X + Width, Y + Height);
        }

        public virtual bool HitTest(float x, float y)
        {
            var r = GetBounds();
            r.Inflate(4, 4);
            return r.Contains(x, y);
        }

        /// <summary>Colour for the calculation state.</summary>
        public SKColor StatusColor(bool dark)
        {
            if (!Active) return SKColors.Gray;
            if (HasError) return SKColors.Red;
            if (Owner == null) return dark ? SKColors.White : SKColors.Black;
            return Calculated ? (dark ? SKColors.LightSkyBlue : SKColors.SteelBlue) : SKColors.Orange;
        }

        public virtual void Draw(SKCanvas canvas)
        {
        }

        /// <summary>Connector dots: inlets green, outlets red-brown, energy yellow.</summary>
        protected void DrawConnectors(SKCanvas canvas)
        {
            using (var p = new SKPaint { IsAntialias = PortableGlobalSettings.Settings.DrawingAntiAlias, Style = SKPaintStyle.Fill })
            {
                foreach (var c in InputConnectors.Concat(OutputConnectors).Concat(EnergyConnector != null ? new[] { EnergyConnector } : new ConnectionPoint[0]))
                {
                    p.Color = c.Type == ConType.ConEn ? SKColors.Gold : (c.Type == ConType.ConIn ? SKColors.SeaGreen : SKColors.IndianRed);
                    if (c.IsAttached) p.Color = p.Color.WithAlpha(120);
                    canvas.DrawCircle(c.GetPosition(), 2.5f, p);
                }
            }
        }

        public override string ToString()
        {
            return Tag;
        }
    }

    /// <summary>The drawing of a simulation object: a labelled shape with its tag below.</summary>
    public class ShapeGraphic : GraphicObject
    {
        public ShapeGraphic() { }

        public ShapeGraphic(ObjectType type, int x, int y) : base(type, x, y) { }

        public int LineWidth { get; set; } = 1;
        public bool Fill { get; set; }
        public bool OverrideColors { get; set; }
        [JsonIgnore] public SKColor LineColor { get; set; } = SKColors.SteelBlue;
        public string LineColorName { get { return LineColor.ToString(); } set { if (SKColor.TryParse(value, out var c)) LineColor = c; } }
        public double FontSize { get; set; } = 8;

        /// <summary>Short label drawn inside the shape.</summary>
        public static string Abbreviation(ObjectType t)
        {
            switch (t)
            {
                case ObjectType.MaterialStream: return "";
                case ObjectType.EnergyStream: return "E";
                case ObjectType.Mixer: return "MIX";
                case ObjectType.Splitter: return "SPL";
                case ObjectType.Heater: return "HT";
                case ObjectType.OT_Cooler: return "CL";
                case ObjectType.Pump: return "P";
                case ObjectType.Valve: return "V";
                case ObjectType.Vessel: return "SEP";
                case ObjectType.ExpanderCompressor: return "C/E";
                case ObjectType.OT_Expander: return "EXP";
                case ObjectType.HeatExchanger: return "HX";
                case ObjectType.ShortcutColumn: return "SC";
                case ObjectType.DistillationColumn: return "DC";
                case ObjectType.AbsorptionColumn: return "AC";
                case ObjectType.ComponentSeparator: return "CS";
                case ObjectType.SolidSeparator: return "SS";
                case ObjectType.SeparatorSectionSeparation: return "SS";
                case ObjectType.Pipe: return "PIPE";
                case ObjectType.Recycle: return "R";
                case ObjectType.OT_Reciclo: return "R";
                case ObjectType.OT_Adjust: return "ADJ";
                case ObjectType.ConversionReactor: return "RC";
                case ObjectType.EquilibriumReactor: return "RE";
                case ObjectType.GibbsReactor: return "RG";
                case ObjectType.CSTR: return "CSTR";
                case ObjectType.PFR: return "PFR";
                default: return "";
            }
        }

        static bool IsRound(ObjectType t)
        {
            return t == ObjectType.Mixer || t == ObjectType.Splitter || t == ObjectType.Recycle || t == ObjectType.OT_Reciclo ||
                   t == ObjectType.OT_Adjust || t == ObjectType.Pump || t == ObjectType.HeatExchanger || t == ObjectType.Heater ||
                   t == ObjectType.OT_Cooler;
        }

        public override void Draw(SKCanvas canvas)
        {
            bool dark = PortableGlobalSettings.Settings.DarkMode;
            var color = OverrideColors ? LineColor : StatusColor(dark);
            var rect = GetBounds();
            using (var stroke = new SKPaint { IsAntialias = PortableGlobalSettings.Settings.DrawingAntiAlias, Style = SKPaintStyle.Stroke, StrokeWidth = Math.Max(1, LineWidth), Color = color })
            using (var fill = new SKPaint { IsAntialias = stroke.IsAntialias, Style = SKPaintStyle.Fill, Color = color.WithAlpha(Fill ? (byte)200 : (byte)40) })
            using (var text = new SKPaint { IsAntialias = stroke.IsAntialias, Color = dark ? SKColors.White : SKColors.Black, TextSize = (float)FontSize, TextAlign = SKTextAlign.Center })
            {
                canvas.Save();
                canvas.RotateDegrees(Rotation, rect.MidX, rect.MidY);
                if (ObjectType == ObjectType.MaterialStream || ObjectType == ObjectType.EnergyStream)
                {
                    // An arrow pointing downstream.
                    float x0 = FlippedH ? rect.Right : rect.Left, x1 = FlippedH ? rect.Left : rect.Right;
                    float ym = rect.MidY, tip = FlippedH ? x1 + rect.Width * 0.4f : x1 - rect.Width * 0.4f;
                    using (var path = new SKPath())
                    {
                        path.MoveTo(x0, ym - rect.Height * 0.2f);
                        path.LineTo(tip, ym - rect.Height * 0.2f);
                        path.LineTo(tip, rect.Top);
                        path.LineTo(x1, ym);
                        path.LineTo(tip, rect.Bottom);
                        path.LineTo(tip, ym + rect.Height * 0.2f);
                        path.LineTo(x0, ym + rect.Height * 0.2f);
                        path.Close();
                        if (!OverrideColors && ObjectType == ObjectType.EnergyStream) { stroke.Color = SKColors.Goldenrod; fill.Color = SKColors.Gold.WithAlpha(Fill ? (byte)200 : (byte)60); }
                        canvas.DrawPath(path, fill);
                        canvas.DrawPath(path, stroke);
                    }
                }
                else if (IsRound(ObjectType))
                {
                    canvas.DrawOval(rect, fill);
                    canvas.DrawOval(rect, stroke);
                }
                else
                {
                    canvas.DrawRoundRect(rect, 3, 3, fill);
                    canvas.DrawRoundRect(rect, 3, 3, stroke);
                }
                var abbr = Abbreviation(ObjectType);
                if (abbr != "") canvas.DrawText(abbr, rect.MidX, rect.MidY + text.TextSize / 3, text);
                canvas.Restore();
                canvas.DrawText(Tag ?? "", rect.MidX, rect.Bottom + text.TextSize + 3, text);
            }
            DrawConnectors(canvas);
        }
    }

    /// <summary>A free text label.</summary>
    public class TextGraphic : GraphicObject
    {
        public TextGraphic()
        {
            ObjectType = ObjectType.Text;
        }

        public TextGraphic(int x, int y, string text) : this()
        {
            X = x;
            Y = y;
            Text = text;
            Measure();
        }

        public string Text { get; set; } = "";
        /// <summary>Font size in drawing units.</summary>
        public double Size { get; set; } = 14;
        [JsonIgnore] public SKColor Color { get; set; } = SKColors.Empty;

        void Measure()
        {
            using (var p = new SKPaint { TextSize = (float)Size })
            {
                var lines = (Text ?? "").Split('\n');
                Width = (int)Math.Ceiling(lines.Max(l => p.MeasureText(l))) + 2;
                Height = (int)Math.Ceiling(lines.Length * Size * 1.2);
            }
        }

        public override void Draw(SKCanvas canvas)
        {
            Measure();
            bool dark = PortableGlobalSettings.Settings.DarkMode;
            using (var p = new SKPaint { IsAntialias = PortableGlobalSettings.Settings.DrawingAntiAlias, TextSize = (float)Size })
            {
                p.Color = Color != SKColors.Empty ? Color : (dark ? SKColors.White : SKColors.Black);
                var lines = (Text ?? "").Split('\n');
                for (int i = 0; i < lines.Length; i++)
                    canvas.DrawText(lines[i], X, (float)(Y + Size * (i + 1)), p);
            }
        }
    }

    /// <summary>
    /// A table of chosen properties of chosen objects, in the flowsheet's units. Keys of
    /// VisibleProperties are object Names, or "Calculator Expression" for expression IDs.
    /// </summary>
    public class TableGraphic : GraphicObject
    {
        /// <summary>
        /// Gives {label, value, unit} for a calculator expression ID (set by the flowsheet
        /// base, which owns the calculator); null leaves expression rows out.
        /// </summary>
        public static Func<IFlowsheet, string, string[]> ExpressionRow;

        public TableGraphic()
        {
            ObjectType = ObjectType.Table;
        }

        public TableGraphic(int x, int y) : this()
        {
            X = x;
            Y = y;
        }

        [JsonIgnore] public IFlowsheet Flowsheet { get; set; }
        public double FontSize { get; set; } = 10;
        public string HeaderText { get; set; } = "Property Table";
        public Dictionary<string, List<string>> VisibleProperties { get; set; } = new Dictionary<string, List<string>>();

        /// <summary>Rows of {object tag, property label, value, unit}.</summary>
        public List<string[]> GetRows()
        {
            var rows = new List<string[]>();
            if (Flowsheet == null) return rows;
            var su = Flowsheet.FlowsheetOptions?.SelectedUnitSystem;
            var nf = Flowsheet.FlowsheetOptions?.NumberFormat ?? "N4";
            foreach (var kv in VisibleProperties)
            {
                if (kv.Key == "Calculator Expression")
                {
                    if (ExpressionRow == null) continue;
                    foreach (var id in kv.Value)
                    {
                        var r = ExpressionRow(Flowsheet, id);
                        if (r != null) rows.Add(new[] { "Calculator", r[0], r[1], r.Length > 2 ? r[2] : "" });
                    }
                    continue;
                }
                if (!Flowsheet.SimulationObjects.TryGetValue(kv.Key, out var obj)) continue;
                var tag = obj.GraphicObject != null ? obj.GraphicObject.Tag : obj.Name;
                foreach (var prop in kv.Value)
                {
                    string value, unit;
                    try
                    {
                        var v = obj.GetPropertyValue(prop, su);
                        value = v is double d ? d.ToString(nf) : Convert.ToString(v, CultureInfo.CurrentCulture);
                        unit = obj.GetPropertyUnit(prop, su) ?? "";
                    }
                    catch (Exception)
                    {
                        value = "";
                        unit = "";
                    }
                    rows.Add(new[] { tag, Flowsheet.GetTranslatedString(prop), value, unit });
                }
            }
            return rows;
        }

        /// <summary>The header and the rows, tab separated, one row a line.</summary>
        public string ClipboardData
        {
            get
            {
                var sb = new StringBuilder();
                sb.AppendLine(HeaderText);
                foreach (var r in GetRows()) sb.AppendLine(string.Join("\t", r));
                return sb.ToString();
            }
        }

        public override void Draw(SKCanvas canvas)
        {
            bool dark = PortableGlobalSettings.Settings.DarkMode;
            var rows = GetRows();
            float fs = (float)FontSize, pad = 3, lh = fs * 1.4f;
            using (var text = new SKPaint { IsAntialias = PortableGlobalSettings.Settings.DrawingAntiAlias, TextSize = fs, Color = dark ? SKColors.White : SKColors.Black })
            using (var bold = new SKPaint { IsAntialias = text.IsAntialias, TextSize = fs, Color = text.Color, FakeBoldText = true })
            using (var line = new SKPaint { IsAntialias = text.IsAntialias, Style = SKPaintStyle.Stroke, StrokeWidth = 1, Color = dark ? SKColors.LightGray : SKColors.DimGray })
            using (var back = new SKPaint { Style = SKPaintStyle.Fill, Color = (dark ? SKColors.Black : SKColors.White).WithAlpha(200) })
            {
                var cols = new float[4];
                foreach (var r in rows)
                    for (int i = 0; i < 4; i++) cols[i] = Math.Max(cols[i], text.MeasureText(r[i]));
                float w = cols.Sum() + 8 * pad;
                w = Math.Max(w, bold.MeasureText(HeaderText ?? "") + 2 * pad);
                Width = (int)Math.Ceiling(w);
                Height = (int)Math.Ceiling(lh * (rows.Count + 1) + pad);
                var rect = GetBounds();
                canvas.DrawRect(rect, back);
                canvas.DrawRect(rect, line);
                canvas.DrawText(HeaderText ?? "", X + pad, Y + lh - pad, bold);
                canvas.DrawLine(X, Y + lh, X + Width, Y + lh, line);
                for (int j = 0; j < rows.Count; j++)
                {
                    float x = X + pad, y = Y + lh * (j + 2) - pad;
                    for (int i = 0; i < 4; i++)
                    {
                        canvas.DrawText(rows[j][i], x, y, text);
                        x += cols[i] + 2 * pad;
                    }
                }
            }
        }
    }
}

namespace PortableFlowsheetDrawing.GraphicObjects.Shapes
{
    /// <summary>The adjust block: a small circle with dashed links to the manipulated (Mv) and
    /// controlled (Cv) objects.</summary>
    public class AdjustGraphic : ShapeGraphic
    {
        public AdjustGraphic()
        {
            ObjectType = ObjectType.OT_Adjust;
            Width = 30;
            Height = 30;
        }

        public AdjustGraphic(int x, int y) : this()
        {
            X = x;
            Y = y;
        }

        [JsonIgnore] public GraphicObject ConnectedToMv { get; set; }
        [JsonIgnore] public GraphicObject ConnectedToCv { get; set; }
        [JsonIgnore] public GraphicObject ConnectedToRv { get; set; }

        public override void Draw(SKCanvas canvas)
        {
            var me = GetBounds();
            using (var p = new SKPaint { IsAntialias = PortableGlobalSettings.Settings.DrawingAntiAlias, Style = SKPaintStyle.Stroke, StrokeWidth = 1,
                PathEffect = SKPathEffect.CreateDash(new float[] { 4, 3 }, 0) })
            {
                foreach (var (g, c) in new[] { (ConnectedToMv, SKColors.MediumPurple), (ConnectedToCv, SKColors.DarkCyan) })
                {
                    if (g == null) continue;
                    p.Color = c;
                    var r = g.GetBounds();
                    canvas.DrawLine(me.MidX, me.MidY, r.MidX, r.MidY, p);
                }
            }
            base.Draw(canvas);
        }
    }
}
