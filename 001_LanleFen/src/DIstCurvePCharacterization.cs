/*
 * Turns a true boiling point curve typed as text into a set of pseudo-compounds. Editor callbacks
 * keep the curve text, prefix, bulk gravity, count and flag in local variables, and the
 * Characterize handler reads them on each press. Parse turns the text into (volume %, temperature
 * in K) points, and Interpolate reads a temperature at any volume between them. The handler cuts
 * the volume range into n equal slices and takes the boiling point at each slice middle. It
 * derives a single Watson K, gives each compound a gravity from it and shows the text returned by
 * Petroleum.Add.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Android.Content;
using Android.Util;
using Android.Widget;

using LanleFen.Code;

using PortableInterfaces;
using PortableSharedClasses.BaseClasses;
using PortableSharedClasses.SystemsOfUnits;

namespace LanleFen
{
    /// <summary>
    /// Petroleum characterization from a true boiling point curve: the distilled range is cut
    /// into slices of equal volume, each becoming a pseudo-compound boiling at the curve's
    /// temperature in the middle of its slice. Specific gravities follow a constant Watson K
    /// matched to the bulk gravity; the other constants come from the same correlations as the
    /// bulk C7+ characterization.
    /// </summary>
    public class DIstCurvePCharacterization : LinearLayout
    {

        /// <summary>
        /// Read for the unit system and passed to compound creation; only the third constructor
        /// sets it before building the form.
        /// </summary>
        public IFlowsheet flowsheet;

        const int PanelId = 10000;

        /// <summary>
        /// The context and XML constructors do not call Initialize, so they build no form.
        /// </summary>
        public DIstCurvePCharacterization(Context context) : base(context) { }

        public DIstCurvePCharacterization(Context context, IAttributeSet attrs) : base(context, attrs) { }

        public DIstCurvePCharacterization(Context context, IFlowsheet fs) : base(context)
        {
            flowsheet = fs;
            Initialize();
        }

        void Initialize()
        {
            FocusableInTouchMode = true;

            var scroller = new ScrollView(Context);
            var panel = new LinearLayout(Context) { Orientation = Orientation.Vertical, Id = PanelId };
            scroller.AddView(panel);
            AddView(scroller);

            var su = flowsheet.FlowsheetOptions.SelectedUnitSystem;

            // Defaults shown in the form; the lambdas below capture these locals, so edits change
            // what the button handler reads.
            double sg = 0.85;
            int n = 6;
            string prefix = "NBP";
            bool addToSimulation = true;
            string curve = "";

            Shared.CreateAndAddLabelBoxRow(this, PanelId, "DISTILLATION CURVE CHARACTERIZATION");
            Shared.CreateAndAddDescriptionRow(this, PanelId, "True boiling point curve: pairs \"volume % distilled; temperature (" + su.temperature + ")\", one a line, at least two, in increasing order.");
            Shared.CreateAndAddFullMultilineTextBoxRow(this, PanelId, curve, (s, e, box) => curve = box.Text).SetLines(6);

            Shared.CreateAndAddStringEditorRow(this, PanelId, "Name Prefix", prefix, (s, e, box) => prefix = box.Text.Trim());
            // Text that is not a valid number leaves the previous gravity in place.
            Shared.CreateAndAddTextBoxRow(this, PanelId, "N4", "Bulk Specific Gravity (60 F)", sg, (s, e, box) => { if (Shared.IsValidDouble(box.Text)) sg = double.Parse(box.Text); });
            Shared.CreateAndAddTextBoxRow(this, PanelId, "N0", "Number of Pseudo-compounds", n, (s, e, box) => { if (int.TryParse(box.Text, out var i)) n = i; });
            Shared.CreateAndAddCheckBoxRow(this, PanelId, "Add to the Simulation", addToSimulation, (s, e, box) => addToSimulation = box.Checked);

            var results = Shared.CreateAndAddFullMultilineTextBoxRow(this, PanelId, "");
            results.SetLines(10);

            Shared.CreateAndAddButtonRow(this, PanelId, "Characterize", (s, e, b) =>
            {
                // Parsed again on each press, so the latest text is used; null stands for any
                // input that fails the checks in Parse.
                var points = Parse(curve, su.temperature);
                // The prefix is trimmed when edited, so a prefix of only spaces counts as empty
                // here.
                if (points == null || sg <= 0.5 || sg > 1.3 || n < 1 || n > 30 || prefix == "")
                {
                    Toast.MakeText(Context, "Please enter at least two curve points with increasing volume and temperature, a specific gravity between 0.5 and 1.3, a name prefix and 1 to 30 pseudo-compounds.", ToastLength.Long).Show();
                    return;
                }
                try
                {
                    // Only the range between the first and last entered volumes is cut, whatever
                    // those volumes are.
                    double v0 = points.First().Item1, v1 = points.Last().Item1;
                    // Slice i has its middle at v0 + (i + 0.5)(v1 - v0)/n; for points (0 %, 300 K)
                    // and (100 %, 600 K) with n = 4, the middles are 12.5, 37.5, 62.5 and 87.5 %,
                    // giving 337.5, 412.5, 487.5 and 562.5 K.
                    var tbs = Enumerable.Range(0, n).Select(i => Interpolate(points, v0 + (i + 0.5) * (v1 - v0) / n)).ToList();
                    // Constant Watson K from the volume average boiling point and the bulk gravity.
                    var kw = Petroleum.WatsonK(tbs.Average(), sg);
                    // Each name is the prefix plus the rounded boiling point in the display unit;
                    // gravity is the cube root of Tb in Rankine (K times 1.8) divided by Kw, the
                    // Watson K relation solved for gravity.
                    var comps = tbs.Select((tb, i) => Petroleum.PseudoCompound(flowsheet, prefix + "_" + (int)Math.Round(UnitsConverter.ConvertFromSI(su.temperature, tb)),
                        tb, Math.Pow(tb * 1.8, 1.0 / 3.0) / kw, 0.0)).ToList();
                    // Each of the n compounds gets the same share 1/n, so the shares add up to 1.
                    results.Text = Petroleum.Add(flowsheet, comps, addToSimulation, 1.0 / n, "Volume Fraction");
                }
                catch (Exception ex)
                {
                    // Failures are shown in the results box instead of leaving the handler.
                    results.Text = "Error: " + ex.Message;
                }
            });
        }

        /// <summary>
        /// Points (volume %, T in K) from the numbers in the text taken in pairs, separated by
        /// spaces, commas, semicolons or new lines; null unless there are two or more pairs,
        /// increasing in both.
        /// </summary>
        static List<Tuple<double, double>> Parse(string text, string tunit)
        {
            var points = new List<Tuple<double, double>>();
            var numbers = new List<double>();
            // Any of these separators may split numbers, so a comma cannot serve as a decimal
            // mark; numbers are read in the invariant culture with a point.
            foreach (var part in text.Split(new[] { ';', ',', ' ', '\t', '\n', '\r' }, StringSplitOptions.RemoveEmptyEntries))
            {
                // A single token that is not a number rejects the whole text.
                if (!double.TryParse(part, NumberStyles.Float, CultureInfo.InvariantCulture, out var x)) return null;
                numbers.Add(x);
            }
            // An odd count leaves a volume without a temperature.
            if (numbers.Count % 2 != 0) return null;
            for (int i = 0; i < numbers.Count; i += 2)
            {
                // Volume is kept as entered; only the temperature goes to SI using the flowsheet's
                // temperature unit.
                points.Add(Tuple.Create(numbers[i], UnitsConverter.ConvertToSI(tunit, numbers[i + 1])));
            }
            if (points.Count < 2) return null;
            for (int i = 1; i < points.Count; i++)
            {
                // Volume must rise strictly, which keeps the divisor in Interpolate nonzero;
                // temperature may stay level.
                if (points[i].Item1 <= points[i - 1].Item1 || points[i].Item2 < points[i - 1].Item2) return null;
            }
            return points;
        }

        /// <summary>
        /// Linear reading of temperature at volume v from the first segment whose upper volume is
        /// at least v; for points (10, 400 K) and (50, 500 K), v = 30 gives 400 + 100 × 20 / 40 =
        /// 450 K. Past the last point it returns the last temperature.
        /// </summary>
        static double Interpolate(List<Tuple<double, double>> points, double v)
        {
            for (int i = 1; i < points.Count; i++)
            {
                if (v <= points[i].Item1)
                {
                    var a = points[i - 1];
                    var b = points[i];
                    return a.Item2 + (b.Item2 - a.Item2) * (v - a.Item1) / (b.Item1 - a.Item1);
                }
            }
            return points.Last().Item2;
        }
    }
}
