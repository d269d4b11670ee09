// Engine stand-in: the engine's general helpers - string/double extension methods (number parsing,
// arithmetic expressions through the YAMP stand-in, unit conversion) and chart scaling for OxyPlot models.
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

        /// <summary>Evaluates a number or an arithmetic expression, handed on to the expression parser (stubs/YAMP).</summary>
        public static double ParseExpressionToDouble(this string s)
        {
            if (double.TryParse(s, NumberStyles.Float, CultureInfo.CurrentCulture, out var d)) return d;
            return ((YAMP.ScalarValue)new YAMP.Parser().Evaluate(s, null)).Value;
        }

        public static double ConvertToSI(this double value, string unit) { return UnitsConverter.ConvertToSI(unit, value); }

        public static double ConvertFromSI(this double value, string unit) { return UnitsConverter.ConvertFromSI(unit, value); }

        public static double ConvertToSI(this double? value, string unit) { return UnitsConverter.ConvertToSI(unit, value.GetValueOrDefault()); }

        public static double ConvertFromSI(this double? value, string unit) { return UnitsConverter.ConvertFromSI(unit, value.GetValueOrDefault()); }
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
