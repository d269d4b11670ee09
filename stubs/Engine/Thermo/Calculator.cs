// Engine stand-in: the stand-alone utilities calculator (phase envelopes, binary diagrams, critical
// point) on the ideal model of the property package. Critical points use Kay's mixing rule.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using OxyPlot;
using OxyPlot.Axes;
using OxyPlot.Legends;
using OxyPlot.Series;
using PortableDTL.DTL.SimulationObjects.PropertyPackages;
using PortableDTL.DTL.SimulationObjects.Streams;
using PortableSharedClasses.BaseClasses;
using PortableSharedClasses.SystemsOfUnits;

namespace PortableDTL.Calculator
{
    /// <summary>
    /// Calculate requires a property package and a stream with compounds, then dispatches on
    /// CalcType: critical-point text and marker, binary diagrams, or the P-T envelope for every
    /// other type except LLEEnvelope, which throws; any exception ends up in ExceptionResult. The
    /// envelope traces bubble (VF 0), dew (VF 1) and an optional quality curve, by custom T or P
    /// steps that stop past the Kay pseudo-critical pressure or the maximum temperature, or else on
    /// 41 geometric pressure steps from min(1000, Pc/100) to 0.999 Pc. Binary diagrams need two
    /// compounds and read bool flags at BinaryEnvelopeOptions indices 3 to 6. Values stay in SI
    /// until converted to Units (SI when null) for output.
    /// </summary>
    public enum CalculationType
    {
        VLEEnvelope,
        VLLEEnvelope,
        LLEEnvelope,
        CriticalPoint,
        PTEnvelope,
        PTEnvelope2,
        QuattroPhaseEnvelope,
        TrueCriticalPoint,
        Binary_TXY_Diagram,
        Binary_PXY_Diagram,
        Binary_PXY_Boiling_Condensation,
        Binary_TXY_Boiling_Condensation,
    }

    public class CalculationResults
    {
        /// <summary>Null when the calculation succeeded.</summary>
        public Exception ExceptionResult { get; set; }
        public List<PlotModel> PlotModels { get; set; } = new List<PlotModel>();
        public string TextOutput { get; set; } = "";
    }

    public class Calculation
    {
        public PropertyPackage PropertyPackageInstance { get; set; }
        public MaterialStream Mix { get; set; }
        public Units Units { get; set; }
        public PhaseEnvelopeOptions PhaseEnvelopeOptions { get; set; } = new PhaseEnvelopeOptions();
        /// <summary>{ "", 0, 0, vle, lle, sle, critical line, false }.</summary>
        public object[] BinaryEnvelopeOptions { get; set; } = { "", 0, 0, true, false, false, false, false };
        public CalculationType CalcType { get; set; }

        private static readonly CultureInfo ic = CultureInfo.InvariantCulture;

        /// <summary>Runs the calculation; errors are returned in ExceptionResult.</summary>
        public CalculationResults Calculate()
        {
            var res = new CalculationResults();
            try
            {
                if (PropertyPackageInstance == null) throw new Exception("No property package.");
                if (Mix == null || Mix.Phases[0].Compounds.Count == 0) throw new Exception("No mixture (add compounds to the stream).");
                switch (CalcType)
                {
                    case CalculationType.LLEEnvelope:
                        throw new Exception("The ideal (Raoult) model predicts no liquid-liquid split, so there is no LLE envelope.");
                    case CalculationType.CriticalPoint:
                        var cm = Model("Critical Point", "Temperature (" + U.temperature + ")", "Pressure (" + U.pressure + ")");
                        cm.Series.Add(CriticalSeries());
                        res.PlotModels.Add(cm);
                        res.TextOutput = CriticalText();
                        break;
                    case CalculationType.TrueCriticalPoint:
                        res.TextOutput = CriticalText();
                        break;
                    case CalculationType.Binary_TXY_Diagram:
                    case CalculationType.Binary_TXY_Boiling_Condensation:
                        Binary(res, true);
                        break;
                    case CalculationType.Binary_PXY_Diagram:
                    case CalculationType.Binary_PXY_Boiling_Condensation:
                        Binary(res, false);
                        break;
                    default:
                        Envelope(res);
                        break;
                }
            }
            catch (Exception ex)
            {
                res.ExceptionResult = ex;
            }
            return res;
        }

        private Units U { get { return Units ?? new SI(); } }

        private double[] Z() { Mix.NormalizeOverallMoleComposition(); return Mix.GetOverallMoleComposition(); }

        private List<ConstantProperties> Comps() { return Mix.CompoundConstants; }

        /// <summary>Pseudo-critical point by Kay's rule (mole-fraction averages).</summary>
        private void Kay(out double tc, out double pc, out double vc)
        {
            var z = Z(); var c = Comps();
            tc = 0; pc = 0; vc = 0;
            for (int i = 0; i < z.Length; i++) { tc += z[i] * c[i].Critical_Temperature; pc += z[i] * c[i].Critical_Pressure; vc += z[i] * c[i].Critical_Volume; }
        }

        private string CriticalText()
        {
            Kay(out var tc, out var pc, out var vc);
            var u = U;
            var sb = new StringBuilder();
            sb.AppendLine("Critical point (pseudo-critical, Kay's rule on the ideal model)");
            sb.AppendLine();
            sb.AppendLine("Composition (mole fractions):");
            var z = Z(); var names = Mix.CompoundNames;
            for (int i = 0; i < z.Length; i++) sb.AppendLine("  " + names[i] + ": " + z[i].ToString("G6", ic));
            sb.AppendLine();
            sb.AppendLine("Tc = " + UnitsConverter.ConvertFromSI(u.temperature, tc).ToString("G6", ic) + " " + u.temperature);
            sb.AppendLine("Pc = " + UnitsConverter.ConvertFromSI(u.pressure, pc).ToString("G6", ic) + " " + u.pressure);
            sb.AppendLine("Vc = " + UnitsConverter.ConvertFromSI(u.molar_volume, vc).ToString("G6", ic) + " " + u.molar_volume);
            return sb.ToString();
        }

        /// <summary>The pseudo-critical point as a marker on P-T axes.</summary>
        private ScatterSeries CriticalSeries()
        {
            Kay(out var tc, out var pc, out _);
            var crit = new ScatterSeries { Title = "Critical Point (Kay)", MarkerType = MarkerType.Diamond, MarkerSize = 5 };
            crit.Points.Add(new ScatterPoint(UnitsConverter.ConvertFromSI(U.temperature, tc), UnitsConverter.ConvertFromSI(U.pressure, pc)));
            return crit;
        }

        private static PlotModel Model(string title, string xt, string yt)
        {
            var m = new PlotModel { Title = title };
            m.Axes.Add(new LinearAxis { Position = AxisPosition.Bottom, Title = xt, MajorGridlineStyle = LineStyle.Dash });
            m.Axes.Add(new LinearAxis { Position = AxisPosition.Left, Title = yt, MajorGridlineStyle = LineStyle.Dash });
            m.Legends.Add(new Legend { LegendPosition = LegendPosition.TopLeft });
            return m;
        }

        /// <summary>Bubble and dew curves (and the quality line) on P-T axes.</summary>
        private void Envelope(CalculationResults res)
        {
            var pp = PropertyPackageInstance; var c = Comps(); var z = Z(); var u = U;
            var o = PhaseEnvelopeOptions ?? new PhaseEnvelopeOptions();
            Kay(out var tc, out var pcm, out _);
            var curves = new List<(string name, double v, bool custom, string flash, double p0, double t0, double dp, double dt, int n, double tmax)>
            {
                ("Bubble Points", 0.0, o.BubbleUseCustomParameters, o.BubbleCurveInitialFlash, o.BubbleCurveInitialPressure, o.BubbleCurveInitialTemperature,
                 o.BubbleCurveDeltaP, o.BubbleCurveDeltaT, o.BubbleCurveMaximumPoints, o.BubbleCurveMaximumTemperature),
                ("Dew Points", 1.0, o.DewUseCustomParameters, o.DewCurveInitialFlash, o.DewCurveInitialPressure, o.DewCurveInitialTemperature,
                 o.DewCurveDeltaP, o.DewCurveDeltaT, o.DewCurveMaximumPoints, o.DewCurveMaximumTemperature),
            };
            if (o.QualityLine) curves.Add(("Quality Line (VF = " + o.QualityValue.ToString("G3", ic) + ")", o.QualityValue, false, "", 0, 0, 0, 0, 0, 0));

            var model = Model("Phase Envelope", "Temperature (" + u.temperature + ")", "Pressure (" + u.pressure + ")");
            var sb = new StringBuilder();
            sb.AppendLine("Phase envelope (ideal model: Raoult's law, Lee-Kesler vapour pressures)");
            foreach (var cv in curves)
            {
                var pts = new List<(double T, double P)>();
                if (cv.custom && cv.flash == "TVF" && cv.dt > 0)
                {
                    // temperature steps, pressure from the T-VF flash
                    double t = cv.t0;
                    for (int i = 0; i < Math.Max(1, cv.n) && t <= cv.tmax; i++, t += cv.dt)
                    {
                        var r = pp.FlashTVF(c, z, t, cv.v);
                        if (r.P > pcm) break;
                        pts.Add((t, r.P));
                    }
                }
                else if (cv.custom && cv.dp > 0)
                {
                    double p = cv.p0;
                    for (int i = 0; i < Math.Max(1, cv.n) && p < pcm; i++, p += cv.dp)
                    {
                        var r = pp.FlashPVF(c, z, p, cv.v);
                        if (r.T > cv.tmax) break;
                        pts.Add((r.T, p));
                    }
                }
                else
                {
                    int n = 40;
                    double p1 = Math.Min(1000.0, pcm / 100), p2 = pcm * 0.999;
                    for (int i = 0; i <= n; i++)
                    {
                        double p = p1 * Math.Pow(p2 / p1, (double)i / n);
                        pts.Add((pp.FlashPVF(c, z, p, cv.v).T, p));
                    }
                }
                var ls = new LineSeries { Title = cv.name };
                sb.AppendLine();
                sb.AppendLine(cv.name + ": T (" + u.temperature + "), P (" + u.pressure + ")");
                foreach (var pt in pts)
                {
                    double tx = UnitsConverter.ConvertFromSI(u.temperature, pt.T), py = UnitsConverter.ConvertFromSI(u.pressure, pt.P);
                    ls.Points.Add(new DataPoint(tx, py));
                    sb.AppendLine(tx.ToString("G6", ic) + "\t" + py.ToString("G6", ic));
                }
                model.Series.Add(ls);
            }
            model.Series.Add(CriticalSeries());
            var t0 = Mix.Phases[0].Properties.temperature; var p0 = Mix.Phases[0].Properties.pressure;
            if (o.OperatingPoint && t0.HasValue && p0.HasValue)
            {
                var op = new ScatterSeries { Title = "Operating Point", MarkerType = MarkerType.Circle, MarkerSize = 4 };
                op.Points.Add(new ScatterPoint(UnitsConverter.ConvertFromSI(u.temperature, t0.Value), UnitsConverter.ConvertFromSI(u.pressure, p0.Value)));
                model.Series.Add(op);
            }
            sb.AppendLine();
            sb.AppendLine("Critical point (Kay's rule): Tc = " + UnitsConverter.ConvertFromSI(u.temperature, tc).ToString("G6", ic) + " " + u.temperature +
                          ", Pc = " + UnitsConverter.ConvertFromSI(u.pressure, pcm).ToString("G6", ic) + " " + u.pressure);
            res.PlotModels.Add(model);
            res.TextOutput = sb.ToString();
        }

        private bool Flag(int i)
        {
            var o = BinaryEnvelopeOptions;
            return o != null && o.Length > i && o[i] is bool b && b;
        }

        /// <summary>Binary T-x-y (at the mixture's pressure) or P-x-y (at its temperature) diagram.</summary>
        private void Binary(CalculationResults res, bool txy)
        {
            var pp = PropertyPackageInstance; var c = Comps(); var u = U;
            if (c.Count != 2) throw new Exception("A binary diagram needs exactly two compounds.");
            var names = Mix.CompoundNames;
            double T = Mix.Phases[0].Properties.temperature.GetValueOrDefault(298.15), P = Mix.Phases[0].Properties.pressure.GetValueOrDefault(101325);
            string yunit = txy ? u.temperature : u.pressure;
            var model = Model((txy ? "T-x-y" : "P-x-y") + " (" + names[0] + " / " + names[1] + ")", "Mole fraction " + names[0], (txy ? "Temperature (" : "Pressure (") + yunit + ")");
            model.Axes[0].Minimum = 0; model.Axes[0].Maximum = 1;
            var sb = new StringBuilder();
            sb.AppendLine((txy ? "T-x-y at P = " + UnitsConverter.ConvertFromSI(u.pressure, P).ToString("G6", ic) + " " + u.pressure
                               : "P-x-y at T = " + UnitsConverter.ConvertFromSI(u.temperature, T).ToString("G6", ic) + " " + u.temperature) + " (ideal model)");
            bool vle = Flag(3) || !(Flag(4) || Flag(5) || Flag(6));
            if (vle)
            {
                var bub = new LineSeries { Title = "Bubble Points" };
                var dew = new LineSeries { Title = "Dew Points" };
                sb.AppendLine();
                sb.AppendLine("x1\ty1\t" + (txy ? "T" : "P") + " (" + yunit + ")");
                int n = 20;
                for (int i = 0; i <= n; i++)
                {
                    double x1 = (double)i / n;
                    var x = new[] { x1, 1 - x1 };
                    var r = txy ? pp.FlashPVF(c, x, P, 0) : pp.FlashTVF(c, x, T, 0);
                    double v = txy ? UnitsConverter.ConvertFromSI(u.temperature, r.T) : UnitsConverter.ConvertFromSI(u.pressure, r.P);
                    bub.Points.Add(new DataPoint(x1, v));
                    dew.Points.Add(new DataPoint(r.y[0], v));
                    sb.AppendLine(x1.ToString("G4", ic) + "\t" + r.y[0].ToString("G4", ic) + "\t" + v.ToString("G6", ic));
                }
                dew.Points.Sort((a, b) => a.X.CompareTo(b.X));
                model.Series.Add(bub); model.Series.Add(dew);
            }
            if (Flag(4)) sb.AppendLine("LLE: the ideal model predicts no liquid-liquid split.");
            if (txy && Flag(5))
            {
                // ideal solubility: ln x_i = -Hfus_i/R (1/T - 1/Tf_i)
                for (int k = 0; k < 2; k++)
                {
                    double tf = c[k].TemperatureOfFusion, hf = c[k].EnthalpyOfFusionAtTf * 1000.0;
                    if (tf <= 0 || hf <= 0) { sb.AppendLine("SLE: no fusion data for " + names[k] + "."); continue; }
                    var s = new LineSeries { Title = "SLE (" + names[k] + " solid)" };
                    for (int i = 1; i <= 20; i++)
                    {
                        double xk = i / 20.0;
                        double t = 1 / (1 / tf - PropertyPackage.R * Math.Log(xk) / hf);
                        s.Points.Add(new DataPoint(k == 0 ? xk : 1 - xk, UnitsConverter.ConvertFromSI(u.temperature, t)));
                    }
                    model.Series.Add(s);
                }
            }
            if (txy && Flag(6))
            {
                var s = new LineSeries { Title = "Critical Line (Kay)" };
                for (int i = 0; i <= 20; i++)
                {
                    double x1 = i / 20.0;
                    s.Points.Add(new DataPoint(x1, UnitsConverter.ConvertFromSI(u.temperature, x1 * c[0].Critical_Temperature + (1 - x1) * c[1].Critical_Temperature)));
                }
                model.Series.Add(s);
            }
            res.PlotModels.Add(model);
            res.TextOutput = sb.ToString();
        }
    }
}
