// Engine stand-in: rigorous multistage columns. The distillation column (total condenser on the
// first stage, reboiler on the last) is solved by the bubble-point method with an outer Newton
// loop on reflux ratio and distillate flow for the condenser and reboiler specs; the absorption
// column by stage-to-stage adiabatic flashes swept until the profiles stop changing.
using System;
using System.Collections.Generic;
using System.Linq;
using PortableDTL.DTL.SimulationObjects.PropertyPackages;
using PortableDTL.DTL.SimulationObjects.Streams;
using PortableDTL.UnitOperations;
using PortableDTL.UnitOperations.Auxiliary.SepOps;
using PortableSharedClasses.BaseClasses;
using PortableSharedClasses.SystemsOfUnits;
using PortableSharedClasses.Exceptions;

namespace PortableDTL.DTL.SimulationObjects.UnitOperations
{
    /// <summary>
    /// Setup fills the shared per-stage arrays (Pst, Fs, fz, Es, Us, Ws) together with names and
    /// comps, after SyncStreams matches the stream lists to the attached connectors, so it must run
    /// before StartTemperatures, Solve, Residual or Product read them. The distillation column
    /// solves one tridiagonal liquid balance per compound with the Thomas routine and updates
    /// vapour flows from stage energy balances. Each Newton evaluation starts from the temperatures
    /// the previous one left in tstart, and the Jacobian comes from finite differences in reflux
    /// ratio and distillate flow. The absorption column alternates top-down and bottom-up sweeps
    /// and caps each stage's temperature step. Both store their profiles through Store and then
    /// write the outlet streams.
    /// </summary>
    public abstract class Column : UnitOpBase
    {
        /// <summary>Initialisation strategy (the stand-in's K-values and enthalpies are ideal, so all behave alike).</summary>
        public enum SolvingScheme { IdealK_Rigorous, IdealH_Rigorous, IdealKH_Rigorous, Direct_Rigorous }

        protected Column() { }

        protected Column(string name, string description) : base(name, description) { }

        public int NumberOfStages { get; set; }
        /// <summary>Stages from top to bottom.</summary>
        public List<Stage> Stages { get; set; } = new List<Stage>();
        public Dictionary<string, StreamInformation> MaterialStreams { get; set; } = new Dictionary<string, StreamInformation>();
        public Dictionary<string, StreamInformation> EnergyStreams { get; set; } = new Dictionary<string, StreamInformation>();
        public Dictionary<string, ColumnSpec> Specs { get; set; } = new Dictionary<string, ColumnSpec>();
        public SolvingScheme SolverScheme { get; set; } = SolvingScheme.IdealK_Rigorous;
        public int MaxIterations { get; set; } = 100;
        /// <summary>Tolerance of the spec (outer) loop, relative.</summary>
        public double InternalLoopTolerance { get; set; } = 1e-5;
        /// <summary>Tolerance of the profile loop, K.</summary>
        public double ExternalLoopTolerance { get; set; } = 1e-3;
        public bool UseTemperatureEstimates { get; set; }
        public bool UseLiquidFlowEstimates { get; set; }
        public bool UseVaporFlowEstimates { get; set; }
        public bool UseCompositionEstimates { get; set; }
        public InitialEstimates InitialEstimates { get; set; } = new InitialEstimates();

        /// <summary>Solution: stage temperatures (K), liquid and vapour flows leaving each stage (mol/s), compositions [stage][compound].</summary>
        public List<double> Tf { get; set; } = new List<double>();
        public List<double> Lf { get; set; } = new List<double>();
        public List<double> Vf { get; set; } = new List<double>();
        public List<double[]> xf { get; set; } = new List<double[]>();
        public List<double[]> yf { get; set; } = new List<double[]>();

        public int IterationsTaken { get; set; }

        protected void CreateStages(int n, bool condenserAndReboiler)
        {
            NumberOfStages = n;
            Stages.Clear();
            for (int i = 0; i < n; i++)
            {
                string name = "Stage " + i;
                if (i == 0) name = condenserAndReboiler ? "Condenser" : "Top Stage";
                else if (i == n - 1) name = condenserAndReboiler ? "Reboiler" : "Bottom Stage";
                Stages.Add(new Stage(Guid.NewGuid().ToString()) { Name = name });
            }
        }

        /// <summary>Sizes the estimates to the current stages and compounds, from the last solution where there is one.</summary>
        public void RebuildEstimates()
        {
            var fs = GetFlowsheet();
            var comps = fs != null ? fs.SelectedCompounds.Keys.ToList() : new List<string>();
            int n = Stages.Count, nc = comps.Count;
            bool sol = Tf.Count == n && xf.Count == n && xf.All(a => a.Length == nc);
            double t0 = Inlets().Select(Str.T).DefaultIfEmpty(298.15).Average();
            var ie = InitialEstimates;
            ie.StageTemps.Clear(); ie.LiqMolarFlows.Clear(); ie.VapMolarFlows.Clear(); ie.LiqCompositions.Clear(); ie.VapCompositions.Clear();
            for (int j = 0; j < n; j++)
            {
                ie.StageTemps.Add(new Parameter(sol ? Tf[j] : t0));
                ie.LiqMolarFlows.Add(new Parameter(sol ? Lf[j] : 1.0));
                ie.VapMolarFlows.Add(new Parameter(sol ? Vf[j] : 1.0));
                var lx = new Dictionary<string, Parameter>();
                var vy = new Dictionary<string, Parameter>();
                for (int i = 0; i < nc; i++)
                {
                    lx[comps[i]] = new Parameter(sol ? xf[j][i] : 1.0 / nc);
                    vy[comps[i]] = new Parameter(sol ? yf[j][i] : 1.0 / nc);
                }
                ie.LiqCompositions.Add(lx);
                ie.VapCompositions.Add(vy);
            }
        }

        // ---- shared setup ----

        protected List<string> names;
        protected List<ConstantProperties> comps;
        protected double[] Pst, Fs, Us, Ws, Es;
        protected double[][] fz;

        /// <summary>Adds connected streams missing from MaterialStreams/EnergyStreams and drops detached ones.</summary>
        protected void SyncStreams()
        {
            var go = GraphicObject;
            if (go == null) return;
            var attached = new HashSet<string>();
            foreach (var c in go.InputConnectors.Where(c => c.IsAttached && c.AttachedConnector != null))
            {
                var id = c.AttachedConnector.AttachedFrom.Name;
                attached.Add(id);
                if (c.ConnectorName.Contains("Feed")) Link(MaterialStreams, id, StreamInformation.Type.Material, StreamInformation.Behavior.Feed);
                else if (c.ConnectorName.Contains("Reboiler")) Link(EnergyStreams, id, StreamInformation.Type.Energy, StreamInformation.Behavior.BottomsLiquid);
            }
            foreach (var c in go.OutputConnectors.Where(c => c.IsAttached && c.AttachedConnector != null))
            {
                var id = c.AttachedConnector.AttachedTo.Name;
                attached.Add(id);
                if (c.ConnectorName.Contains("Side")) Link(MaterialStreams, id, StreamInformation.Type.Material, StreamInformation.Behavior.Sidedraw);
                else if (c.ConnectorName.Contains("Distillate") || c.ConnectorName.Contains("Top")) Link(MaterialStreams, id, StreamInformation.Type.Material, StreamInformation.Behavior.Distillate);
                else if (c.ConnectorName.Contains("Bottoms")) Link(MaterialStreams, id, StreamInformation.Type.Material, StreamInformation.Behavior.BottomsLiquid);
                else if (c.ConnectorName.Contains("Condenser")) Link(EnergyStreams, id, StreamInformation.Type.Energy, StreamInformation.Behavior.Distillate);
            }
            foreach (var k in MaterialStreams.Where(kv => !attached.Contains(kv.Value.StreamID)).Select(kv => kv.Key).ToList()) MaterialStreams.Remove(k);
            foreach (var k in EnergyStreams.Where(kv => !attached.Contains(kv.Value.StreamID)).Select(kv => kv.Key).ToList()) EnergyStreams.Remove(k);
        }

        private static void Link(Dictionary<string, StreamInformation> d, string id, StreamInformation.Type t, StreamInformation.Behavior b)
        {
            if (d.Values.Any(x => x.StreamID == id)) return;
            d[id] = new StreamInformation { ID = id, StreamID = id, StreamType = t, StreamBehavior = b };
        }

        protected MaterialStream StreamOf(StreamInformation si)
        {
            var fs = GetFlowsheet();
            return fs != null && fs.SimulationObjects.ContainsKey(si.StreamID) ? fs.SimulationObjects[si.StreamID] as MaterialStream : null;
        }

        protected int StageIndex(StreamInformation si, int dflt)
        {
            int i = Stages.FindIndex(s => s.ID == si.AssociatedStage);
            return i < 0 ? dflt : i;
        }

        /// <summary>Collects pressures, feeds (component flows and enthalpy flows, W) and side draws per stage.</summary>
        protected void Setup(Func<MaterialStream, int> defaultFeedStage)
        {
            if (Stages.Count < 2) throw new UnitOperationCalculationException("The column needs at least two stages.");
            SyncStreams();
            var feeds = MaterialStreams.Values.Where(s => s.StreamBehavior == StreamInformation.Behavior.Feed).ToList();
            if (feeds.Count == 0) throw new UnitOperationCalculationException("No feed stream is connected.");
            var first = StreamOf(feeds[0]);
            if (first == null) throw new UnitOperationCalculationException("A feed stream is missing.");
            first.SyncCompounds();
            names = first.CompoundNames;
            comps = first.CompoundConstants;
            int n = Stages.Count, nc = names.Count;
            Pst = Stages.Select(s => s.P).ToArray();
            Fs = new double[n]; Us = new double[n]; Ws = new double[n]; Es = new double[n];
            fz = Enumerable.Range(0, n).Select(_ => new double[nc]).ToArray();
            foreach (var si in feeds)
            {
                var ms = StreamOf(si);
                if (ms == null) continue;
                int j = StageIndex(si, defaultFeedStage(ms));
                var m = Str.Moles(ms);
                for (int i = 0; i < nc; i++) fz[j][i] += m.TryGetValue(names[i], out var v) ? v : 0;
                Fs[j] += Str.F(ms);
                Es[j] += Str.W(ms) * Str.H(ms);
            }
            foreach (var si in MaterialStreams.Values.Where(s => s.StreamBehavior == StreamInformation.Behavior.Sidedraw))
            {
                int j = StageIndex(si, n / 2);
                if (si.StreamPhase == StreamInformation.Phase.V) Ws[j] += si.FlowRate.Value; else Us[j] += si.FlowRate.Value;
            }
        }

        protected double H(double[] x, double t, bool vap) { return PP.MolarEnthalpy(comps, x, t, vap); }

        protected static double[] Norm(double[] v)
        {
            double s = v.Sum();
            return s > 0 ? v.Select(a => a / s).ToArray() : v.ToArray();
        }

        /// <summary>Sets an outlet from compound molar flows at its stage's T and P.</summary>
        protected void Product(StreamInformation si, double flow, double[] x, double t, double p)
        {
            var ms = StreamOf(si);
            if (ms == null) return;
            var d = new Dictionary<string, double>();
            for (int i = 0; i < names.Count; i++) d[names[i]] = flow * x[i];
            Str.SetMoles(ms, d);
            FlashPT(ms, t, p);
        }

        protected void Store(double[] t, double[] l, double[] v, double[][] x, double[][] y)
        {
            Tf = t.ToList(); Lf = l.ToList(); Vf = v.ToList();
            xf = x.Select(a => a.ToArray()).ToList(); yf = y.Select(a => a.ToArray()).ToList();
        }

        /// <summary>Starting temperatures: the estimates if asked for and sized, else the feed bubble point at each pressure.</summary>
        protected double[] StartTemperatures()
        {
            int n = Stages.Count;
            if (UseTemperatureEstimates && InitialEstimates.StageTemps.Count == n) return InitialEstimates.StageTemps.Select(p => p.Value).ToArray();
            var z = Norm(Enumerable.Range(0, names.Count).Select(i => fz.Sum(f => f[i])).ToArray());
            return Pst.Select(p => PP.BubbleTemperature(comps, z, p)).ToArray();
        }
    }

    public class DistillationColumn : Column
    {
        public DistillationColumn() : this("", "") { }

        public DistillationColumn(string name, string description) : base(name, description)
        {
            CreateStages(12, true);
            Specs["C"] = new ColumnSpec { SType = ColumnSpec.SpecType.Stream_Ratio, SpecValue = 1.5 };
            Specs["R"] = new ColumnSpec { SType = ColumnSpec.SpecType.Stream_Ratio, SpecValue = 2.0 };
        }

        public double CondenserDuty { get; set; }
        public double ReboilerDuty { get; set; }
        public double RefluxRatio { get; set; }
        public double DistillateFlow { get; set; }
        public double BottomsFlow { get; set; }

        protected override void DefineProperties(List<Prop> l)
        {
            l.Add(P("PROP_DC_0", u => u.pressure, () => Stages.Count > 0 ? Stages[0].P : 0, v => { if (Stages.Count > 0) Stages[0].P = v; }));
            l.Add(P("PROP_DC_1", u => u.pressure, () => Stages.Count > 0 ? Stages[Stages.Count - 1].P : 0, v => { if (Stages.Count > 0) Stages[Stages.Count - 1].P = v; }));
            l.Add(P("PROP_DC_2", null, () => Specs.ContainsKey("C") ? Specs["C"].SpecValue : 0, v => { if (Specs.ContainsKey("C")) Specs["C"].SpecValue = v; }));
            l.Add(P("PROP_DC_3", null, () => Specs.ContainsKey("R") ? Specs["R"].SpecValue : 0, v => { if (Specs.ContainsKey("R")) Specs["R"].SpecValue = v; }));
            l.Add(P("PROP_DC_4", u => u.heatflow, () => CondenserDuty));
            l.Add(P("PROP_DC_5", u => u.heatflow, () => ReboilerDuty));
            l.Add(P("PROP_DC_6", u => u.molarflow, () => DistillateFlow));
            l.Add(P("PROP_DC_7", u => u.molarflow, () => BottomsFlow));
        }

        private class Sol
        {
            public double[] T, L, V, h, Hv;
            public double[][] x, y;
            public double Qc, Qr, D, B, R;
        }

        private double[] tstart;

        /// <summary>Bubble-point method for a reflux ratio R and distillate flow D (mol/s).</summary>
        private Sol Solve(double R, double D)
        {
            int n = Stages.Count, nc = names.Count;
            var U = Us.ToArray();
            U[0] += D;
            var S = new double[n];
            double acc = 0;
            for (int j = 0; j < n; j++) { acc += Fs[j] - U[j] - Ws[j]; S[j] = acc; }
            double B = S[n - 1];
            if (B <= 0) throw new UnitOperationCalculationException("The distillate and side draws take the whole feed.");
            var T = tstart.ToArray();
            var V = new double[n];
            var L = new double[n];
            double v1 = R * D - S[0];
            if (v1 <= 0) throw new UnitOperationCalculationException("No vapour reaches the condenser.");
            for (int j = 1; j < n; j++) V[j] = UseVaporFlowEstimates && InitialEstimates.VapMolarFlows.Count == n ? Math.Max(1e-9, InitialEstimates.VapMolarFlows[j].Value) : v1;
            V[1] = v1;
            var x = new double[n][]; var y = new double[n][];
            var h = new double[n]; var Hv = new double[n];
            double lastdT = double.MaxValue;
            for (int it = 1; it <= MaxIterations; it++)
            {
                IterationsTaken = it;
                var K = new double[n][];
                for (int j = 0; j < n; j++) K[j] = PP.DW_CalcKvalue(comps, T[j], Pst[j]);
                for (int j = 0; j < n - 1; j++) L[j] = V[j + 1] + S[j];
                L[n - 1] = B;
                if (L.Any(a => a <= 0)) throw new UnitOperationCalculationException("A liquid flow became negative; check the specifications.");
                for (int j = 0; j < n; j++) x[j] = new double[nc];
                var a = new double[n]; var b = new double[n]; var c = new double[n]; var d = new double[n];
                for (int i = 0; i < nc; i++)
                {
                    for (int j = 0; j < n; j++)
                    {
                        a[j] = j > 0 ? L[j - 1] : 0;
                        b[j] = -(L[j] + U[j] + (V[j] + Ws[j]) * K[j][i]);
                        c[j] = j < n - 1 ? V[j + 1] * K[j + 1][i] : 0;
                        d[j] = -fz[j][i];
                    }
                    var sol = Thomas(a, b, c, d);
                    for (int j = 0; j < n; j++) x[j][i] = Math.Max(0, sol[j]);
                }
                double dT = 0;
                var t0 = T.ToArray();
                for (int j = 0; j < n; j++)
                {
                    x[j] = Norm(x[j]);
                    double tn = PP.BubbleTemperature(comps, x[j], Pst[j]);
                    dT = Math.Max(dT, Math.Abs(tn - T[j]));
                    T[j] = tn;
                    y[j] = Norm(PP.DW_CalcKvalue(comps, T[j], Pst[j]).Select((k, i) => k * x[j][i]).ToArray());
                    h[j] = H(x[j], T[j], false);
                    Hv[j] = H(y[j], T[j], true);
                }
                double dV = 0;
                for (int j = 1; j < n - 1; j++)
                {
                    double rhs = (S[j] + U[j]) * h[j] + Ws[j] * Hv[j] - S[j - 1] * h[j - 1] - Es[j] - V[j] * (h[j - 1] - Hv[j]);
                    double den = Hv[j + 1] - h[j];
                    double vn = Math.Abs(den) > 1e-9 ? rhs / den : V[j + 1];
                    vn = Math.Max(1e-9, vn);
                    dV = Math.Max(dV, Math.Abs(vn - V[j + 1]) / Math.Max(vn, 1e-9));
                    V[j + 1] = vn;
                }
                if (it > 1 && dT < ExternalLoopTolerance && dV < 1e-6) break;
                if (it == MaxIterations) throw new GeneralDivergenceException("The column profiles did not converge in " + MaxIterations + " iterations.");
                // near a pinch the temperatures settle geometrically: every fifth sweep, carry them to the limit of that series
                if (it % 5 == 0 && dT < lastdT) for (int j = 0; j < n; j++) T[j] += (T[j] - t0[j]) * dT / (lastdT - dT);
                lastdT = dT;
            }
            for (int j = 0; j < n - 1; j++) L[j] = V[j + 1] + S[j];
            L[n - 1] = B;
            var r = new Sol { T = T, L = L, V = V, x = x, y = y, h = h, Hv = Hv, D = D, B = B, R = R };
            r.Qc = V[1] * Hv[1] + Es[0] - (L[0] + U[0]) * h[0] - Ws[0] * Hv[0];
            double prod = 0;
            for (int j = 0; j < n; j++) prod += U[j] * h[j] + Ws[j] * Hv[j];
            prod += B * h[n - 1];
            r.Qr = prod + r.Qc - Es.Sum();
            return r;
        }

        private static double[] Thomas(double[] a, double[] b, double[] c, double[] d)
        {
            int n = d.Length;
            var cp = new double[n]; var dp = new double[n];
            cp[0] = c[0] / b[0]; dp[0] = d[0] / b[0];
            for (int i = 1; i < n; i++)
            {
                double m = b[i] - a[i] * cp[i - 1];
                cp[i] = c[i] / m;
                dp[i] = (d[i] - a[i] * dp[i - 1]) / m;
            }
            var x = new double[n];
            x[n - 1] = dp[n - 1];
            for (int i = n - 2; i >= 0; i--) x[i] = dp[i] - cp[i] * x[i + 1];
            return x;
        }

        /// <summary>Spec residual (scaled) for the condenser (top = true) or reboiler.</summary>
        private double Residual(ColumnSpec s, Sol r, bool top)
        {
            int n = Stages.Count, j = top ? 0 : n - 1;
            double flow = top ? r.D : r.B;
            var x = r.x[j];
            int ci = names.IndexOf(s.ComponentID);
            double mw = PropertyPackage.MixMW(comps, x);
            string unit = s.SpecUnit ?? "";
            double v = s.SpecValue, act;
            switch (s.SType)
            {
                case ColumnSpec.SpecType.Stream_Ratio:
                    act = top ? r.L[0] / r.D : r.V[n - 1] / r.B;
                    break;
                case ColumnSpec.SpecType.Product_Molar_Flow_Rate:
                    act = flow; v = UnitsConverter.ConvertToSI(unit, v);
                    break;
                case ColumnSpec.SpecType.Product_Mass_Flow_Rate:
                    act = flow * mw / 1000.0; v = UnitsConverter.ConvertToSI(unit, v);
                    break;
                case ColumnSpec.SpecType.Heat_Duty:
                    act = top ? r.Qc : r.Qr; v = UnitsConverter.ConvertToSI(unit, v);
                    break;
                case ColumnSpec.SpecType.Temperature:
                    act = r.T[j]; v = UnitsConverter.ConvertToSI(unit, v);
                    break;
                default:
                    {
                        if (ci < 0) throw new UnitOperationCalculationException("Choose the compound of the " + (top ? "condenser" : "reboiler") + " specification.");
                        double cf = flow * x[ci];
                        switch (s.SType)
                        {
                            case ColumnSpec.SpecType.Component_Molar_Flow_Rate:
                                act = cf; v = UnitsConverter.ConvertToSI(unit, v);
                                break;
                            case ColumnSpec.SpecType.Component_Mass_Flow_Rate:
                                act = cf * comps[ci].Molar_Weight / 1000.0; v = UnitsConverter.ConvertToSI(unit, v);
                                break;
                            case ColumnSpec.SpecType.Component_Recovery:
                                act = cf / Math.Max(1e-300, fz.Sum(f => f[ci])) * 100.0;
                                break;
                            default:
                                bool mass = unit.Contains("W") || unit == "We";
                                act = mass ? x[ci] * comps[ci].Molar_Weight / mw : x[ci];
                                if (unit.Contains("%")) v /= 100.0;
                                break;
                        }
                        break;
                    }
            }
            return (act - v) / Math.Max(Math.Abs(v), 1e-6);
        }

        public override void Calculate(object args = null)
        {
            int n = Stages.Count;
            Setup(ms => n / 2);
            if (!Specs.ContainsKey("C") || !Specs.ContainsKey("R")) throw new UnitOperationCalculationException("The condenser and reboiler specifications are missing.");
            tstart = StartTemperatures();
            var sc = Specs["C"]; var sr = Specs["R"];
            double ftot = Fs.Sum() - Us.Sum() - Ws.Sum();
            if (ftot <= 0) throw new UnitOperationCalculationException("The side draws take the whole feed.");
            double R = sc.SType == ColumnSpec.SpecType.Stream_Ratio ? sc.SpecValue : 1.5;
            double D = 0.5 * ftot;
            if (sc.SType == ColumnSpec.SpecType.Product_Molar_Flow_Rate) D = UnitsConverter.ConvertToSI(sc.SpecUnit ?? "", sc.SpecValue);
            if (sr.SType == ColumnSpec.SpecType.Product_Molar_Flow_Rate) D = ftot - UnitsConverter.ConvertToSI(sr.SpecUnit ?? "", sr.SpecValue);
            if (R <= 0) R = 1.5;
            if (D <= 0 || D >= ftot) D = 0.5 * ftot;
            Func<double, double, double[]> res = (r, dd) =>
            {
                var s = Solve(r, dd);
                tstart = s.T.ToArray();
                return new[] { Residual(sc, s, true), Residual(sr, s, false) };
            };
            double tol = Math.Max(InternalLoopTolerance, 1e-8);
            var f = res(R, D);
            for (int it = 0; it < 50 && Math.Max(Math.Abs(f[0]), Math.Abs(f[1])) > tol; it++)
            {
                double hr = Math.Max(1e-4, 1e-4 * R), hd = Math.Max(1e-9, 1e-5 * D);
                var fr = res(R + hr, D);
                var fd = res(R, D + hd);
                double j11 = (fr[0] - f[0]) / hr, j12 = (fd[0] - f[0]) / hd, j21 = (fr[1] - f[1]) / hr, j22 = (fd[1] - f[1]) / hd;
                double det = j11 * j22 - j12 * j21;
                if (Math.Abs(det) < 1e-300) throw new UnitOperationCalculationException("The specifications do not determine the column.");
                double dr = -(j22 * f[0] - j12 * f[1]) / det, dd = -(-j21 * f[0] + j11 * f[1]) / det;
                double lam = 1;
                while (R + lam * dr <= 0 || D + lam * dd <= 0 || D + lam * dd >= ftot) lam /= 2;
                R += lam * dr; D += lam * dd;
                f = res(R, D);
                if (it == 49) throw new UnitOperationCalculationException("The condenser and reboiler specifications could not be met.");
            }
            var sol = Solve(R, D);
            Store(sol.T, sol.L, sol.V, sol.x, sol.y);
            CondenserDuty = sol.Qc; ReboilerDuty = sol.Qr; RefluxRatio = R; DistillateFlow = D; BottomsFlow = sol.B;
            foreach (var si in MaterialStreams.Values)
            {
                int j;
                switch (si.StreamBehavior)
                {
                    case StreamInformation.Behavior.Distillate:
                        Product(si, D, sol.x[0], sol.T[0], Pst[0]);
                        break;
                    case StreamInformation.Behavior.BottomsLiquid:
                        Product(si, sol.B, sol.x[n - 1], sol.T[n - 1], Pst[n - 1]);
                        break;
                    case StreamInformation.Behavior.Sidedraw:
                        j = StageIndex(si, n / 2);
                        bool vap = si.StreamPhase == StreamInformation.Phase.V;
                        Product(si, si.FlowRate.Value, vap ? sol.y[j] : sol.x[j], sol.T[j], Pst[j]);
                        break;
                }
            }
            var fs = GetFlowsheet();
            foreach (var si in EnergyStreams.Values)
            {
                if (fs == null || !fs.SimulationObjects.ContainsKey(si.StreamID)) continue;
                if (fs.SimulationObjects[si.StreamID] is EnergyStream es)
                {
                    es.EnergyFlow = si.StreamBehavior == StreamInformation.Behavior.Distillate ? sol.Qc : sol.Qr;
                    es.Calculated = true;
                }
            }
            Calculated = true;
        }
    }

    public class AbsorptionColumn : Column
    {
        public enum OpMode { GasLiquid, LiquidLiquid }

        public AbsorptionColumn() : this("", "") { }

        public AbsorptionColumn(string name, string description) : base(name, description)
        {
            CreateStages(10, false);
        }

        public OpMode OperationMode { get; set; } = OpMode.GasLiquid;

        /// <summary>Largest temperature change of a stage between two sweeps, K.</summary>
        public double MaximumTemperatureStep { get; set; } = 10;

        public double TopProductFlow { get; set; }
        public double BottomsProductFlow { get; set; }

        protected override void DefineProperties(List<Prop> l)
        {
            l.Add(P("PROP_DC_0", u => u.pressure, () => Stages.Count > 0 ? Stages[0].P : 0, v => { if (Stages.Count > 0) Stages[0].P = v; }));
            l.Add(P("PROP_DC_1", u => u.pressure, () => Stages.Count > 0 ? Stages[Stages.Count - 1].P : 0, v => { if (Stages.Count > 0) Stages[Stages.Count - 1].P = v; }));
            l.Add(P("PROP_DC_6", u => u.molarflow, () => TopProductFlow));
            l.Add(P("PROP_DC_7", u => u.molarflow, () => BottomsProductFlow));
        }

        public override void Calculate(object args = null)
        {
            if (OperationMode == OpMode.LiquidLiquid)
                throw new UnitOperationCalculationException("Liquid-liquid extraction needs two liquid phases, which this engine's ideal model does not form.");
            int n = Stages.Count;
            Setup(ms => Str.VF(ms) > 0.5 ? n - 1 : 0);
            int nc = names.Count;
            var T = StartTemperatures();
            var l = Enumerable.Range(0, n).Select(_ => new double[nc]).ToArray();   // liquid leaving each stage (component flows)
            var v = Enumerable.Range(0, n).Select(_ => new double[nc]).ToArray();   // vapour leaving each stage
            var hl = new double[n]; var hv = new double[n];                          // enthalpy flows, W
            var x = new double[n][]; var y = new double[n][];
            double ftot = Fs.Sum();
            for (int it = 1; it <= 20 * MaxIterations; it++)
            {
                IterationsTaken = it;
                double dT = 0, dF = 0;
                bool down = it % 2 == 1;
                for (int k = 0; k < n; k++)
                {
                    int j = down ? k : n - 1 - k;
                    var m = fz[j].ToArray();
                    double e = Es[j];
                    if (j > 0) { for (int i = 0; i < nc; i++) m[i] += l[j - 1][i]; e += hl[j - 1]; }
                    // a stage efficiency below 1 lets that share of the vapour from below bypass the stage
                    double eff = Math.Max(0, Math.Min(1, Stages[j].Efficiency));
                    if (j < n - 1) { for (int i = 0; i < nc; i++) m[i] += eff * v[j + 1][i]; e += eff * hv[j + 1]; }
                    double tot = m.Sum();
                    if (tot <= 0) continue;
                    var z = m.Select(a => a / tot).ToArray();
                    double mw = PropertyPackage.MixMW(comps, z);
                    var r = PP.FlashPH(comps, z, Pst[j], e / tot / mw);
                    double t = Math.Max(T[j] - MaximumTemperatureStep, Math.Min(T[j] + MaximumTemperatureStep, r.T));
                    if (t != r.T) r = PP.FlashPT(comps, z, t, Pst[j]);
                    dT = Math.Max(dT, Math.Abs(r.T - T[j]));
                    T[j] = r.T;
                    double vt = tot * r.VaporFraction, lt = tot - vt;
                    double vo = Math.Max(0, vt - Ws[j]) / Math.Max(vt, 1e-300), lo = Math.Max(0, lt - Us[j]) / Math.Max(lt, 1e-300);
                    x[j] = r.x; y[j] = r.y;
                    for (int i = 0; i < nc; i++)
                    {
                        double nl = lt * r.x[i] * lo, nv = vt * r.y[i] * vo + (j < n - 1 ? (1 - eff) * v[j + 1][i] : 0);
                        dF = Math.Max(dF, Math.Abs(nl - l[j][i]) + Math.Abs(nv - v[j][i]));
                        l[j][i] = nl; v[j][i] = nv;
                    }
                    double bypass = j < n - 1 ? (1 - eff) : 0;
                    hl[j] = l[j].Sum() * H(r.x, r.T, false);
                    hv[j] = vt * vo * H(r.y, r.T, true) + (bypass > 0 ? bypass * hv[j + 1] : 0);
                }
                if (it > 2 && dT < ExternalLoopTolerance && dF < InternalLoopTolerance * ftot) break;
                if (it == 20 * MaxIterations) throw new GeneralDivergenceException("The column profiles did not converge.");
            }
            for (int j = 0; j < n; j++) { x[j] = x[j] ?? Norm(Enumerable.Range(0, nc).Select(i => fz.Sum(f => f[i])).ToArray()); y[j] = y[j] ?? x[j]; }
            Store(T, l.Select(a => a.Sum()).ToArray(), v.Select(a => a.Sum()).ToArray(), x, y);
            TopProductFlow = v[0].Sum();
            BottomsProductFlow = l[n - 1].Sum();
            foreach (var si in MaterialStreams.Values)
            {
                switch (si.StreamBehavior)
                {
                    case StreamInformation.Behavior.Distillate:
                        Product(si, TopProductFlow, Norm(v[0]), T[0], Pst[0]);
                        break;
                    case StreamInformation.Behavior.BottomsLiquid:
                        Product(si, BottomsProductFlow, Norm(l[n - 1]), T[n - 1], Pst[n - 1]);
                        break;
                    case StreamInformation.Behavior.Sidedraw:
                        int j = StageIndex(si, n / 2);
                        bool vap = si.StreamPhase == StreamInformation.Phase.V;
                        Product(si, si.FlowRate.Value, vap ? y[j] : x[j], T[j], Pst[j]);
                        break;
                }
            }
            Calculated = true;
        }
    }
}
