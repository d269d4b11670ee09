// Engine stand-in: shared plumbing of the unit operations (property table by PROP_ key, inlet and
// outlet lookup, small numeric solvers).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using PortableDTL.DTL.SimulationObjects.PropertyPackages;
using PortableDTL.DTL.SimulationObjects.Streams;
using PortableInterfaces;
using PortableInterfaces.Enums;
using PortableSharedClasses.SystemsOfUnits;
using PortableSharedClasses.Exceptions;

namespace PortableDTL.UnitOperations
{
    /// <summary>Base of the unit operations: a property table and stream helpers.</summary>
    public abstract class UnitOpBase : SimulationObjects_BaseClass
    {
        protected UnitOpBase() { }

        protected UnitOpBase(string name, string description)
        {
            if (!string.IsNullOrEmpty(name)) Name = name;
            Description = description ?? "";
        }

        public string Description { get; set; } = "";

        /// <summary>One entry of the property table: key, unit kind, getter and (for inputs) setter, all SI.</summary>
        protected sealed class Prop
        {
            public string Key;
            public Func<IUnitsOfMeasure, string> Unit;
            public Func<double> Get;
            public Action<double> Set;
        }

        protected static Prop P(string key, Func<IUnitsOfMeasure, string> unit, Func<double> get, Action<double> set = null)
        {
            return new Prop { Key = key, Unit = unit, Get = get, Set = set };
        }

        /// <summary>Adds this object's properties (inputs with a setter, results without).</summary>
        protected virtual void DefineProperties(List<Prop> list) { }

        private List<Prop> Props()
        {
            var l = new List<Prop>();
            DefineProperties(l);
            return l;
        }

        private Prop Find(string key) { return Props().FirstOrDefault(p => p.Key == key); }

        public override IEnumerable<string> GetProperties(PropertyType proptype)
        {
            var all = Props();
            switch (proptype)
            {
                case PropertyType.WR:
                case PropertyType.RW:
                case PropertyType.WR_RW:
                    return all.Where(p => p.Set != null).Select(p => p.Key).ToList();
                case PropertyType.RO:
                    return all.Where(p => p.Set == null).Select(p => p.Key).ToList();
                default:
                    return all.Select(p => p.Key).ToList();
            }
        }

        public override object GetPropertyValue(string prop, IUnitsOfMeasure su = null)
        {
            var p = Find(prop);
            if (p == null) return base.GetPropertyValue(prop, su);
            var v = p.Get();
            if (su != null && p.Unit != null) v = UnitsConverter.ConvertFromSI(p.Unit(su), v);
            return v;
        }

        public override bool SetPropertyValue(string prop, object value, IUnitsOfMeasure su = null)
        {
            var p = Find(prop);
            if (p == null || p.Set == null) return base.SetPropertyValue(prop, value, su);
            var v = Convert.ToDouble(value, CultureInfo.InvariantCulture);
            if (su != null && p.Unit != null) v = UnitsConverter.ConvertToSI(p.Unit(su), v);
            p.Set(v);
            return true;
        }

        public override string GetPropertyUnit(string prop, IUnitsOfMeasure su = null)
        {
            var p = Find(prop);
            if (p == null) return base.GetPropertyUnit(prop, su);
            if (p.Unit == null) return "";
            return p.Unit(su ?? new SI());
        }

        private static readonly Dictionary<string, string> descriptions = new Dictionary<string, string>
        {
            { "Pressure Drop", "Pressure lost between the inlet and the outlet." },
            { "Outlet Temperature", "Temperature of the outlet stream (an input or a result, depending on the calculation mode)." },
            { "Outlet Pressure", "Pressure of the outlet stream (an input or a result, depending on the calculation mode)." },
            { "Efficiency (%)", "Share of the energy that reaches the fluid, in percent." },
            { "Heat Added(+)/Removed(-)", "Heat given to the fluid; negative when heat is removed." },
            { "Outlet Vapor Fraction", "Vapour mole fraction of the outlet (the specification of the vapour fraction mode, otherwise a result)." },
            { "Pressure Increase", "Outlet minus inlet pressure." },
            { "Power", "Shaft power given to the fluid." },
            { "Pressure Change (+)/(-)", "Outlet minus inlet pressure: positive compresses, negative expands." },
            { "Power Required/Generated", "Shaft power required by a compressor or delivered by an expander." },
            { "Thermodynamic Path", "Adiabatic uses the adiabatic efficiency, polytropic the polytropic efficiency on the isentropic enthalpy change." },
            { "Adiabatic Efficiency (%)", "Isentropic enthalpy change over the actual one (compression) or the reverse (expansion), in percent." },
            { "Polytropic Efficiency (%)", "Efficiency used on the polytropic path, in percent." },
            { "Adiabatic Head", "Isentropic enthalpy change divided by the gravity acceleration." },
            { "Polytropic Head", "Polytropic work divided by the gravity acceleration." },
            { "Pressure Calculation Mode", "How the outlet pressure follows from the inlet pressures: the lowest, the mean or the highest." },
            { "Specification", "Split by ratios, or by the mass or molar flow of outlets 1 and 2 (the last connected outlet takes the rest)." },
            { "Split Ratio Stream 1", "Fraction of the inlet sent to outlet 1." },
            { "Split Ratio Stream 2", "Fraction of the inlet sent to outlet 2." },
            { "Split Ratio Stream 3", "Fraction of the inlet sent to outlet 3 (the last connected outlet takes what the others leave)." },
            { "Stream 1 Mass/Mole Flow Spec", "Flow of outlet 1 in the flow specification modes." },
            { "Stream 2 Mass/Mole Flow Spec", "Flow of outlet 2 in the flow specification modes (when three outlets are connected)." },
            { "Specified Stream", "The outlet the compound specifications refer to; the other outlet takes the rest." },
            { "Solids Separation Efficiency", "Share of the solids sent to the solids outlet, in percent." },
            { "Liquids Separation Efficiency", "Share of the fluids sent to the fluids outlet, in percent." },
            { "Override Separation Pressure", "Flash the feeds at the given pressure instead of the lowest inlet pressure." },
            { "Separation Pressure", "Pressure of the flash when overridden (otherwise the result)." },
            { "Override Separation Temperature", "Flash the feeds at the given temperature; the heat needed goes to the energy stream." },
            { "Separation Temperature", "Temperature of the flash when overridden (otherwise the result)." },
            { "Light Key Compound", "The most volatile compound that is to stay mostly in the distillate." },
            { "Heavy Key Compound", "The least volatile compound that is to stay mostly in the bottoms." },
            { "LK Mole Fraction in Bottoms", "Mole fraction of the light key allowed in the bottoms." },
            { "HK Mole Fraction in Bottoms", "Mole fraction of the heavy key allowed in the distillate." },
            { "Reflux Ratio", "Reflux over distillate molar flow; must exceed the minimum reflux." },
            { "Condenser Pressure", "Pressure of the condenser and the distillate." },
            { "Reboiler Pressure", "Pressure of the reboiler and the bottoms." },
            { "Condenser Type", "Total condenser: liquid distillate; partial condenser: vapour distillate." },
            { "Reactor Volume", "Reaction volume." },
            { "Reactor Length", "Reactor length (with the volume it gives the cross section for the bed pressure drop)." },
            { "Catalyst Amount", "Catalyst mass, for the catalytic reactions." },
            { "Catalyst Loading", "Catalyst mass per reactor volume, for the catalytic reactions." },
            { "Catalyst Diameter", "Catalyst particle diameter, for the bed pressure drop." },
            { "Catalyst Void Fraction", "Void fraction of the catalyst bed, for the bed pressure drop." },
            { "Pressure Convergence Tolerance", "Largest pressure change between two passes over one pipe increment at convergence." },
            { "Temperature Convergence Tolerance", "Largest temperature change between two passes over one pipe increment at convergence." },
            { "Include Joule-Thomson Effect", "Apply the pressure drop at constant enthalpy; otherwise the temperature follows the heat exchanged only." },
            { "Flow Direction", "Counter-current or co-current flow, for the LMTD." },
            { "Defined Temperature (for Calc Area Mode)", "The fluid whose outlet temperature is given in the area mode." },
            { "Pressure Drop (Hot Fluid)", "Pressure lost by the hot fluid." },
            { "Pressure Drop (Cold Fluid)", "Pressure lost by the cold fluid." },
            { "Outlet Temperature (Hot Fluid)", "Outlet temperature of the hotter inlet stream." },
            { "Outlet Temperature (Cold Fluid)", "Outlet temperature of the colder inlet stream." },
            { "Overall HTC", "Overall heat transfer coefficient." },
            { "Heat Exchange Area", "Heat transfer area." },
            { "Heat Exchanged", "Heat passed from the hot to the cold fluid." },
            { "MITA", "Minimum approach temperature of the pinch point mode." },
            { "Ignore LMTD Error", "Accept a temperature cross instead of stopping with an error." },
        };

        /// <summary>What the calculation modes of this object do.</summary>
        protected virtual string ModeDescription { get { return "Chooses which inputs are specifications and which values are calculated."; } }

        public override string GetPropertyDescription(string label)
        {
            if (label == "Calculation Mode") return ModeDescription;
            return descriptions.TryGetValue(label, out var d) ? d : base.GetPropertyDescription(label);
        }

        // ---- connections ----

        protected MaterialStream Inlet(int i)
        {
            var s = GetInletMaterialStream(i);
            if (s == null) throw new UnitOperationCalculationException("Inlet material stream " + (i + 1) + " is not connected.");
            return s;
        }

        protected MaterialStream Outlet(int i)
        {
            var s = GetOutletMaterialStream(i);
            if (s == null) throw new UnitOperationCalculationException("Outlet material stream " + (i + 1) + " is not connected.");
            return s;
        }

        /// <summary>Attached inlet material streams in connector order.</summary>
        protected List<MaterialStream> Inlets()
        {
            var l = new List<MaterialStream>();
            if (GraphicObject == null) return l;
            for (int i = 0; i < GraphicObject.InputConnectors.Count; i++)
            {
                var s = GetInletMaterialStream(i);
                if (s != null) l.Add(s);
            }
            return l;
        }

        /// <summary>The energy stream on the energy connector, else the first one on any connector; outgoing tells whether it leaves this object.</summary>
        protected EnergyStream Energy(out bool outgoing)
        {
            outgoing = false;
            if (GraphicObject == null) return null;
            var e = GetEnergyStream();
            if (e != null)
            {
                outgoing = GraphicObject.EnergyConnector.AttachedConnector.AttachedFrom == GraphicObject;
                return e;
            }
            for (int i = 0; i < GraphicObject.InputConnectors.Count && e == null; i++) e = GetInletEnergyStream(i);
            if (e != null) return e;
            outgoing = true;
            for (int i = 0; i < GraphicObject.OutputConnectors.Count && e == null; i++) e = GetOutletEnergyStream(i);
            return e;
        }

        /// <summary>Puts a duty on the energy stream: watts is the energy entering this object (the stream shows it positive when it flows its way).</summary>
        protected void SetEnergy(double watts)
        {
            var e = Energy(out bool outgoing);
            if (e == null) return;
            e.EnergyFlow = outgoing ? -watts : watts;
            e.Calculated = true;
        }

        protected IUnitsOfMeasure Units
        {
            get { return GetFlowsheet()?.FlowsheetOptions?.SelectedUnitSystem ?? new SI(); }
        }

        /// <summary>A debug report line for a stream: T, P, flows and vapour fraction in the flowsheet units.</summary>
        protected string StreamLine(string label, MaterialStream s)
        {
            if (s == null) return label + ": not connected";
            var su = Units;
            var ic = CultureInfo.InvariantCulture;
            return string.Format(ic, "{0} {1}: T = {2:G6} {3}, P = {4:G6} {5}, W = {6:G6} {7}, F = {8:G6} {9}, VF = {10:G4}",
                label, s.ToString(),
                UnitsConverter.ConvertFromSI(su.temperature, Str.T(s)), su.temperature,
                UnitsConverter.ConvertFromSI(su.pressure, Str.P(s)), su.pressure,
                UnitsConverter.ConvertFromSI(su.massflow, Str.W(s)), su.massflow,
                UnitsConverter.ConvertFromSI(su.molarflow, Str.F(s)), su.molarflow,
                Str.VF(s));
        }

        /// <summary>Inlet/outlet figures of the calculation followed by the property list.</summary>
        public override string GetDebugReport()
        {
            var sb = new StringBuilder(base.GetDebugReport());
            sb.AppendLine();
            if (GraphicObject != null)
            {
                for (int i = 0; i < GraphicObject.InputConnectors.Count; i++)
                {
                    var s = GetInletMaterialStream(i);
                    if (s != null) sb.AppendLine(StreamLine("Inlet " + (i + 1), s));
                }
                for (int i = 0; i < GraphicObject.OutputConnectors.Count; i++)
                {
                    var s = GetOutletMaterialStream(i);
                    if (s != null) sb.AppendLine(StreamLine("Outlet " + (i + 1), s));
                }
                var e = Energy(out bool o);
                if (e != null) sb.AppendLine(string.Format(CultureInfo.InvariantCulture, "Energy stream {0}: {1:G6} {2}", e.ToString(),
                    UnitsConverter.ConvertFromSI(Units.heatflow, e.EnergyFlow.GetValueOrDefault()), Units.heatflow));
            }
            return sb.ToString();
        }

        // ---- flashes with this object's property package ----

        protected PropertyPackage PP
        {
            get
            {
                var pp = PropertyPackage;
                if (pp == null) throw new UnitOperationCalculationException("No property package is available.");
                return pp;
            }
        }

        protected void FlashPT(MaterialStream s, double t, double p) { Str.FlashPT(PP, s, t, p); }

        /// <summary>P (Pa) and specific enthalpy (J/kg).</summary>
        protected void FlashPH(MaterialStream s, double p, double h) { Str.FlashPH(PP, s, p, h); }

        /// <summary>P (Pa) and specific entropy (J/[kg.K]).</summary>
        protected void FlashPS(MaterialStream s, double p, double sp) { Str.FlashPS(PP, s, p, sp); }

        protected void FlashPVF(MaterialStream s, double p, double vf) { Str.FlashPVF(PP, s, p, vf); }

        protected void FlashTVF(MaterialStream s, double t, double vf) { Str.FlashTVF(PP, s, t, vf); }

        /// <summary>A detached stream with this object's package (a copy of template if given).</summary>
        protected MaterialStream Scratch(MaterialStream template = null)
        {
            var s = new MaterialStream("", "");
            s.SetFlowsheet(GetFlowsheet());
            s.PropertyPackage = PP;
            if (template != null) s.CopyFrom(template); else s.SyncCompounds();
            return s;
        }

        // ---- numeric helpers ----

        /// <summary>Secant iteration for f(x) = 0 from x0, x1.</summary>
        public static double Secant(Func<double, double> f, double x0, double x1, double tol, int maxit = 50)
        {
            double f0 = f(x0), f1 = f(x1);
            for (int i = 0; i < maxit; i++)
            {
                if (Math.Abs(f1) <= tol) return x1;
                if (f1 == f0) break;
                var x2 = x1 - f1 * (x1 - x0) / (f1 - f0);
                x0 = x1; f0 = f1;
                x1 = x2; f1 = f(x1);
            }
            if (Math.Abs(f1) <= tol * 10) return x1;
            throw new GeneralDivergenceException("The iteration did not converge (residual " + f1.ToString("G4", CultureInfo.InvariantCulture) + ").");
        }

        /// <summary>Bisection for f(x) = 0 on [a, b] where f changes sign.</summary>
        public static double Bisect(Func<double, double> f, double a, double b, double tol, int maxit = 100)
        {
            double fa = f(a), fb = f(b);
            if (fa == 0) return a;
            if (fb == 0) return b;
            if (Math.Sign(fa) == Math.Sign(fb)) throw new UnitOperationCalculationException("The solution is outside the search interval.");
            for (int i = 0; i < maxit; i++)
            {
                var m = 0.5 * (a + b);
                var fm = f(m);
                if (Math.Abs(fm) <= tol || Math.Abs(b - a) <= tol * Math.Max(1.0, Math.Abs(m)) * 1e-3) return m;
                if (Math.Sign(fm) == Math.Sign(fa)) { a = m; fa = fm; } else { b = m; fb = fm; }
            }
            return 0.5 * (a + b);
        }
    }

    /// <summary>
    /// Stream helpers in J-based SI (enthalpy J/kg, entropy J/[kg.K], flows kg/s and mol/s); the
    /// streams themselves store kJ/kg and kJ/[kg.K].
    /// </summary>
    public static class Str
    {
        public const int Mixture = 0, Liquid = 1, Vapor = 2, Liquid1 = 3, Liquid2 = 4, Solid = 7;

        private static PhaseProperties P0(MaterialStream s) { return s.Phases[0].Properties; }

        public static double T(MaterialStream s) { return P0(s).temperature.GetValueOrDefault(); }
        public static double P(MaterialStream s) { return P0(s).pressure.GetValueOrDefault(); }
        public static double H(MaterialStream s) { return P0(s).enthalpy.GetValueOrDefault() * 1000.0; }
        public static double S(MaterialStream s) { return P0(s).entropy.GetValueOrDefault() * 1000.0; }
        public static double W(MaterialStream s) { return P0(s).massflow.GetValueOrDefault(); }
        public static double F(MaterialStream s) { return P0(s).molarflow.GetValueOrDefault(); }
        public static double VF(MaterialStream s) { return s.Phases[Vapor].Properties.molarfraction.GetValueOrDefault(); }

        public static double Vdot(MaterialStream s)
        {
            var v = P0(s).volumetric_flow.GetValueOrDefault();
            if (v > 0) return v;
            var rho = P0(s).density.GetValueOrDefault();
            return rho > 0 ? W(s) / rho : 0.0;
        }

        public static double Rho(MaterialStream s)
        {
            var rho = P0(s).density.GetValueOrDefault();
            if (rho > 0) return rho;
            var v = P0(s).volumetric_flow.GetValueOrDefault();
            return v > 0 ? W(s) / v : 0.0;
        }

        /// <summary>Mixture viscosity: the liquid's when liquid is present, else the vapour's (Pa.s).</summary>
        public static double Mu(MaterialStream s)
        {
            var m = P0(s).viscosity.GetValueOrDefault();
            if (m > 0) return m;
            var ml = s.Phases[Liquid].Properties.viscosity.GetValueOrDefault();
            var mv = s.Phases[Vapor].Properties.viscosity.GetValueOrDefault();
            return VF(s) < 1 && ml > 0 ? ml : mv;
        }

        /// <summary>Overall compound molar flows, mol/s.</summary>
        public static Dictionary<string, double> Moles(MaterialStream s) { return PhaseMoles(s, Mixture); }

        public static Dictionary<string, double> PhaseMoles(MaterialStream s, int phase)
        {
            var d = new Dictionary<string, double>();
            if (!s.Phases.ContainsKey(phase)) return d;
            var ph = s.Phases[phase];
            var f = ph.Properties.molarflow.GetValueOrDefault();
            if (phase != Mixture && !ph.Properties.molarflow.HasValue)
            {
                var frac = ph.Properties.molarfraction.GetValueOrDefault();
                f = frac * F(s);
            }
            foreach (var c in ph.Compounds) d[c.Key] = f * c.Value.MoleFraction.GetValueOrDefault();
            return d;
        }

        /// <summary>Molecular weight of a compound, kg/kmol.</summary>
        public static double MW(MaterialStream s, string comp)
        {
            return s.Phases[0].Compounds.TryGetValue(comp, out var c) && c.ConstantProperties != null ? c.ConstantProperties.Molar_Weight : 0.0;
        }

        public static Dictionary<string, double> Sum(IEnumerable<Dictionary<string, double>> list)
        {
            var d = new Dictionary<string, double>();
            foreach (var m in list)
                foreach (var kv in m) d[kv.Key] = (d.TryGetValue(kv.Key, out var v) ? v : 0.0) + kv.Value;
            return d;
        }

        public static Dictionary<string, double> Scale(Dictionary<string, double> n, double f)
        {
            return n.ToDictionary(kv => kv.Key, kv => kv.Value * f);
        }

        /// <summary>Sets the overall composition and flows from compound molar flows (mol/s).</summary>
        public static void SetMoles(MaterialStream s, Dictionary<string, double> n)
        {
            s.SyncCompounds();
            var comps = s.Phases[0].Compounds;
            double tot = comps.Keys.Sum(k => n.TryGetValue(k, out var v) ? Math.Max(0, v) : 0.0);
            if (tot > 0)
                foreach (var c in comps) c.Value.MoleFraction = (n.TryGetValue(c.Key, out var v) ? Math.Max(0, v) : 0.0) / tot;
            else if (comps.Values.Sum(c => c.MoleFraction.GetValueOrDefault()) <= 0)
                foreach (var c in comps.Values) c.MoleFraction = 1.0 / comps.Count;
            double mw = comps.Values.Sum(c => c.MoleFraction.GetValueOrDefault() * (c.ConstantProperties != null ? c.ConstantProperties.Molar_Weight : 0.0));
            foreach (var c in comps.Values)
                c.MassFraction = mw > 0 ? c.MoleFraction.GetValueOrDefault() * c.ConstantProperties.Molar_Weight / mw : 0.0;
            var p0 = s.Phases[0].Properties;
            p0.molarflow = tot;
            p0.massflow = tot * mw / 1000.0;
            p0.volumetric_flow = null;
        }

        private static void Run(PropertyPackage pp, MaterialStream s, StreamSpec spec)
        {
            if (pp == null) throw new UnitOperationCalculationException("No property package is available.");
            pp.CurrentMaterialStream = s;
            pp.CalculateStream(s, spec);
            s.Calculated = true;
            s.ErrorMessage = "";
        }

        public static void FlashPT(PropertyPackage pp, MaterialStream s, double t, double p)
        {
            P0(s).temperature = t; P0(s).pressure = p;
            Run(pp, s, StreamSpec.Pressure_and_Temperature);
        }

        public static void FlashPH(PropertyPackage pp, MaterialStream s, double p, double h)
        {
            P0(s).pressure = p; P0(s).enthalpy = h / 1000.0;
            Run(pp, s, StreamSpec.Pressure_and_Enthalpy);
        }

        public static void FlashPS(PropertyPackage pp, MaterialStream s, double p, double sp)
        {
            P0(s).pressure = p; P0(s).entropy = sp / 1000.0;
            Run(pp, s, StreamSpec.Pressure_and_Entropy);
        }

        public static void FlashPVF(PropertyPackage pp, MaterialStream s, double p, double vf)
        {
            P0(s).pressure = p; s.Phases[Vapor].Properties.molarfraction = vf;
            Run(pp, s, StreamSpec.Pressure_and_VaporFraction);
        }

        public static void FlashTVF(PropertyPackage pp, MaterialStream s, double t, double vf)
        {
            P0(s).temperature = t; s.Phases[Vapor].Properties.molarfraction = vf;
            Run(pp, s, StreamSpec.Temperature_and_VaporFraction);
        }
    }
}
