// Engine stand-in: vessel (flash drum), compound separator, solids separator and recycle block.
using System;
using System.Collections.Generic;
using System.Linq;
using PortableDTL.DTL.SimulationObjects.Streams;
using PortableDTL.UnitOperations.Auxiliary;
using PortableSharedClasses.SystemsOfUnits;
using PortableSharedClasses.Exceptions;

namespace PortableDTL.UnitOperations.Auxiliary
{
    /// <summary>Kind of a compound separation spec (editor positions 0..3).</summary>
    public enum SeparationSpec { Fraction, MolarFlow, Percent, MassFlow }

    /// <summary>How much of one compound goes to the specified outlet of a compound separator.</summary>
    public class ComponentSeparationSpec
    {
        public ComponentSeparationSpec() { }

        public ComponentSeparationSpec(string compID, SeparationSpec sepSpec, double specValue, string specUnit)
        {
            ComponentID = compID;
            SepSpec = sepSpec;
            SpecValue = specValue;
            SpecUnit = specUnit;
        }

        public string ComponentID { get; set; } = "";
        public SeparationSpec SepSpec { get; set; } = SeparationSpec.Fraction;
        public double SpecValue { get; set; }
        public string SpecUnit { get; set; } = "%";
    }
}

namespace PortableDTL.UnitOperations
{
    /// <summary>Flash drum: mixes its feeds, flashes them and sends vapour to outlet 1 and liquid (with solids) to outlet 2.</summary>
    public class Separator : UnitOpBase
    {
        public Separator() { }

        public Separator(string name, string description) : base(name, description) { }

        public bool OverrideP { get; set; }

        public double FlashPressure { get; set; } = 101325;

        public bool OverrideT { get; set; }

        public double FlashTemperature { get; set; } = 298.15;

        /// <summary>Heat added to reach the separation temperature, W.</summary>
        public double DeltaQ { get; set; }

        protected override void DefineProperties(List<Prop> l)
        {
            l.Add(P("PROP_SV_0", u => u.pressure, () => FlashPressure, v => FlashPressure = v));
            l.Add(P("PROP_SV_1", u => u.temperature, () => FlashTemperature, v => FlashTemperature = v));
        }

        public override void Calculate(object args = null)
        {
            var ins = Inlets();
            if (ins.Count == 0) throw new UnitOperationCalculationException("No inlet stream is connected.");
            var moles = Str.Sum(ins.Select(Str.Moles));
            double w = ins.Sum(Str.W), h = ins.Sum(s => Str.W(s) * Str.H(s));
            double p = OverrideP ? FlashPressure : ins.Min(Str.P);
            var mix = Scratch();
            Str.SetMoles(mix, moles);
            if (OverrideT || w <= 0) FlashPT(mix, OverrideT ? FlashTemperature : ins.Average(Str.T), p);
            else FlashPH(mix, p, h / w);
            double t = Str.T(mix);
            FlashPressure = p;
            FlashTemperature = t;
            var vap = Str.PhaseMoles(mix, Str.Vapor);
            var liq = Str.Sum(new[] { Str.PhaseMoles(mix, Str.Liquid), Str.PhaseMoles(mix, Str.Solid) });
            var ov = GetOutletMaterialStream(0);
            var ol = GetOutletMaterialStream(1);
            if (ov == null && vap.Values.Sum() > 1e-12) throw new UnitOperationCalculationException("The vapour outlet is not connected.");
            if (ol == null && liq.Values.Sum() > 1e-12) throw new UnitOperationCalculationException("The liquid outlet is not connected.");
            double hout = 0;
            if (ov != null) { Str.SetMoles(ov, vap.Values.Sum() > 0 ? vap : moles.ToDictionary(k => k.Key, k => 0.0)); FlashPT(ov, t, p); hout += Str.W(ov) * Str.H(ov); }
            if (ol != null) { Str.SetMoles(ol, liq.Values.Sum() > 0 ? liq : moles.ToDictionary(k => k.Key, k => 0.0)); FlashPT(ol, t, p); hout += Str.W(ol) * Str.H(ol); }
            DeltaQ = hout - h;
            SetEnergy(DeltaQ);
            Calculated = true;
        }
    }

    /// <summary>Sends a specified amount of each compound to one outlet and the rest to the other, at feed T and P.</summary>
    public class ComponentSeparator : UnitOpBase
    {
        public ComponentSeparator() { }

        public ComponentSeparator(string name, string description) : base(name, description) { }

        /// <summary>Outlet (0 or 1) the specs refer to.</summary>
        public byte SpecifiedStreamIndex { get; set; }

        public Dictionary<string, ComponentSeparationSpec> ComponentSepSpecs { get; set; } = new Dictionary<string, ComponentSeparationSpec>();

        /// <summary>Outlet minus inlet enthalpy flow, W.</summary>
        public double EnergyImb { get; set; }

        protected override void DefineProperties(List<Prop> l)
        {
            l.Add(P("PROP_CS_0", u => u.heatflow, () => EnergyImb));
        }

        public override void Calculate(object args = null)
        {
            var ins = Inlets();
            if (ins.Count == 0) throw new UnitOperationCalculationException("No inlet stream is connected.");
            var os = Outlet(SpecifiedStreamIndex == 0 ? 0 : 1);
            var oo = Outlet(SpecifiedStreamIndex == 0 ? 1 : 0);
            var n = Str.Sum(ins.Select(Str.Moles));
            double hin = ins.Sum(s => Str.W(s) * Str.H(s)), w = ins.Sum(Str.W);
            double p = ins.Min(Str.P), t;
            if (ins.Count == 1) t = Str.T(ins[0]);
            else
            {
                var mix = Scratch();
                Str.SetMoles(mix, n);
                if (w > 0) FlashPH(mix, p, hin / w); else FlashPT(mix, ins.Average(Str.T), p);
                t = Str.T(mix);
            }
            var ns = new Dictionary<string, double>();
            var no = new Dictionary<string, double>();
            foreach (var kv in n)
            {
                double fin = kv.Value, x = 0;
                if (ComponentSepSpecs.TryGetValue(kv.Key, out var cs))
                {
                    switch (cs.SepSpec)
                    {
                        case SeparationSpec.Fraction:
                            x = fin * (cs.SpecUnit != null && cs.SpecUnit.Contains("%") ? cs.SpecValue / 100.0 : cs.SpecValue);
                            break;
                        case SeparationSpec.Percent:
                            x = fin * cs.SpecValue / 100.0;
                            break;
                        case SeparationSpec.MolarFlow:
                            x = Flow(cs, "mol/s");
                            break;
                        case SeparationSpec.MassFlow:
                            var mw = Str.MW(ins[0], kv.Key);
                            x = mw > 0 ? Flow(cs, "kg/s") / (mw / 1000.0) : 0;
                            break;
                    }
                }
                if (x < 0 || x > fin * (1 + 1e-9) + 1e-12) throw new UnitOperationCalculationException("The separation spec of " + kv.Key + " is outside 0..feed flow.");
                x = Math.Min(x, fin);
                ns[kv.Key] = x;
                no[kv.Key] = fin - x;
            }
            Str.SetMoles(os, ns);
            FlashPT(os, t, p);
            Str.SetMoles(oo, no);
            FlashPT(oo, t, p);
            EnergyImb = Str.W(os) * Str.H(os) + Str.W(oo) * Str.H(oo) - hin;
            SetEnergy(EnergyImb);
            Calculated = true;
        }

        /// <summary>The spec value in SI; a unit that is not a flow unit is taken as SI already.</summary>
        private static double Flow(ComponentSeparationSpec cs, string si)
        {
            var u = cs.SpecUnit ?? "";
            if (u == "" || u.Contains("%")) return cs.SpecValue;
            try { return UnitsConverter.ConvertToSI(u, cs.SpecValue); } catch (Exception) { return cs.SpecValue; }
        }
    }

    /// <summary>Splits solids to outlet 1 and fluids to outlet 2 with the given efficiencies (%).</summary>
    public class SolidsSeparator : UnitOpBase
    {
        public SolidsSeparator() { }

        public SolidsSeparator(string name, string description) : base(name, description) { }

        /// <summary>Share of the solids sent to the solids outlet, %.</summary>
        public double SeparationEfficiency { get; set; } = 100.0;

        /// <summary>Share of the fluids sent to the fluids outlet, %.</summary>
        public double LiquidSeparationEfficiency { get; set; } = 100.0;

        protected override void DefineProperties(List<Prop> l)
        {
            l.Add(P("PROP_SS_0", null, () => SeparationEfficiency, v => SeparationEfficiency = v));
            l.Add(P("PROP_SS_1", null, () => LiquidSeparationEfficiency, v => LiquidSeparationEfficiency = v));
        }

        public override void Calculate(object args = null)
        {
            var inl = Inlet(0);
            var osol = Outlet(0);
            var oflu = Outlet(1);
            double es = SeparationEfficiency / 100.0, el = LiquidSeparationEfficiency / 100.0;
            var n = Str.Moles(inl);
            var sol = Str.PhaseMoles(inl, Str.Solid);
            var a = new Dictionary<string, double>();
            var b = new Dictionary<string, double>();
            foreach (var kv in n)
            {
                double s = Math.Min(kv.Value, sol.TryGetValue(kv.Key, out var v) ? v : 0.0), f = kv.Value - s;
                a[kv.Key] = s * es + f * (1 - el);
                b[kv.Key] = s * (1 - es) + f * el;
            }
            double t = Str.T(inl), p = Str.P(inl);
            Str.SetMoles(osol, a);
            FlashPT(osol, t, p);
            Str.SetMoles(oflu, b);
            FlashPT(oflu, t, p);
            Calculated = true;
        }
    }

    /// <summary>
    /// Tear block: copies its inlet to its outlet and reports how much the outlet moved, so the
    /// flowsheet solver can iterate until Converged.
    /// </summary>
    public class Recycle : UnitOpBase
    {
        public Recycle() { }

        public Recycle(string name, string description) : base(name, description) { }

        public int MaximumIterations { get; set; } = 50;

        /// <summary>Convergence tolerances: K, Pa and relative mass flow.</summary>
        public double TemperatureTolerance { get; set; } = 0.01;
        public double PressureTolerance { get; set; } = 1.0;
        public double MassFlowTolerance { get; set; } = 1e-5;

        /// <summary>Change of the outlet in the last pass (K, Pa, kg/s).</summary>
        public double ErrorT { get; set; }
        public double ErrorP { get; set; }
        public double ErrorW { get; set; }

        public bool Converged { get; set; }

        public int IterationsTaken { get; set; }

        protected override void DefineProperties(List<Prop> l)
        {
            l.Add(P("PROP_RY_0", null, () => MaximumIterations, v => MaximumIterations = (int)v));
            l.Add(P("PROP_RY_1", u => u.deltaT, () => TemperatureTolerance, v => TemperatureTolerance = v));
            l.Add(P("PROP_RY_2", u => u.deltaP, () => PressureTolerance, v => PressureTolerance = v));
            l.Add(P("PROP_RY_3", null, () => MassFlowTolerance, v => MassFlowTolerance = v));
            l.Add(P("PROP_RY_4", u => u.deltaT, () => ErrorT));
            l.Add(P("PROP_RY_5", u => u.deltaP, () => ErrorP));
            l.Add(P("PROP_RY_6", u => u.massflow, () => ErrorW));
        }

        /// <summary>Forgets the iteration history (call before a new solve).</summary>
        public void ResetIterations()
        {
            IterationsTaken = 0;
            Converged = false;
        }

        public override void Calculate(object args = null)
        {
            var inl = Inlet(0);
            var outl = Outlet(0);
            double t0 = Str.T(outl), p0 = Str.P(outl), w0 = Str.W(outl);
            var n0 = Str.Moles(outl);
            Str.SetMoles(outl, Str.Moles(inl));
            FlashPT(outl, Str.T(inl), Str.P(inl));
            ErrorT = Str.T(outl) - t0;
            ErrorP = Str.P(outl) - p0;
            ErrorW = Str.W(outl) - w0;
            var n1 = Str.Moles(outl);
            double f = Math.Max(Str.F(outl), 1e-12);
            double dn = n1.Count == 0 ? 0 : n1.Keys.Max(k => Math.Abs(n1[k] - (n0.TryGetValue(k, out var v) ? v : 0.0))) / f;
            IterationsTaken++;
            Converged = Math.Abs(ErrorT) <= TemperatureTolerance && Math.Abs(ErrorP) <= PressureTolerance &&
                        Math.Abs(ErrorW) <= MassFlowTolerance * Math.Max(Str.W(outl), 1e-12) && dn <= MassFlowTolerance;
            Calculated = true;
        }
    }
}
