// Engine stand-in: reactors. Conversion (sequential conversions by rank), equilibrium (ideal
// activities, K from the formation Gibbs energies unless given), Gibbs (element potentials, ideal
// gas), CSTR and PFR (power-law kinetics on molar concentrations). The energy balance adds the
// formation enthalpies (the streams carry sensible enthalpy only).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using PortableDTL.DTL.SimulationObjects.Streams;
using PortableDTL.UnitOperations;
using PortableInterfaces.Enums;
using PortableSharedClasses.BaseClasses;
using PortableSharedClasses.Exceptions;
using PortableSharedClasses.SystemsOfUnits;

namespace PortableDTL.Reactors
{
    /// <summary>
    /// Each reactor reads inlet 0, works on a dictionary of compound molar flows, and passes the
    /// outlet amounts to Finish, which gets temperature and duty from OutletState and writes the
    /// connected outlets. Conversion applies each ranked reaction once, in sequence. Equilibrium
    /// sweeps the reactions repeatedly, solving each for its extent within the limits from Bounds.
    /// Gibbs takes Newton steps on element potentials. CSTR solves the extents by a damped Newton
    /// method with a numerical Jacobian. PFR integrates over Volume by fourth-order Runge-Kutta. In
    /// adiabatic mode, Equilibrium and Gibbs solve again at OutletState's temperature until it
    /// settles.
    /// </summary>
    public enum OperationMode { Isothermic, Adiabatic, OutletTemperature }

    public abstract class Reactor : UnitOpBase
    {
        protected const double Rgas = 8.31446261815324, Tref = 298.15, Pref = 101325.0;

        protected Reactor() { }

        protected Reactor(string name, string description) : base(name, description) { }

        public string ReactionSetID { get; set; } = "";
        public string ReactionSetName { get; set; } = "";
        public OperationMode ReactorOperationMode { get; set; } = OperationMode.Isothermic;

        protected override string ModeDescription { get { return "Isothermic: the outlet leaves at the inlet temperature. Adiabatic: no heat is exchanged and the outlet temperature is calculated. Outlet temperature: the outlet leaves at the given temperature. The heat added goes to the energy stream."; } }
        public double OutletTemperature { get; set; } = 298.15;
        /// <summary>Pressure drop, Pa.</summary>
        public double? DeltaP { get; set; } = 0.0;
        /// <summary>Heat added, W.</summary>
        public double DeltaQ { get; set; }
        public double DeltaT { get; set; }

        protected override void DefineProperties(List<Prop> l)
        {
            l.Add(P("PROP_RF_0", u => u.deltaP, () => DeltaP.GetValueOrDefault(), v => DeltaP = v));
            l.Add(P("PROP_RF_1", u => u.temperature, () => OutletTemperature, v => OutletTemperature = v));
            l.Add(P("PROP_RF_2", u => u.heatflow, () => DeltaQ));
            l.Add(P("PROP_RF_3", u => u.deltaT, () => DeltaT));
        }

        /// <summary>Active reactions of the given types in this reactor's set, by rank.</summary>
        protected List<Reaction> Reactions(params ReactionType[] types)
        {
            var fs = GetFlowsheet();
            if (fs == null) return new List<Reaction>();
            var id = ReactionSetID == "" ? "DefaultSet" : ReactionSetID;
            if (!fs.ReactionSets.ContainsKey(id)) throw new UnitOperationCalculationException("The reaction set is not defined.");
            return fs.ReactionSets[id].Reactions.Values.Where(rb => rb.IsActive && fs.Reactions.ContainsKey(rb.ReactionID))
                .OrderBy(rb => rb.Rank).Select(rb => fs.Reactions[rb.ReactionID] as Reaction)
                .Where(r => r != null && types.Contains(r.ReactionType)).ToList();
        }

        protected static ConstantProperties Const(MaterialStream s, string comp)
        {
            return s.Phases[0].Compounds.TryGetValue(comp, out var c) ? c.ConstantProperties as ConstantProperties : null;
        }

        /// <summary>Formation enthalpy, J/mol.</summary>
        protected static double Hf(ConstantProperties c) { return c == null ? 0 : c.IG_Enthalpy_of_Formation_25C * c.Molar_Weight; }

        /// <summary>Standard Gibbs energy of formation over RT at T (constant formation enthalpy), ideal gas at 1 atm.</summary>
        protected static double G0RT(ConstantProperties c, double t)
        {
            if (c == null) return 0;
            double gf = c.IG_Gibbs_Energy_of_Formation_25C * c.Molar_Weight, hf = Hf(c);
            return gf / (Rgas * Tref) + hf / Rgas * (1.0 / t - 1.0 / Tref);
        }

        /// <summary>Value of a number or an expression of T (K).</summary>
        protected static double Eval(string expr, double t)
        {
            if (double.TryParse(expr, NumberStyles.Float, CultureInfo.InvariantCulture, out var v)) return v;
            return Regex.Replace(expr ?? "0", @"\bT\b", "(" + t.ToString("R", CultureInfo.InvariantCulture) + ")").ParseExpressionToDouble();
        }

        /// <summary>Temperature the reactions are evaluated at, before any energy balance.</summary>
        protected double StartT(MaterialStream inl)
        {
            return ReactorOperationMode == OperationMode.OutletTemperature ? OutletTemperature : Str.T(inl);
        }

        protected double Pout(MaterialStream inl)
        {
            var p = Str.P(inl) - DeltaP.GetValueOrDefault();
            if (p <= 0) throw new UnitOperationCalculationException("The outlet pressure is not positive.");
            return p;
        }

        /// <summary>A detached stream at the outlet composition and state for the mode (adiabatic: energy balance with the formation enthalpies).</summary>
        protected MaterialStream OutletState(MaterialStream inl, Dictionary<string, double> nout)
        {
            var n0 = Str.Moles(inl);
            double dhf = nout.Sum(kv => (kv.Value - (n0.TryGetValue(kv.Key, out var v) ? v : 0)) * Hf(Const(inl, kv.Key)));
            var mix = Scratch(inl);
            Str.SetMoles(mix, nout);
            double p2 = Pout(inl), w = Str.W(mix);
            switch (ReactorOperationMode)
            {
                case OperationMode.Adiabatic:
                    if (w > 0) FlashPH(mix, p2, (Str.W(inl) * Str.H(inl) - dhf) / w); else FlashPT(mix, Str.T(inl), p2);
                    break;
                case OperationMode.OutletTemperature:
                    FlashPT(mix, OutletTemperature, p2);
                    break;
                default:
                    FlashPT(mix, Str.T(inl), p2);
                    break;
            }
            DeltaQ = Str.W(mix) * Str.H(mix) + dhf - Str.W(inl) * Str.H(inl);
            return mix;
        }

        /// <summary>Writes the outlet(s): vapour to outlet 1 and liquid to outlet 2 when both exist, else everything to the connected one.</summary>
        protected void Finish(MaterialStream inl, Dictionary<string, double> nout)
        {
            var mix = OutletState(inl, nout);
            double t = Str.T(mix), p = Str.P(mix);
            var o0 = GetOutletMaterialStream(0);
            var o1 = GetOutletMaterialStream(1);
            if (o0 == null && o1 == null) throw new UnitOperationCalculationException("No outlet stream is connected.");
            if (o0 != null && o1 != null)
            {
                var vap = Str.PhaseMoles(mix, Str.Vapor);
                var liq = Str.Sum(new[] { Str.PhaseMoles(mix, Str.Liquid), Str.PhaseMoles(mix, Str.Solid) });
                Str.SetMoles(o0, vap.Values.Sum() > 0 ? vap : nout.ToDictionary(k => k.Key, k => 0.0));
                FlashPT(o0, t, p);
                Str.SetMoles(o1, liq.Values.Sum() > 0 ? liq : nout.ToDictionary(k => k.Key, k => 0.0));
                FlashPT(o1, t, p);
            }
            else
            {
                var o = o0 ?? o1;
                Str.SetMoles(o, nout);
                FlashPT(o, t, p);
            }
            OutletTemperature = t;
            DeltaT = t - Str.T(inl);
            SetEnergy(DeltaQ);
            Calculated = true;
        }

        protected static Dictionary<string, double> Apply(Dictionary<string, double> n, Reaction r, double extent)
        {
            var m = new Dictionary<string, double>(n);
            foreach (var c in r.Components.Values)
                if (m.ContainsKey(c.CompName)) m[c.CompName] = Math.Max(0, m[c.CompName] + c.StoichCoeff * extent);
            return m;
        }

        /// <summary>Largest forward and reverse extents keeping every amount non-negative.</summary>
        protected static void Bounds(Dictionary<string, double> n, Reaction r, out double lo, out double hi)
        {
            lo = double.NegativeInfinity; hi = double.PositiveInfinity;
            foreach (var c in r.Components.Values)
            {
                if (!n.ContainsKey(c.CompName) || c.StoichCoeff == 0) continue;
                double lim = n[c.CompName] / Math.Abs(c.StoichCoeff);
                if (c.StoichCoeff < 0) hi = Math.Min(hi, lim); else lo = Math.Max(lo, -lim);
            }
            if (double.IsInfinity(hi)) hi = 0;
            if (double.IsInfinity(lo)) lo = 0;
        }

        protected static double BaseCoeff(Reaction r)
        {
            if (r.BaseReactant != null && r.Components.TryGetValue(r.BaseReactant, out var b) && b.StoichCoeff != 0) return Math.Abs(b.StoichCoeff);
            var first = r.Components.Values.FirstOrDefault(c => c.StoichCoeff < 0);
            return first != null ? Math.Abs(first.StoichCoeff) : 1.0;
        }
    }

    public class Reactor_Conversion : Reactor
    {
        public Reactor_Conversion() { }

        public Reactor_Conversion(string name, string description) : base(name, description) { }

        /// <summary>Conversion achieved per reaction ID, %.</summary>
        public Dictionary<string, double> Conversions { get; set; } = new Dictionary<string, double>();

        public override void Calculate(object args = null)
        {
            var inl = Inlet(0);
            var n = Str.Moles(inl);
            double t = StartT(inl);
            Conversions.Clear();
            foreach (var r in Reactions(ReactionType.Conversion))
            {
                if (!r.Components.ContainsKey(r.BaseReactant) || !n.ContainsKey(r.BaseReactant)) throw new UnitOperationCalculationException("Reaction " + r.Name + " has no valid base reactant.");
                double x = Math.Max(0, Math.Min(100, Eval(r.Expression, t))) / 100.0;
                double ext = x * n[r.BaseReactant] / Math.Abs(r.Components[r.BaseReactant].StoichCoeff);
                Bounds(n, r, out var lo, out var hi);
                ext = Math.Min(ext, hi);
                Conversions[r.ID] = x * 100.0;
                n = Apply(n, r, ext);
            }
            Finish(inl, n);
        }
    }

    public class Reactor_Equilibrium : Reactor
    {
        public Reactor_Equilibrium() { }

        public Reactor_Equilibrium(string name, string description) : base(name, description) { }

        public bool UsePreviousReactionExtents { get; set; }
        public int InternalLoopMaximumIterations { get; set; } = 100;
        public int ExternalLoopMaximumIterations { get; set; } = 50;
        public double InternalLoopTolerance { get; set; } = 1e-7;
        public double ExternalLoopTolerance { get; set; } = 1e-3;
        /// <summary>Extent of each reaction (mol/s of base reactant), by reaction ID.</summary>
        public Dictionary<string, double> ReactionExtents { get; set; } = new Dictionary<string, double>();

        private double LnK(Reaction r, MaterialStream s, double t)
        {
            if (r.ConstantKeqValue > 0) return Math.Log(r.ConstantKeqValue);
            double g = 0;
            foreach (var c in r.Components.Values) g += c.StoichCoeff * G0RT(Const(s, c.CompName), t);
            return -g;
        }

        /// <summary>ln of the reaction quotient: vapour-phase reactions (and the fugacity or partial pressure bases) on y P / 1 atm, others on mole fractions.</summary>
        private static double LnQ(Reaction r, Dictionary<string, double> n, double p)
        {
            double nt = n.Values.Sum(), q = 0;
            bool pres = r.ReactionPhase == PhaseName.Vapor || r.ReactionBasis == ReactionBasis.Fugacity || r.ReactionBasis == ReactionBasis.PartialPressure;
            foreach (var c in r.Components.Values)
            {
                double x = Math.Max(n.TryGetValue(c.CompName, out var v) ? v : 0, 1e-300) / nt;
                q += c.StoichCoeff * Math.Log(pres ? x * p / Pref : x);
            }
            return q;
        }

        private Dictionary<string, double> Solve(MaterialStream inl, List<Reaction> rs, Dictionary<string, double> n0, double t, double p)
        {
            var ext = rs.ToDictionary(r => r.ID, r => UsePreviousReactionExtents && ReactionExtents.TryGetValue(r.ID, out var e) ? e : 0.0);
            var n = n0;
            foreach (var r in rs) n = Apply(n, r, ext[r.ID]);
            for (int it = 0; it < InternalLoopMaximumIterations; it++)
            {
                double change = 0;
                foreach (var r in rs)
                {
                    double lnk = LnK(r, inl, t);
                    Bounds(n, r, out var lo, out var hi);
                    if (hi - lo <= 0) continue;
                    var cur = n;
                    Func<double, double> f = d => LnQ(r, Apply(cur, r, d), p) - lnk;
                    double a = lo + (hi - lo) * 1e-12, b = hi - (hi - lo) * 1e-12;
                    double d0 = f(a) >= 0 ? a : f(b) <= 0 ? b : Bisect(f, a, b, 1e-12);
                    n = Apply(n, r, d0);
                    ext[r.ID] += d0;
                    change = Math.Max(change, Math.Abs(d0) / Math.Max(n.Values.Sum(), 1e-300));
                }
                if (change < InternalLoopTolerance) break;
            }
            ReactionExtents = ext;
            return n;
        }

        public override void Calculate(object args = null)
        {
            var inl = Inlet(0);
            var rs = Reactions(ReactionType.Equilibrium);
            var n0 = Str.Moles(inl);
            double p = Pout(inl), t = StartT(inl);
            var n = Solve(inl, rs, n0, t, p);
            if (ReactorOperationMode == OperationMode.Adiabatic)
            {
                for (int it = 0; it < ExternalLoopMaximumIterations; it++)
                {
                    double tn = Str.T(OutletState(inl, n));
                    bool done = Math.Abs(tn - t) < ExternalLoopTolerance;
                    t = tn;
                    n = Solve(inl, rs, n0, t, p);
                    if (done) break;
                    if (it == ExternalLoopMaximumIterations - 1) throw new GeneralDivergenceException("The adiabatic temperature did not converge.");
                }
            }
            Finish(inl, n);
        }
    }

    public class Reactor_Gibbs : Reactor
    {
        public Reactor_Gibbs() { }

        public Reactor_Gibbs(string name, string description) : base(name, description) { }

        public string[] Elements { get; set; } = new string[0];
        /// <summary>Compounds that react (the others pass through).</summary>
        public List<string> ComponentIDs { get; set; } = new List<string>();
        /// <summary>Atoms of element e in compound c: [e, c], c in ComponentIDs order.</summary>
        public double[,] ElementMatrix { get; set; } = new double[0, 0];
        /// <summary>Estimates of the outlet amounts, mol/s, in ComponentIDs order.</summary>
        public List<double> InitialEstimates { get; set; } = new List<double>();
        public bool InitializeFromPreviousSolution { get; set; }
        public int MaximumInternalIterations { get; set; } = 100;
        public double InternalTolerance { get; set; } = 1e-8;

        private static Dictionary<string, double> ParseFormula(ConstantProperties c)
        {
            if (c.Elements != null && c.Elements.Count > 0) return c.Elements;
            var d = new Dictionary<string, double>();
            foreach (Match m in Regex.Matches(c.Formula ?? "", @"([A-Z][a-z]?)(\d*\.?\d*)"))
            {
                double k = m.Groups[2].Value == "" ? 1 : double.Parse(m.Groups[2].Value, CultureInfo.InvariantCulture);
                d[m.Groups[1].Value] = (d.TryGetValue(m.Groups[1].Value, out var v) ? v : 0) + k;
            }
            return d;
        }

        /// <summary>Element list and matrix from the compound formulas when they do not match ComponentIDs.</summary>
        private void CheckMatrix(MaterialStream inl)
        {
            if (Elements.Length > 0 && ElementMatrix.GetLength(0) == Elements.Length && ElementMatrix.GetLength(1) == ComponentIDs.Count) return;
            var f = ComponentIDs.Select(c => ParseFormula(Const(inl, c) ?? new ConstantProperties())).ToList();
            Elements = f.SelectMany(d => d.Keys).Distinct().ToArray();
            ElementMatrix = new double[Elements.Length, ComponentIDs.Count];
            for (int e = 0; e < Elements.Length; e++)
                for (int c = 0; c < ComponentIDs.Count; c++) ElementMatrix[e, c] = f[c].TryGetValue(Elements[e], out var v) ? v : 0;
        }

        /// <summary>Element-potential minimisation of the ideal-gas Gibbs energy at T, P.</summary>
        private double[] Minimize(MaterialStream inl, double[] n0, double t, double p)
        {
            int m = ComponentIDs.Count;
            var rows = new List<int>();
            var b = new List<double>();
            for (int e = 0; e < Elements.Length; e++)
            {
                double be = 0;
                for (int c = 0; c < m; c++) be += ElementMatrix[e, c] * n0[c];
                if (be > 0) { rows.Add(e); b.Add(be); }
            }
            int k = rows.Count;
            var use = Enumerable.Range(0, m).Where(c => Enumerable.Range(0, Elements.Length).All(e => ElementMatrix[e, c] == 0 || rows.Contains(e))).ToArray();
            var a = new double[k, m];
            for (int i = 0; i < k; i++) for (int c = 0; c < m; c++) a[i, c] = ElementMatrix[rows[i], c];
            var g = Enumerable.Range(0, m).Select(c => G0RT(Const(inl, ComponentIDs[c]), t) + Math.Log(p / Pref)).ToArray();
            double nt0 = n0.Sum();
            var start = InitialEstimates.Count == m && InitialEstimates.Sum() > 0 ? InitialEstimates.ToArray() : n0;
            // starting potentials by least squares of ln(n/nt) + g = A^T lambda
            var u = new double[k + 1];
            {
                var ata = new double[k, k]; var atc = new double[k];
                foreach (var c in use)
                {
                    double rhs = Math.Log(Math.Max(start[c], 1e-6 * nt0) / nt0) + g[c];
                    for (int i = 0; i < k; i++) { atc[i] += a[i, c] * rhs; for (int j = 0; j < k; j++) ata[i, j] += a[i, c] * a[j, c]; }
                }
                for (int i = 0; i < k; i++) ata[i, i] += 1e-9;
                var lam = LinSolve(ata, atc);
                for (int i = 0; i < k; i++) u[i] = lam[i];
                u[k] = Math.Log(nt0);
            }
            var n = new double[m];
            Action calc = () =>
            {
                Array.Clear(n, 0, m);
                foreach (var c in use)
                {
                    double s = -g[c] + u[k];
                    for (int i = 0; i < k; i++) s += a[i, c] * u[i];
                    n[c] = Math.Exp(Math.Max(-700, Math.Min(700, s)));
                }
            };
            for (int it = 0; it <= MaximumInternalIterations; it++)
            {
                calc();
                var r = new double[k + 1];
                for (int i = 0; i < k; i++) { r[i] = -b[i]; foreach (var c in use) r[i] += a[i, c] * n[c]; }
                r[k] = n.Sum() - Math.Exp(u[k]);
                if (r.Max(Math.Abs) <= InternalTolerance * nt0) return n;
                if (it == MaximumInternalIterations) break;
                var jac = new double[k + 1, k + 1];
                foreach (var c in use)
                {
                    for (int i = 0; i < k; i++)
                    {
                        for (int j = 0; j < k; j++) jac[i, j] += a[i, c] * a[j, c] * n[c];
                        jac[i, k] += a[i, c] * n[c];
                        jac[k, i] += a[i, c] * n[c];
                    }
                    jac[k, k] += n[c];
                }
                jac[k, k] -= Math.Exp(u[k]);
                var du = LinSolve(jac, r.Select(v => -v).ToArray());
                double mx = du.Max(Math.Abs), lam = mx > 2 ? 2 / mx : 1;
                for (int i = 0; i <= k; i++) u[i] += lam * du[i];
            }
            throw new GeneralDivergenceException("The Gibbs energy minimisation did not converge.");
        }

        private static double[] LinSolve(double[,] a0, double[] b0)
        {
            int n = b0.Length;
            var a = (double[,])a0.Clone(); var b = b0.ToArray();
            for (int c = 0; c < n; c++)
            {
                int p = c;
                for (int r = c + 1; r < n; r++) if (Math.Abs(a[r, c]) > Math.Abs(a[p, c])) p = r;
                if (Math.Abs(a[p, c]) < 1e-300) throw new UnitOperationCalculationException("Singular element matrix.");
                if (p != c) { for (int j = 0; j < n; j++) { var t = a[c, j]; a[c, j] = a[p, j]; a[p, j] = t; } var tb = b[c]; b[c] = b[p]; b[p] = tb; }
                for (int r = c + 1; r < n; r++)
                {
                    double f = a[r, c] / a[c, c];
                    for (int j = c; j < n; j++) a[r, j] -= f * a[c, j];
                    b[r] -= f * b[c];
                }
            }
            var x = new double[n];
            for (int r = n - 1; r >= 0; r--)
            {
                double s = b[r];
                for (int j = r + 1; j < n; j++) s -= a[r, j] * x[j];
                x[r] = s / a[r, r];
            }
            return x;
        }

        public override void Calculate(object args = null)
        {
            var inl = Inlet(0);
            var n0 = Str.Moles(inl);
            if (ComponentIDs.Count == 0) ComponentIDs = n0.Keys.ToList();
            ComponentIDs = ComponentIDs.Where(n0.ContainsKey).ToList();
            CheckMatrix(inl);
            var x0 = ComponentIDs.Select(c => n0[c]).ToArray();
            double p = Pout(inl), t = StartT(inl);
            Func<double, Dictionary<string, double>> at = tt =>
            {
                var sol = Minimize(inl, x0, tt, p);
                var d = new Dictionary<string, double>(n0);
                for (int c = 0; c < ComponentIDs.Count; c++) d[ComponentIDs[c]] = sol[c];
                if (InitializeFromPreviousSolution) InitialEstimates = sol.ToList();
                return d;
            };
            var n = at(t);
            if (ReactorOperationMode == OperationMode.Adiabatic)
            {
                for (int it = 0; it < 50; it++)
                {
                    double tn = Str.T(OutletState(inl, n));
                    bool done = Math.Abs(tn - t) < 1e-3;
                    t = tn;
                    n = at(t);
                    if (done) break;
                    if (it == 49) throw new GeneralDivergenceException("The adiabatic temperature did not converge.");
                }
            }
            Finish(inl, n);
        }
    }

    /// <summary>Shared kinetics of the CSTR and PFR: rates per base reactant, mol/[m3.s] (per kg catalyst for catalytic reactions).</summary>
    public abstract class KineticReactor : Reactor
    {
        protected KineticReactor() { }

        protected KineticReactor(string name, string description) : base(name, description) { }

        public double Volume { get; set; } = 1.0;

        /// <summary>Volume over the volumetric flow at the inlet, s.</summary>
        public double ResidenceTime { get; set; }

        protected override void DefineProperties(List<Prop> l)
        {
            base.DefineProperties(l);
            l.Add(P(this is Reactor_CSTR ? "PROP_CR_0" : "PROP_PF_0", u => u.volume, () => Volume, v => Volume = v));
        }

        /// <summary>Rate of a reaction (base reactant consumed, SI) at compound flows n (mol/s), T and volumetric flow q (m3/s);
        /// the rate law takes the concentrations in the reaction's ConcUnit (molar or mass concentration, or partial pressure) and gives VelUnit.</summary>
        protected static double Rate(Reaction r, Dictionary<string, double> n, double t, double q, MaterialStream s)
        {
            double kf = r.A_Forward * Math.Exp(-r.E_Forward / (Rgas * t)), kr = r.A_Reverse * Math.Exp(-r.E_Reverse / (Rgas * t));
            double fwd = kf, rev = kr;
            bool pres = UnitsConverter.UnitSets[UnitOfMeasure.pressure].Contains(r.ConcUnit), mass = UnitsConverter.UnitSets[UnitOfMeasure.mass_concentration].Contains(r.ConcUnit);
            foreach (var c in r.Components.Values)
            {
                double conc = Math.Max(0, n.TryGetValue(c.CompName, out var v) ? v : 0) / q;
                conc = UnitsConverter.ConvertFromSI(r.ConcUnit, pres ? conc * Rgas * t : mass ? conc * (Const(s, c.CompName)?.Molar_Weight ?? 0) / 1000 : conc);
                if (c.StoichCoeff < 0 && c.DirectOrder != 0) fwd *= Math.Pow(conc, c.DirectOrder);
                if (c.StoichCoeff > 0 && c.ReverseOrder != 0) rev *= Math.Pow(conc, c.ReverseOrder);
            }
            return UnitsConverter.ConvertToSI(r.VelUnit, fwd - (r.A_Reverse != 0 ? rev : 0));
        }

        /// <summary>Volumetric flow (m3/s) and temperature of a composition at the reactor conditions.</summary>
        protected void State(MaterialStream inl, Dictionary<string, double> n, MaterialStream work, out double t, out double q)
        {
            var nin = Str.Moles(inl);
            Str.SetMoles(work, n);
            double p = Pout(inl);
            if (ReactorOperationMode == OperationMode.Adiabatic)
            {
                double dhf = n.Sum(kv => (kv.Value - (nin.TryGetValue(kv.Key, out var v) ? v : 0)) * Hf(Const(inl, kv.Key)));
                FlashPH(work, p, (Str.W(inl) * Str.H(inl) - dhf) / Math.Max(Str.W(work), 1e-300));
            }
            else FlashPT(work, StartT(inl), p);
            t = Str.T(work);
            q = Str.Vdot(work);
            if (q <= 0) throw new UnitOperationCalculationException("No volumetric flow at the reactor conditions.");
        }
    }

    public class Reactor_CSTR : KineticReactor
    {
        public Reactor_CSTR() { }

        public Reactor_CSTR(string name, string description) : base(name, description) { }

        /// <summary>Catalyst mass, kg (for catalytic reactions).</summary>
        public double CatalystAmount { get; set; }

        public override void Calculate(object args = null)
        {
            var inl = Inlet(0);
            var rs = Reactions(ReactionType.Kinetic, ReactionType.HeterogeneousCatalytic);
            var n0 = Str.Moles(inl);
            var work = Scratch(inl);
            ResidenceTime = Volume / Math.Max(Str.Vdot(inl), 1e-300);
            var ext = new double[rs.Count];
            Func<double[], Dictionary<string, double>> comp = e =>
            {
                var d = new Dictionary<string, double>(n0);
                for (int i = 0; i < rs.Count; i++)
                    foreach (var c in rs[i].Components.Values)
                        if (d.ContainsKey(c.CompName)) d[c.CompName] += c.StoichCoeff / BaseCoeff(rs[i]) * e[i];
                return d;
            };
            Func<double[], double[]> res = e =>
            {
                var d = comp(e);
                if (d.Values.Any(v => v < -1e-12)) return null;
                State(inl, d.ToDictionary(k => k.Key, k => Math.Max(0, k.Value)), work, out var t, out var q);
                return rs.Select((r, i) => e[i] - Rate(r, d, t, q, inl) * (r.ReactionType == ReactionType.HeterogeneousCatalytic ? CatalystAmount : Volume)).ToArray();
            };
            double scale = Math.Max(n0.Values.Sum(), 1e-12);
            var f = res(ext);
            for (int it = 0; it < 100 && rs.Count > 0 && f.Max(Math.Abs) > 1e-9 * scale; it++)
            {
                int m = rs.Count;
                var jac = new double[m, m];
                for (int j = 0; j < m; j++)
                {
                    var e2 = ext.ToArray();
                    double h = 1e-7 * scale;
                    e2[j] += h;
                    var f2 = res(e2);
                    if (f2 == null) { e2[j] -= 2 * h; f2 = res(e2); h = -h; }
                    // neither step is possible: the reaction's reactants and products are absent, so its rate stays zero
                    for (int i = 0; i < m; i++) jac[i, j] = f2 == null ? (i == j ? 1 : 0) : (f2[i] - f[i]) / h;
                }
                var step = Gauss(jac, f.Select(v => -v).ToArray());
                double lam = 1;
                double[] fn = null;
                for (int k = 0; k < 30; k++)
                {
                    var en = ext.Select((v, i) => v + lam * step[i]).ToArray();
                    fn = res(en);
                    if (fn != null && fn.Max(Math.Abs) < f.Max(Math.Abs) * (1 - 1e-4 * lam)) { ext = en; break; }
                    lam /= 2;
                    fn = null;
                }
                if (fn == null) throw new GeneralDivergenceException("The reactor balances did not converge.");
                f = fn;
            }
            Finish(inl, comp(ext).ToDictionary(k => k.Key, k => Math.Max(0, k.Value)));
        }

        private static double[] Gauss(double[,] a, double[] b)
        {
            int n = b.Length;
            var m = (double[,])a.Clone(); var x = b.ToArray();
            for (int c = 0; c < n; c++)
            {
                int p = c;
                for (int r = c + 1; r < n; r++) if (Math.Abs(m[r, c]) > Math.Abs(m[p, c])) p = r;
                if (Math.Abs(m[p, c]) < 1e-300) throw new UnitOperationCalculationException("Singular reactor Jacobian.");
                for (int j = 0; j < n; j++) { var t = m[c, j]; m[c, j] = m[p, j]; m[p, j] = t; }
                var tx = x[c]; x[c] = x[p]; x[p] = tx;
                for (int r = 0; r < n; r++)
                {
                    if (r == c) continue;
                    double f = m[r, c] / m[c, c];
                    for (int j = 0; j < n; j++) m[r, j] -= f * m[c, j];
                    x[r] -= f * x[c];
                }
            }
            for (int i = 0; i < n; i++) x[i] /= m[i, i];
            return x;
        }
    }

    public class Reactor_PFR : KineticReactor
    {
        public Reactor_PFR() { }

        public Reactor_PFR(string name, string description) : base(name, description) { }

        public double Length { get; set; } = 1.0;
        /// <summary>Catalyst mass per reactor volume, kg/m3.</summary>
        public double CatalystLoading { get; set; }
        public double CatalystParticleDiameter { get; set; }
        public double CatalystVoidFraction { get; set; } = 0.5;
        public int NumberOfSteps { get; set; } = 50;

        protected override void DefineProperties(List<Prop> l)
        {
            base.DefineProperties(l);
            l.Add(P("PROP_PF_1", u => u.distance, () => Length, v => Length = v));
            l.Add(P("PROP_PF_2", u => u.density, () => CatalystLoading, v => CatalystLoading = v));
            l.Add(P("PROP_PF_3", u => u.diameter, () => CatalystParticleDiameter, v => CatalystParticleDiameter = v));
            l.Add(P("PROP_PF_4", null, () => CatalystVoidFraction, v => CatalystVoidFraction = v));
            l.Add(P("PROP_PF_5", u => u.time, () => ResidenceTime));
        }

        public override void Calculate(object args = null)
        {
            var inl = Inlet(0);
            var rs = Reactions(ReactionType.Kinetic, ReactionType.HeterogeneousCatalytic);
            var n = Str.Moles(inl);
            var keys = n.Keys.ToList();
            var work = Scratch(inl);
            double q0 = Str.Vdot(inl);
            ResidenceTime = Volume / Math.Max(q0, 1e-300);
            // packed bed pressure drop (Ergun) with the inlet properties
            double eps = CatalystVoidFraction, dp = CatalystParticleDiameter;
            if (dp > 0 && eps > 0 && eps < 1 && Length > 0 && Volume > 0)
            {
                double us = q0 / (Volume / Length), rho = Str.Rho(inl), mu = Str.Mu(inl);
                DeltaP = Length * (150 * mu * Math.Pow(1 - eps, 2) * us / (Math.Pow(eps, 3) * dp * dp) + 1.75 * rho * (1 - eps) * us * us / (Math.Pow(eps, 3) * dp));
            }
            Func<double[], double[]> deriv = y =>
            {
                var d = keys.Select((k, i) => new KeyValuePair<string, double>(k, Math.Max(0, y[i]))).ToDictionary(kv => kv.Key, kv => kv.Value);
                State(inl, d, work, out var t, out var q);
                var dy = new double[keys.Count];
                foreach (var r in rs)
                {
                    double rate = Rate(r, d, t, q, inl) * (r.ReactionType == ReactionType.HeterogeneousCatalytic ? CatalystLoading : 1.0);
                    foreach (var c in r.Components.Values)
                    {
                        int i = keys.IndexOf(c.CompName);
                        if (i >= 0) dy[i] += c.StoichCoeff / BaseCoeff(r) * rate;
                    }
                }
                return dy;
            };
            var yv = keys.Select(k => n[k]).ToArray();
            int steps = Math.Max(1, NumberOfSteps);
            double h = Volume / steps;
            if (rs.Count > 0)
                for (int s = 0; s < steps; s++)
                {
                    var k1 = deriv(yv);
                    var k2 = deriv(yv.Select((v, i) => v + h / 2 * k1[i]).ToArray());
                    var k3 = deriv(yv.Select((v, i) => v + h / 2 * k2[i]).ToArray());
                    var k4 = deriv(yv.Select((v, i) => v + h * k3[i]).ToArray());
                    yv = yv.Select((v, i) => Math.Max(0, v + h / 6 * (k1[i] + 2 * k2[i] + 2 * k3[i] + k4[i]))).ToArray();
                }
            Finish(inl, keys.Select((k, i) => new KeyValuePair<string, double>(k, yv[i])).ToDictionary(kv => kv.Key, kv => kv.Value));
        }
    }
}
