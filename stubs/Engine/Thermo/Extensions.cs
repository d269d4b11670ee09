// Engine stand-in: the engine's general helpers - string/double extension methods (number parsing,
// arithmetic expressions, unit conversion) and chart scaling for OxyPlot models.
using System;
using System.Globalization;
using System.Linq;
using PortableSharedClasses.SystemsOfUnits;

namespace PortableDTL
{
    public static class ExtensionMethods
    {
        public static bool IsValidDouble(this string s)
        {
            return double.TryParse(s, NumberStyles.Float, CultureInfo.CurrentCulture, out var d) && !double.IsNaN(d);
        }

        public static double ToDoubleFromCurrent(this string s)
        {
            // the views show numbers with group separators (N4) and parse them back
            return double.Parse(s, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.CurrentCulture);
        }

        /// <summary>A number (current culture, then invariant) or an arithmetic expression; 0 when neither.</summary>
        public static double ToDouble(this string s)
        {
            if (double.TryParse(s, NumberStyles.Float, CultureInfo.CurrentCulture, out var d)) return d;
            if (double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out d)) return d;
            return s.IsValidDoubleExpression() ? s.ParseExpressionToDouble() : 0.0;
        }

        public static bool IsValidDoubleExpression(this string s)
        {
            try
            {
                var v = s.ParseExpressionToDouble();
                return !double.IsNaN(v) && !double.IsInfinity(v);
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>Evaluates a number or an arithmetic expression (+ - * / ^, parentheses, pi, e, and
        /// sqrt exp ln log log10 abs sin cos tan asin acos atan).</summary>
        public static double ParseExpressionToDouble(this string s)
        {
            if (s == null) throw new FormatException("Empty expression.");
            if (double.TryParse(s, NumberStyles.Float, CultureInfo.CurrentCulture, out var d)) return d;
            return new ExpressionParser(s).Parse();
        }

        public static double ConvertToSI(this double value, string unit) { return UnitsConverter.ConvertToSI(unit, value); }

        public static double ConvertFromSI(this double value, string unit) { return UnitsConverter.ConvertFromSI(unit, value); }

        public static double ConvertToSI(this double? value, string unit) { return UnitsConverter.ConvertToSI(unit, value.GetValueOrDefault()); }

        public static double ConvertFromSI(this double? value, string unit) { return UnitsConverter.ConvertFromSI(unit, value.GetValueOrDefault()); }

        private class ExpressionParser
        {
            private readonly string text;
            private int pos;

            public ExpressionParser(string s) { text = s.Trim(); }

            public double Parse()
            {
                if (text.Length == 0) throw new FormatException("Empty expression.");
                var v = Sum();
                Skip();
                if (pos < text.Length) throw new FormatException("Unexpected '" + text[pos] + "'.");
                return v;
            }

            private void Skip() { while (pos < text.Length && char.IsWhiteSpace(text[pos])) pos++; }

            private bool Eat(char c)
            {
                Skip();
                if (pos < text.Length && text[pos] == c) { pos++; return true; }
                return false;
            }

            private double Sum()
            {
                var v = Product();
                while (true)
                {
                    if (Eat('+')) v += Product();
                    else if (Eat('-')) v -= Product();
                    else return v;
                }
            }

            private double Product()
            {
                var v = Unary();
                while (true)
                {
                    if (Eat('*')) v *= Unary();
                    else if (Eat('/')) v /= Unary();
                    else return v;
                }
            }

            private double Unary()
            {
                if (Eat('-')) return -Unary();
                if (Eat('+')) return Unary();
                var b = Atom();
                if (Eat('^')) return Math.Pow(b, Unary());
                return b;
            }

            private double Atom()
            {
                Skip();
                if (pos >= text.Length) throw new FormatException("Unexpected end of expression.");
                if (Eat('('))
                {
                    var v = Sum();
                    if (!Eat(')')) throw new FormatException("Missing ')'.");
                    return v;
                }
                char c = text[pos];
                if (char.IsDigit(c) || c == '.')
                {
                    int start = pos;
                    while (pos < text.Length && (char.IsDigit(text[pos]) || text[pos] == '.')) pos++;
                    if (pos < text.Length && (text[pos] == 'e' || text[pos] == 'E'))
                    {
                        int save = pos; pos++;
                        if (pos < text.Length && (text[pos] == '+' || text[pos] == '-')) pos++;
                        if (pos < text.Length && char.IsDigit(text[pos])) { while (pos < text.Length && char.IsDigit(text[pos])) pos++; }
                        else pos = save;
                    }
                    return double.Parse(text.Substring(start, pos - start), NumberStyles.Float, CultureInfo.InvariantCulture);
                }
                if (char.IsLetter(c))
                {
                    int start = pos;
                    while (pos < text.Length && char.IsLetterOrDigit(text[pos])) pos++;
                    var name = text.Substring(start, pos - start).ToLowerInvariant();
                    if (name == "pi") return Math.PI;
                    if (name == "e") return Math.E;
                    if (!Eat('(')) throw new FormatException("Unknown name '" + name + "'.");
                    var a = Sum();
                    if (!Eat(')')) throw new FormatException("Missing ')'.");
                    switch (name)
                    {
                        case "sqrt": return Math.Sqrt(a);
                        case "exp": return Math.Exp(a);
                        case "ln": return Math.Log(a);
                        case "log": return Math.Log(a);
                        case "log10": return Math.Log10(a);
                        case "abs": return Math.Abs(a);
                        case "sin": return Math.Sin(a);
                        case "cos": return Math.Cos(a);
                        case "tan": return Math.Tan(a);
                        case "asin": return Math.Asin(a);
                        case "acos": return Math.Acos(a);
                        case "atan": return Math.Atan(a);
                    }
                    throw new FormatException("Unknown function '" + name + "'.");
                }
                throw new FormatException("Unexpected '" + c + "'.");
            }
        }
    }

    /// <summary>Chart helpers.</summary>
    public static class OxyPlot
    {
        /// <summary>Scales the fonts, strokes and markers of a plot model by a factor.</summary>
        public static void ScaleChartItems(this global::OxyPlot.PlotModel model, double factor)
        {
            if (model == null || factor <= 0 || double.IsNaN(factor)) return;
            model.DefaultFontSize *= factor;
            model.TitleFontSize *= factor;
            model.SubtitleFontSize *= factor;
            foreach (var l in model.Legends) l.LegendFontSize *= factor;
            foreach (var a in model.Axes)
            {
                if (!double.IsNaN(a.FontSize)) a.FontSize *= factor;
                if (!double.IsNaN(a.TitleFontSize)) a.TitleFontSize *= factor;
                a.AxislineThickness *= factor;
                a.MajorGridlineThickness *= factor;
                a.MinorGridlineThickness *= factor;
                a.MajorTickSize *= factor;
                a.MinorTickSize *= factor;
            }
            foreach (var s in model.Series)
            {
                if (s is global::OxyPlot.Series.LineSeries ls)
                {
                    ls.StrokeThickness *= factor;
                    ls.MarkerSize *= factor;
                }
                else if (s is global::OxyPlot.Series.ScatterSeries ss) ss.MarkerSize *= factor;
                if (!double.IsNaN(s.FontSize)) s.FontSize *= factor;
            }
            foreach (var an in model.Annotations)
            {
                if (!double.IsNaN(an.FontSize)) an.FontSize *= factor;
                if (an is global::OxyPlot.Annotations.LineAnnotation la) la.StrokeThickness *= factor;
            }
        }
    }
}

// Namespaces the app imports without using any member of them.
namespace PortableDTL.SimulationObjects { internal static class ThermoNamespaceMarker { } }
namespace PortableDTL.DTL.UnitOperations { internal static class ThermoNamespaceMarker { } }
