// Engine stand-in: the thermodynamic property package. Every package the app offers uses this one
// ideal model: ideal gas + Raoult's law, Lee-Kesler vapour pressure from Tc/Pc/acentric factor,
// ideal-gas enthalpy/entropy from the Cp polynomial (reference: ideal gas at 298.15 K and
// 101325 Pa, no formation enthalpy), liquid = vapour - heat of vaporisation (Riedel at Tb,
// Watson), Rackett liquid density, simple viscosity/conductivity/surface-tension correlations;
// flashes PT, PH, PS, TVF, PVF.
// Units: T K, P Pa, molar enthalpy kJ/kmol, enthalpy kJ/kg, entropy kJ/[kg.K], density kg/m3.
using System;
using System.Collections.Generic;
using System.Linq;
using PortableDTL.DTL.SimulationObjects.Streams;
using PortableInterfaces;
using PortableInterfaces.Enums;
using PortableSharedClasses.BaseClasses;
using PortableSharedClasses.Exceptions;

namespace PortableDTL.DTL.SimulationObjects.PropertyPackages
{
    /// <summary>Result of a flash on a composition (arrays in the compound order given).</summary>
    public class FlashResult
    {
        public double T, P;
        /// <summary>Vapour mole fraction (0..1).</summary>
        public double VaporFraction;
        /// <summary>Liquid (x) and vapour (y) mole fractions; the absent phase holds the incipient composition.</summary>
        public double[] x, y;
        /// <summary>Mixture enthalpy kJ/kg and entropy kJ/[kg.K].</summary>
        public double H, S;
    }

    public class PropertyPackage : IPropertyPackage
    {
        public const double R = 8.31446261815324; // kJ/[kmol.K]
        public const double T0 = 298.15, P0 = 101325.0;

        public string Name { get; set; } = "Raoult's Law";
        public string Tag { get; set; } = "";
        public string UniqueID { get; set; } = Guid.NewGuid().ToString();
        [Newtonsoft.Json.JsonIgnore] public IFlowsheet Flowsheet { get; set; }

        /// <summary>Numeric settings: PP_FLASH_MAXIT (iteration limit), PP_FLASH_TOL (relative tolerance).</summary>
        public Dictionary<string, object> Parameters { get; set; } = new Dictionary<string, object> { { "PP_FLASH_MAXIT", 200.0 }, { "PP_FLASH_TOL", 1e-9 } };
        /// <summary>Compounds always put in the solid phase.</summary>
        public List<string> ForcedSolids { get; set; } = new List<string>();
        public List<string> TraceLog { get; set; } = new List<string>();
        public StabilityTestSeverity StabilityTestSeverity { get; set; } = StabilityTestSeverity.Low;
        public string[] StabilityTestKeyCompounds { get; set; } = new string[0];
        [Newtonsoft.Json.JsonIgnore] public MaterialStream CurrentMaterialStream { get; set; }

        public PropertyPackage() { }

        /// <summary>
        /// The flag is ignored in this stub, so both constructors build the same object. In the
        /// library's property package, this flag puts the package into its CAPE-OPEN mode.
        /// </summary>
        public PropertyPackage(bool comode) : this() { }

        public override string ToString() { return Tag; }

        public virtual PropertyPackage Clone()
        {
            var c = (PropertyPackage)MemberwiseClone();
            c.Parameters = new Dictionary<string, object>(Parameters);
            c.ForcedSolids = new List<string>(ForcedSolids);
            c.TraceLog = new List<string>();
            c.UniqueID = Guid.NewGuid().ToString();
            return c;
        }

        private int MaxIt { get { return (int)Par("PP_FLASH_MAXIT", 200); } }
        private double Tol { get { return Par("PP_FLASH_TOL", 1e-9); } }

        private double Par(string key, double def)
        {
            if (Parameters != null && Parameters.TryGetValue(key, out var v) && v != null && double.TryParse(v.ToString(), out var d) && d > 0) return d;
            return def;
        }

        // ---------------- pure-compound correlations (molar) ----------------

        private static double Tb(ConstantProperties c)
        {
            if (c.Normal_Boiling_Point > 0) return c.Normal_Boiling_Point;
            // from the vapour pressure curve at 1 atm
            double lo = 0.2 * c.Critical_Temperature, hi = c.Critical_Temperature;
            for (int i = 0; i < 80; i++) { double m = 0.5 * (lo + hi); if (Psat(c, m) > P0) hi = m; else lo = m; }
            return 0.5 * (lo + hi);
        }

        /// <summary>The acentric factor that puts the Lee-Kesler curve through the normal boiling point (when known).</summary>
        private static double OmegaEff(ConstantProperties c)
        {
            double tb = c.Normal_Boiling_Point, Tr = tb / c.Critical_Temperature;
            if (tb <= 0 || Tr >= 1 || c.Critical_Pressure <= P0) return c.Acentric_Factor;
            double lt = Math.Log(Tr), t6 = Math.Pow(Tr, 6);
            double f0 = 5.92714 - 6.09648 / Tr - 1.28862 * lt + 0.169347 * t6, f1 = 15.2518 - 15.6875 / Tr - 13.4721 * lt + 0.43577 * t6;
            return (Math.Log(P0 / c.Critical_Pressure) - f0) / f1;
        }

        /// <summary>Lee-Kesler vapour pressure, Pa (extrapolated along the slope at Tc above Tc).</summary>
        public static double Psat(ConstantProperties c, double T)
        {
            double Tr = T / c.Critical_Temperature, w = OmegaEff(c), lnpr;
            if (Tr <= 1.0)
            {
                double lt = Math.Log(Tr), t6 = Math.Pow(Tr, 6);
                lnpr = 5.92714 - 6.09648 / Tr - 1.28862 * lt + 0.169347 * t6 + w * (15.2518 - 15.6875 / Tr - 13.4721 * lt + 0.43577 * t6);
            }
            else lnpr = (5.82394 + 4.83002 * w) * (1.0 - 1.0 / Tr);
            return c.Critical_Pressure * Math.Exp(lnpr);
        }

        private const double TcpLo = 100.0, TcpHi = 1500.0;

        private static bool NoCp(ConstantProperties c)
        {
            var a = c.IG_Cp_Coefficients;
            return a == null || a.Length < 4 || a.All(v => v == 0);
        }

        private static double Poly(double[] a, double T) { return a[0] + a[1] * T + a[2] * T * T + a[3] * T * T * T; }

        private static double PolyH(double[] a, double T) { return a[0] * T + a[1] / 2 * T * T + a[2] / 3 * Math.Pow(T, 3) + a[3] / 4 * Math.Pow(T, 4); }

        private static double PolyS(double[] a, double T) { return a[0] * Math.Log(T) + a[1] * T + a[2] / 2 * T * T + a[3] / 3 * Math.Pow(T, 3); }

        /// <summary>Ideal gas Cp, kJ/[kmol.K] (polynomial within 100-1500 K, constant outside).</summary>
        public static double CpIG(ConstantProperties c, double T)
        {
            if (NoCp(c)) return 4.0 * R;
            return Poly(c.IG_Cp_Coefficients, Math.Max(TcpLo, Math.Min(T, TcpHi)));
        }

        /// <summary>Ideal gas enthalpy relative to 298.15 K, kJ/kmol.</summary>
        public static double HIG(ConstantProperties c, double T)
        {
            if (NoCp(c)) return 4.0 * R * (T - T0);
            var a = c.IG_Cp_Coefficients;
            double t = Math.Max(TcpLo, Math.Min(T, TcpHi));
            return PolyH(a, t) - PolyH(a, T0) + Poly(a, t) * (T - t);
        }

        /// <summary>Ideal gas entropy at P0 relative to 298.15 K, kJ/[kmol.K].</summary>
        public static double SIG(ConstantProperties c, double T)
        {
            if (NoCp(c)) return 4.0 * R * Math.Log(T / T0);
            var a = c.IG_Cp_Coefficients;
            double t = Math.Max(TcpLo, Math.Min(T, TcpHi));
            return PolyS(a, t) - PolyS(a, T0) + Poly(a, t) * Math.Log(T / t);
        }

        /// <summary>Heat of vaporisation, kJ/kmol (Riedel at Tb, Watson in T; 0 above Tc).</summary>
        public static double Hvap(ConstantProperties c, double T)
        {
            double Tc = c.Critical_Temperature;
            if (T >= Tc) return 0.0;
            double tb = Tb(c), Tbr = tb / Tc;
            double hb = 1.093 * R * Tc * Tbr * (Math.Log(c.Critical_Pressure / 1e5) - 1.013) / (0.930 - Tbr);
            if (hb < 0) hb = 0;
            return hb * Math.Pow((1 - T / Tc) / (1 - Tbr), 0.38);
        }

        private static double Zra(ConstantProperties c)
        {
            return c.Z_Rackett > 0 ? c.Z_Rackett : 0.29056 - 0.08775 * c.Acentric_Factor;
        }

        private static double RackettV(ConstantProperties c, double T)
        {
            double Tr = Math.Min(T / c.Critical_Temperature, 1.0);
            return 8314.46 * c.Critical_Temperature / c.Critical_Pressure * Math.Pow(Zra(c), 1 + Math.Pow(1 - Tr, 2.0 / 7.0));
        }

        /// <summary>Liquid molar volume, m3/kmol (Rackett, scaled to the 25 C density when known).</summary>
        public static double LiquidMolarVolume(ConstantProperties c, double T)
        {
            double v = RackettV(c, T);
            if (c.Liquid_Density_25C > 0) v *= (c.Molar_Weight / c.Liquid_Density_25C) / RackettV(c, T0);
            return v;
        }

        /// <summary>Liquid Cp, kJ/[kmol.K]: dH/dT of the liquid enthalpy (Cp_ig - dHvap/dT, Watson slope, Tr capped at 0.98).</summary>
        public static double CpLiq(ConstantProperties c, double T)
        {
            double Tc = c.Critical_Temperature, t = Math.Min(T, 0.98 * Tc);
            return CpIG(c, T) + 0.38 * Hvap(c, t) / (Tc - t);
        }

        /// <summary>Vapour viscosity, Pa.s (Stiel-Thodos).</summary>
        public static double VapViscosity(ConstantProperties c, double T)
        {
            double Tr = T / c.Critical_Temperature;
            double xi = Math.Pow(c.Critical_Temperature, 1.0 / 6) / Math.Sqrt(c.Molar_Weight) / Math.Pow(c.Critical_Pressure / 101325.0, 2.0 / 3);
            double mu = (4.61 * Math.Pow(Tr, 0.618) - 2.04 * Math.Exp(-0.449 * Tr) + 1.94 * Math.Exp(-4.058 * Tr) + 0.1) / xi; // micropoise
            return mu * 1e-7;
        }

        /// <summary>Liquid viscosity, Pa.s (Letsou-Stiel, Tr limited to 0.3..1).</summary>
        public static double LiqViscosity(ConstantProperties c, double T)
        {
            double Tr = Math.Max(0.3, Math.Min(T / c.Critical_Temperature, 1.0)), w = c.Acentric_Factor;
            double xi = Math.Pow(c.Critical_Temperature, 1.0 / 6) / Math.Sqrt(c.Molar_Weight) / Math.Pow(c.Critical_Pressure / 101325.0, 2.0 / 3);
            double f = 0.015174 - 0.02135 * Tr + 0.0075 * Tr * Tr + w * (0.042552 - 0.07674 * Tr + 0.034 * Tr * Tr);
            return Math.Max(f, 1e-5) / xi * 1e-3;
        }

        /// <summary>Liquid thermal conductivity, W/[m.K] (Sato-Riedel).</summary>
        public static double LiqConductivity(ConstantProperties c, double T)
        {
            double Tr = Math.Min(T / c.Critical_Temperature, 1.0), Tbr = Tb(c) / c.Critical_Temperature;
            return 1.11 / Math.Sqrt(c.Molar_Weight) * (3 + 20 * Math.Pow(1 - Tr, 2.0 / 3)) / (3 + 20 * Math.Pow(Math.Max(1 - Tbr, 0), 2.0 / 3));
        }

        /// <summary>Vapour thermal conductivity, W/[m.K] (Eucken).</summary>
        public static double VapConductivity(ConstantProperties c, double T)
        {
            double cv = (CpIG(c, T) - R) * 1000 / c.Molar_Weight; // J/[kg.K]
            return VapViscosity(c, T) * (cv + 2.25 * 8314.46 / c.Molar_Weight);
        }

        /// <summary>Surface tension, N/m (Brock-Bird; 0 above Tc).</summary>
        public static double SurfaceTension(ConstantProperties c, double T)
        {
            double Tc = c.Critical_Temperature, Tr = T / Tc, Tbr = Tb(c) / Tc, pc = c.Critical_Pressure / 1e5;
            if (Tr >= 1) return 0.0;
            double Q = 0.1196 * (1 + Tbr * Math.Log(pc / 1.01325) / (1 - Tbr)) - 0.279;
            return Math.Max(0, Math.Pow(pc, 2.0 / 3) * Math.Pow(Tc, 1.0 / 3) * Q * Math.Pow(1 - Tr, 11.0 / 9)) / 1000.0;
        }

        // ---------------- AUX_ (per compound, mass units) ----------------

        private ConstantProperties Find(string name)
        {
            var ms = CurrentMaterialStream;
            if (ms != null && ms.Phases[0].Compounds.ContainsKey(name)) return (ConstantProperties)ms.Phases[0].Compounds[name].ConstantProperties;
            if (Flowsheet != null && Flowsheet.SelectedCompounds.ContainsKey(name)) return (ConstantProperties)Flowsheet.SelectedCompounds[name];
            if (Flowsheet != null && Flowsheet.AvailableCompounds.ContainsKey(name)) return (ConstantProperties)Flowsheet.AvailableCompounds[name];
            throw new InvalidParameterException("Unknown compound: " + name);
        }

        /// <summary>Ideal gas Cp, kJ/[kg.K].</summary>
        public double AUX_CPi(string compName, double T) { var c = Find(compName); return CpIG(c, T) / c.Molar_Weight; }

        /// <summary>Vapour pressure, Pa.</summary>
        public double AUX_PVAPi(string compName, double T) { return Psat(Find(compName), T); }

        /// <summary>Heat of vaporisation, kJ/kg.</summary>
        public double AUX_HVAPi(string compName, double T) { var c = Find(compName); return Hvap(c, T) / c.Molar_Weight; }

        public double AUX_LIQVISCi(string compName, double T, double P) { return LiqViscosity(Find(compName), T); }

        public double AUX_VAPVISCi(ConstantProperties cprop, double T) { return VapViscosity(cprop, T); }

        public double AUX_VAPTHERMCONDi(ConstantProperties cprop, double T, double P) { return VapConductivity(cprop, T); }

        /// <summary>Liquid Cp, kJ/[kg.K].</summary>
        public double AUX_LIQ_Cpi(ConstantProperties cprop, double T) { return CpLiq(cprop, T) / cprop.Molar_Weight; }

        public double AUX_SURFTi(ConstantProperties cprop, double T) { return SurfaceTension(cprop, T); }

        /// <summary>Liquid density, kg/m3.</summary>
        public double AUX_LIQDENSi(ConstantProperties cprop, double T) { return cprop.Molar_Weight / LiquidMolarVolume(cprop, T); }

        public double AUX_LIQTHERMCONDi(ConstantProperties cprop, double T) { return LiqConductivity(cprop, T); }

        /// <summary>Solid density, kg/m3: liquid density at the melting point (or T if lower) plus 10 %.</summary>
        public double AUX_SOLIDDENSi(ConstantProperties cprop, double T)
        {
            double tf = cprop.TemperatureOfFusion > 0 ? Math.Min(T, cprop.TemperatureOfFusion) : T;
            return 1.1 * AUX_LIQDENSi(cprop, tf);
        }

        /// <summary>Solid Cp, kJ/[kg.K]: liquid Cp at the melting point (or T if lower) times T/Tf (Debye-like fall-off).</summary>
        public double AUX_SolidHeatCapacity(ConstantProperties cprop, double T)
        {
            double tf = cprop.TemperatureOfFusion > 0 ? cprop.TemperatureOfFusion : T;
            double t = Math.Min(T, tf);
            return AUX_LIQ_Cpi(cprop, t) * 0.6 * Math.Min(1.0, T / tf);
        }

        // ---------------- mixtures ----------------

        /// <summary>Raoult K-values Psat/P.</summary>
        public double[] DW_CalcKvalue(IList<ConstantProperties> comps, double T, double P)
        {
            return comps.Select(c => Psat(c, T) / P).ToArray();
        }

        public static double MixMW(IList<ConstantProperties> comps, double[] x)
        {
            double mw = 0; for (int i = 0; i < x.Length; i++) mw += x[i] * comps[i].Molar_Weight; return mw;
        }

        /// <summary>Molar enthalpy, kJ/kmol.</summary>
        public double MolarEnthalpy(IList<ConstantProperties> comps, double[] x, double T, bool vapour)
        {
            double h = 0;
            for (int i = 0; i < x.Length; i++) if (x[i] > 0) h += x[i] * (HIG(comps[i], T) - (vapour ? 0 : Hvap(comps[i], T)));
            return h;
        }

        /// <summary>Molar entropy, kJ/[kmol.K].</summary>
        public double MolarEntropy(IList<ConstantProperties> comps, double[] x, double T, double P, bool vapour)
        {
            double s = 0;
            for (int i = 0; i < x.Length; i++)
            {
                if (x[i] <= 0) continue;
                var c = comps[i];
                if (vapour) s += x[i] * (SIG(c, T) - R * Math.Log(P / P0));
                else s += x[i] * (SIG(c, T) - R * Math.Log(Math.Max(Psat(c, T), 1e-300) / P0) - Hvap(c, T) / T);
                s -= R * x[i] * Math.Log(x[i]);
            }
            return s;
        }

        /// <summary>Phase enthalpy, kJ/kg.</summary>
        public double DW_CalcEnthalpy(IList<ConstantProperties> comps, double[] x, double T, double P, bool vapour)
        {
            return MolarEnthalpy(comps, x, T, vapour) / MixMW(comps, x);
        }

        /// <summary>Phase entropy, kJ/[kg.K].</summary>
        public double DW_CalcEntropy(IList<ConstantProperties> comps, double[] x, double T, double P, bool vapour)
        {
            return MolarEntropy(comps, x, T, P, vapour) / MixMW(comps, x);
        }

        /// <summary>Phase density, kg/m3 (ideal gas; Amagat mixing of Rackett volumes).</summary>
        public double DW_CalcDensity(IList<ConstantProperties> comps, double[] x, double T, double P, bool vapour)
        {
            double mw = MixMW(comps, x);
            if (vapour) return P * mw / (8314.46 * T);
            double v = 0; for (int i = 0; i < x.Length; i++) v += x[i] * LiquidMolarVolume(comps[i], T);
            return mw / v;
        }

        /// <summary>Phase Cp, kJ/[kg.K].</summary>
        public double DW_CalcCp(IList<ConstantProperties> comps, double[] x, double T, bool vapour)
        {
            double cp = 0; for (int i = 0; i < x.Length; i++) cp += x[i] * (vapour ? CpIG(comps[i], T) : CpLiq(comps[i], T));
            return cp / MixMW(comps, x);
        }

        private static double RR(double[] z, double[] K, double V)
        {
            double f = 0; for (int i = 0; i < z.Length; i++) f += z[i] * (K[i] - 1) / (1 + V * (K[i] - 1)); return f;
        }

        private static double[] Norm(double[] v)
        {
            double s = v.Sum(); return s > 0 ? v.Select(a => a / s).ToArray() : v.ToArray();
        }

        private FlashResult Finish(IList<ConstantProperties> comps, double[] z, double T, double P, double V, double[] K)
        {
            var r = new FlashResult { T = T, P = P, VaporFraction = V };
            int n = z.Length;
            r.x = new double[n]; r.y = new double[n];
            for (int i = 0; i < n; i++) { r.x[i] = z[i] / (1 + V * (K[i] - 1)); r.y[i] = K[i] * r.x[i]; }
            r.x = Norm(r.x); r.y = Norm(r.y);
            Props(comps, z, r);
            return r;
        }

        private void Props(IList<ConstantProperties> comps, double[] z, FlashResult r)
        {
            double V = r.VaporFraction;
            double h = V * MolarEnthalpy(comps, r.y, r.T, true) + (1 - V) * MolarEnthalpy(comps, r.x, r.T, false);
            double s = (V > 0 ? V * MolarEntropy(comps, r.y, r.T, r.P, true) : 0) + (V < 1 ? (1 - V) * MolarEntropy(comps, r.x, r.T, r.P, false) : 0);
            double mw = MixMW(comps, z);
            r.H = h / mw; r.S = s / mw;
        }

        /// <summary>PT flash (Rachford-Rice on Raoult K-values).</summary>
        public FlashResult FlashPT(IList<ConstantProperties> comps, double[] z, double T, double P)
        {
            if (!(T > 0) || !(P > 0)) throw new FlashCalculationException("Invalid flash specification: T = " + T + " K, P = " + P + " Pa.");
            z = Norm(z);
            var K = DW_CalcKvalue(comps, T, P);
            double V;
            double sk = 0, sinv = 0;
            for (int i = 0; i < z.Length; i++) { sk += z[i] * K[i]; sinv += z[i] / K[i]; }
            if (sk <= 1) V = 0;
            else if (sinv <= 1) V = 1;
            else
            {
                double lo = 0, hi = 1;
                for (int it = 0; it < 100; it++)
                {
                    double m = 0.5 * (lo + hi);
                    if (RR(z, K, m) > 0) lo = m; else hi = m;
                    if (hi - lo < 1e-14) break;
                }
                V = 0.5 * (lo + hi);
            }
            return Finish(comps, z, T, P, V, K);
        }

        private double SolveT(Func<double, double> f, double target, string what)
        {
            // f increasing in T; bracket then bisect.
            double lo = 10, hi = 6000;
            if (f(lo) > target || f(hi) < target) throw new FlashCalculationException("Flash (" + what + "): the specification is outside the model's temperature range (10 to 6000 K).");
            double tol = Tol;
            for (int it = 0; it < MaxIt; it++)
            {
                double m = 0.5 * (lo + hi);
                if (f(m) < target) lo = m; else hi = m;
                if (hi - lo < tol * hi) return 0.5 * (lo + hi);
            }
            throw new MaximumFlashIterationsExceededException("Flash (" + what + ") did not converge in " + MaxIt + " iterations.");
        }

        /// <summary>PH flash (H in kJ/kg), by bisection on T; lever rule across a pure-compound step.</summary>
        public FlashResult FlashPH(IList<ConstantProperties> comps, double[] z, double P, double H)
        {
            z = Norm(z);
            double T = SolveT(t => FlashPT(comps, z, t, P).H, H, "PH");
            return Lever(comps, z, FlashPT(comps, z, T, P), H, false);
        }

        /// <summary>PS flash (S in kJ/[kg.K]).</summary>
        public FlashResult FlashPS(IList<ConstantProperties> comps, double[] z, double P, double S)
        {
            z = Norm(z);
            double T = SolveT(t => FlashPT(comps, z, t, P).S, S, "PS");
            return Lever(comps, z, FlashPT(comps, z, T, P), S, true);
        }

        private FlashResult Lever(IList<ConstantProperties> comps, double[] z, FlashResult r, double spec, bool entropy)
        {
            double val = entropy ? r.S : r.H;
            if (Math.Abs(val - spec) <= 1e-6 * Math.Max(1.0, Math.Abs(spec))) return r;
            double mw = MixMW(comps, z);
            double l = (entropy ? MolarEntropy(comps, z, r.T, r.P, false) : MolarEnthalpy(comps, z, r.T, false)) / mw;
            double v = (entropy ? MolarEntropy(comps, z, r.T, r.P, true) : MolarEnthalpy(comps, z, r.T, true)) / mw;
            if (Math.Abs(v - l) < 1e-12) return r;
            double V = Math.Max(0, Math.Min(1, (spec - l) / (v - l)));
            var res = new FlashResult { T = r.T, P = r.P, VaporFraction = V, x = z.ToArray(), y = z.ToArray() };
            Props(comps, z, res);
            return res;
        }

        /// <summary>Flash at T and vapour fraction: solves P (bubble P at V = 0, dew P at V = 1).</summary>
        public FlashResult FlashTVF(IList<ConstantProperties> comps, double[] z, double T, double V)
        {
            z = Norm(z);
            V = Math.Max(0, Math.Min(1, V));
            var ps = comps.Select(c => Psat(c, T)).ToArray();
            double pb = 0, pdinv = 0;
            for (int i = 0; i < z.Length; i++) { pb += z[i] * ps[i]; if (z[i] > 0) pdinv += z[i] / ps[i]; }
            double pd = 1 / pdinv, P;
            if (V <= 0) P = pb;
            else if (V >= 1) P = pd;
            else
            {
                double lo = Math.Log(pd), hi = Math.Log(pb);
                for (int it = 0; it < 200 && hi - lo > 1e-13; it++)
                {
                    double m = 0.5 * (lo + hi), p = Math.Exp(m);
                    // RR(V) decreases as P rises
                    if (RR(z, ps.Select(a => a / p).ToArray(), V) > 0) lo = m; else hi = m;
                }
                P = Math.Exp(0.5 * (lo + hi));
            }
            return Finish(comps, z, T, P, V, ps.Select(a => a / P).ToArray());
        }

        /// <summary>Flash at P and vapour fraction: solves T (bubble T at V = 0, dew T at V = 1).</summary>
        public FlashResult FlashPVF(IList<ConstantProperties> comps, double[] z, double P, double V)
        {
            z = Norm(z);
            V = Math.Max(0, Math.Min(1, V));
            Func<double, double> g = t =>
            {
                var K = DW_CalcKvalue(comps, t, P);
                if (V <= 0) { double s = 0; for (int i = 0; i < z.Length; i++) s += z[i] * K[i]; return Math.Log(s); }
                if (V >= 1) { double s = 0; for (int i = 0; i < z.Length; i++) if (z[i] > 0) s += z[i] / K[i]; return -Math.Log(s); }
                return RR(z, K, V);
            };
            double T = SolveT(g, 0.0, "PVF");
            return Finish(comps, z, T, P, V, DW_CalcKvalue(comps, T, P));
        }

        public double BubbleTemperature(IList<ConstantProperties> comps, double[] x, double P) { return FlashPVF(comps, x, P, 0).T; }

        /// <summary>Flash by spec: PT (a = T, b = P), PH (a = P, b = H), PS (a = P, b = S), TVF (a = T, b = V), PVF (a = P, b = V).</summary>
        public FlashResult Flash(IList<ConstantProperties> comps, double[] z, StreamSpec spec, double a, double b)
        {
            switch (spec)
            {
                case StreamSpec.Pressure_and_Enthalpy: return FlashPH(comps, z, a, b);
                case StreamSpec.Pressure_and_Entropy: return FlashPS(comps, z, a, b);
                case StreamSpec.Temperature_and_VaporFraction: return FlashTVF(comps, z, a, b);
                case StreamSpec.Pressure_and_VaporFraction: return FlashPVF(comps, z, a, b);
                default: return FlashPT(comps, z, a, b);
            }
        }

        // ---------------- streams ----------------

        private static double Req(double? v, string what)
        {
            if (!v.HasValue || double.IsNaN(v.Value)) throw new FlashCalculationException("The stream's " + what + " is not defined.");
            return v.Value;
        }

        /// <summary>Flashes a stream at a spec and fills all its phases (compounds in ForcedSolids go to the solid phase).</summary>
        public void CalculateStream(MaterialStream ms, StreamSpec spec)
        {
            var comps = ms.CompoundConstants;
            var names = ms.CompoundNames;
            int n = comps.Count;
            var p0 = ms.Phases[0].Properties;
            var z = ms.GetOverallMoleComposition();
            if (z.Sum() <= 0)
            {
                var w = ms.Phases[0].Compounds.Values.Select(c => c.MassFraction.GetValueOrDefault()).ToArray();
                if (w.Sum() > 0) z = w.Select((a, i) => a / comps[i].Molar_Weight).ToArray();
                else z = Enumerable.Repeat(1.0, n).ToArray();
            }
            z = Norm(z);
            ms.SetOverallMoleComposition(z);
            double mw = MixMW(comps, z);

            // solids split off (no VLE)
            var solid = names.Select(nm => ForcedSolids != null && ForcedSolids.Contains(nm)).ToArray();
            double fs = 0; for (int i = 0; i < n; i++) if (solid[i]) fs += z[i];
            var zf = z.Select((a, i) => solid[i] ? 0.0 : a).ToArray();
            var zs = z.Select((a, i) => solid[i] ? a : 0.0).ToArray();
            double fluid = 1 - fs;
            double mwf = fluid > 0 ? MixMW(comps, Norm(zf)) : 0, mws = fs > 0 ? MixMW(comps, Norm(zs)) : 0;
            Func<double, double> hsol = t => fs > 0 ? (MolarEnthalpy(comps, Norm(zs), t, false) - HfusMolar(comps, Norm(zs))) / mws : 0;
            Func<double, double> ssol = t => fs > 0 ? (MolarEntropy(comps, Norm(zs), t, P0, false) - HfusMolar(comps, Norm(zs)) / t) / mws : 0;
            double ws = fs * mws / mw;  // solid mass fraction

            FlashResult r;
            switch (spec)
            {
                case StreamSpec.Pressure_and_Enthalpy:
                case StreamSpec.Pressure_and_Entropy:
                    {
                        bool ent = spec == StreamSpec.Pressure_and_Entropy;
                        double P = Req(p0.pressure, "pressure"), target = Req(ent ? p0.entropy : p0.enthalpy, ent ? "entropy" : "enthalpy");
                        if (fs <= 0) { r = ent ? FlashPS(comps, z, P, target) : FlashPH(comps, z, P, target); break; }
                        Func<double, double> tot = t =>
                        {
                            double vf = fluid > 0 ? (ent ? FlashPT(comps, zf, t, P).S : FlashPT(comps, zf, t, P).H) : 0;
                            return (1 - ws) * vf + ws * (ent ? ssol(t) : hsol(t));
                        };
                        double T = SolveT(tot, target, ent ? "PS" : "PH");
                        r = fluid > 0 ? FlashPT(comps, zf, T, P) : new FlashResult { T = T, P = P, x = zs.ToArray(), y = zs.ToArray() };
                        break;
                    }
                case StreamSpec.Temperature_and_VaporFraction:
                    r = FlashTVF(comps, fluid > 0 ? zf : z, Req(p0.temperature, "temperature"), Req(ms.Phases[2].Properties.molarfraction, "vapour fraction") / Math.Max(fluid, 1e-12));
                    break;
                case StreamSpec.Pressure_and_VaporFraction:
                    r = FlashPVF(comps, fluid > 0 ? zf : z, Req(p0.pressure, "pressure"), Req(ms.Phases[2].Properties.molarfraction, "vapour fraction") / Math.Max(fluid, 1e-12));
                    break;
                default:
                    {
                        double T = Req(p0.temperature, "temperature"), P = Req(p0.pressure, "pressure");
                        r = fluid > 0 ? FlashPT(comps, zf, T, P) : new FlashResult { T = T, P = P, x = zs.ToArray(), y = zs.ToArray() };
                        break;
                    }
            }

            // total molar flow, mol/s
            double F;
            if (p0.massflow.HasValue) F = p0.massflow.Value / mw * 1000.0;
            else if (p0.molarflow.HasValue) F = p0.molarflow.Value;
            else if (p0.volumetric_flow.HasValue)
            {
                double vol = 0; // m3 per kmol of mixture
                if (fluid > 0)
                {
                    vol += fluid * r.VaporFraction * MixMW(comps, r.y) / DW_CalcDensity(comps, r.y, r.T, r.P, true);
                    vol += fluid * (1 - r.VaporFraction) * MixMW(comps, r.x) / DW_CalcDensity(comps, r.x, r.T, r.P, false);
                }
                if (fs > 0) vol += fs * mws / SolidDensity(comps, Norm(zs), r.T);
                F = p0.volumetric_flow.Value / vol * 1000.0;
            }
            else throw new FlashCalculationException("The stream's flow is not defined.");

            Fill(ms, comps, z, r, F, fluid, fs, zs, hsol, ssol);
        }

        private static double HfusMolar(IList<ConstantProperties> comps, double[] x)
        {
            double h = 0; for (int i = 0; i < x.Length; i++) h += x[i] * comps[i].EnthalpyOfFusionAtTf * 1000.0; return h;
        }

        private double SolidDensity(IList<ConstantProperties> comps, double[] x, double T)
        {
            double v = 0; for (int i = 0; i < x.Length; i++) if (x[i] > 0) v += x[i] * comps[i].Molar_Weight / AUX_SOLIDDENSi(comps[i], T);
            return MixMW(comps, x) / v;
        }

        private void Fill(MaterialStream ms, List<ConstantProperties> comps, double[] z, FlashResult r, double F, double fluid, double fs,
                          double[] zs, Func<double, double> hsol, Func<double, double> ssol)
        {
            double T = r.T, P = r.P;
            double V = fluid * r.VaporFraction, L = fluid * (1 - r.VaporFraction);
            double mw = MixMW(comps, z);
            double massTot = F * mw / 1000.0;

            foreach (var ph in ms.Phases.Values)
            {
                ph.Properties.temperature = T; ph.Properties.pressure = P;
            }

            double volTot = 0, hTot = 0, sTot = 0, cpTot = 0;
            // vapour (2), overall liquid (1), liquid 1 (3), liquid 2 (4, empty), solid (7)
            var data = new[]
            {
                new { id = 2, beta = V, x = r.y, kind = 0 },
                new { id = 1, beta = L, x = r.x, kind = 1 },
                new { id = 3, beta = L, x = r.x, kind = 1 },
                new { id = 4, beta = 0.0, x = r.x, kind = 1 },
                new { id = 7, beta = fs, x = fs > 0 ? Norm(zs) : new double[z.Length], kind = 2 },
            };
            foreach (var d in data)
            {
                var ph = ms.Phases[d.id]; var pr = ph.Properties;
                double pmw = d.x.Sum() > 0 ? MixMW(comps, d.x) : 0;
                double molar = d.beta * F, mass = molar * pmw / 1000.0;
                pr.molarfraction = d.beta; pr.molarflow = molar; pr.massflow = mass;
                pr.massfraction = massTot > 0 ? mass / massTot : (mw > 0 ? d.beta * pmw / mw : 0);
                pr.molecularWeight = pmw > 0 ? pmw : (double?)null;
                int k = 0;
                foreach (var c in ph.Compounds.Values)
                {
                    double xi = d.x[k], wi = pmw > 0 ? xi * comps[k].Molar_Weight / pmw : 0;
                    c.MoleFraction = xi; c.MassFraction = wi; c.MolarFlow = xi * molar; c.MassFlow = wi * mass;
                    k++;
                }
                if (pmw <= 0 || (d.beta <= 0 && d.id != 2 && d.id != 1 && d.id != 3))
                {
                    pr.enthalpy = pr.entropy = pr.molar_enthalpy = pr.molar_entropy = pr.density = pr.volumetric_flow = null;
                    pr.heatCapacityCp = pr.heatCapacityCv = pr.viscosity = pr.kinematic_viscosity = pr.thermalConductivity = pr.compressibilityFactor = pr.surfaceTension = null;
                    continue;
                }
                double h, s, rho, cp;
                if (d.kind == 2)
                {
                    h = hsol(T); s = ssol(T); rho = SolidDensity(comps, d.x, T);
                    cp = 0; for (int i = 0; i < z.Length; i++) cp += d.x[i] * AUX_SolidHeatCapacity(comps[i], T) * comps[i].Molar_Weight; cp /= pmw;
                    pr.viscosity = pr.kinematic_viscosity = pr.thermalConductivity = pr.surfaceTension = null;
                }
                else
                {
                    bool vap = d.kind == 0;
                    h = DW_CalcEnthalpy(comps, d.x, T, P, vap); s = DW_CalcEntropy(comps, d.x, T, P, vap);
                    rho = DW_CalcDensity(comps, d.x, T, P, vap); cp = DW_CalcCp(comps, d.x, T, vap);
                    double mu = 0, kc = 0, st = 0;
                    for (int i = 0; i < z.Length; i++)
                    {
                        if (d.x[i] <= 0) continue;
                        if (vap) { mu += d.x[i] * VapViscosity(comps[i], T); kc += d.x[i] * VapConductivity(comps[i], T); }
                        else { mu += d.x[i] * Math.Log(LiqViscosity(comps[i], T)); kc += d.x[i] * LiqConductivity(comps[i], T); st += d.x[i] * SurfaceTension(comps[i], T); }
                    }
                    if (!vap) mu = Math.Exp(mu);
                    pr.viscosity = mu; pr.kinematic_viscosity = mu / rho; pr.thermalConductivity = kc;
                    pr.surfaceTension = vap ? (double?)null : st;
                }
                pr.enthalpy = h; pr.entropy = s; pr.molar_enthalpy = h * pmw; pr.molar_entropy = s * pmw;
                pr.density = rho; pr.volumetric_flow = mass / rho; pr.heatCapacityCp = cp;
                pr.heatCapacityCv = d.kind == 0 ? cp - R / pmw : cp;
                pr.compressibilityFactor = P * pmw / (rho * 8314.46 * T);
                if (d.id == 3) continue; // same liquid as phase 1
                double wfrac = mw > 0 ? d.beta * pmw / mw : 0;
                hTot += wfrac * h; sTot += wfrac * s; cpTot += wfrac * cp;
                volTot += wfrac / rho; // m3/kg of mixture
            }

            var p0 = ms.Phases[0].Properties;
            p0.molarfraction = 1; p0.massfraction = 1;
            p0.molarflow = F; p0.massflow = massTot; p0.molecularWeight = mw;
            p0.enthalpy = hTot; p0.entropy = sTot; p0.molar_enthalpy = hTot * mw; p0.molar_entropy = sTot * mw;
            p0.density = 1 / volTot; p0.volumetric_flow = massTot * volTot; p0.heatCapacityCp = cpTot;
            p0.compressibilityFactor = P * mw * volTot / (8314.46 * T);
            var main = ms.Phases[V > 0 && L <= 0 ? 2 : 1].Properties;
            p0.viscosity = main.viscosity; p0.thermalConductivity = main.thermalConductivity;
            p0.kinematic_viscosity = p0.viscosity.HasValue ? p0.viscosity / p0.density : null;
            {
                int k = 0;
                foreach (var c in ms.Phases[0].Compounds.Values)
                {
                    c.MoleFraction = z[k]; c.MassFraction = z[k] * comps[k].Molar_Weight / mw;
                    c.MolarFlow = z[k] * F; c.MassFlow = c.MassFraction * massTot; k++;
                }
            }
        }
    }
}
