// Engine stand-in: mixer, splitter, heater/cooler, pump, compressor/expander and valve. Each does
// its mass and energy balance and flashes its outlet stream(s) with the property package.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using PortableDTL.DTL.SimulationObjects.Streams;
using PortableSharedClasses.Exceptions;

namespace PortableDTL.UnitOperations
{
    public class Mixer : UnitOpBase
    {
        public enum PressureBehavior { Minimum, Average, Maximum }

        public Mixer() { }

        public Mixer(string name, string description) : base(name, description) { }

        public PressureBehavior PressureCalculation { get; set; } = PressureBehavior.Minimum;

        public override void Calculate(object args = null)
        {
            var ins = Inlets();
            if (ins.Count == 0) throw new UnitOperationCalculationException("No inlet stream is connected.");
            var outl = Outlet(0);
            var moles = Str.Sum(ins.Select(Str.Moles));
            double w = ins.Sum(Str.W), h = ins.Sum(s => Str.W(s) * Str.H(s));
            var ps = ins.Select(Str.P).ToList();
            double p = PressureCalculation == PressureBehavior.Minimum ? ps.Min() : PressureCalculation == PressureBehavior.Maximum ? ps.Max() : ps.Average();
            Str.SetMoles(outl, moles);
            if (w > 0) FlashPH(outl, p, h / w); else FlashPT(outl, ins.Average(Str.T), p);
            Calculated = true;
        }
    }

    public class Splitter : UnitOpBase
    {
        public enum OpMode { Ratio, MassFlowBasis, MolarFlowBasis }

        public Splitter() { }

        public Splitter(string name, string description) : base(name, description) { }

        public OpMode OperationMode { get; set; } = OpMode.Ratio;

        /// <summary>Split fractions of outlets 1..3 (the last connected outlet takes the remainder).</summary>
        public List<double> Ratios { get; set; } = new List<double> { 0.5, 0.5, 0.0 };

        /// <summary>Flow of outlet 1 (kg/s or mol/s by OperationMode).</summary>
        public double StreamFlowSpec { get; set; }

        /// <summary>Flow of outlet 2 when three outlets are connected.</summary>
        public double Stream2FlowSpec { get; set; }

        protected override void DefineProperties(List<Prop> l)
        {
            Func<PortableInterfaces.IUnitsOfMeasure, string> u = su => OperationMode == OpMode.MassFlowBasis ? su.massflow : su.molarflow;
            l.Add(P("PROP_SP_1", u, () => StreamFlowSpec, v => StreamFlowSpec = v));
            l.Add(P("PROP_SP_2", u, () => Stream2FlowSpec, v => Stream2FlowSpec = v));
        }

        public override void Calculate(object args = null)
        {
            var inl = Inlet(0);
            var idx = new List<int>();
            for (int i = 0; i < 3; i++) if (GetOutletMaterialStream(i) != null) idx.Add(i);
            if (idx.Count == 0) throw new UnitOperationCalculationException("No outlet stream is connected.");
            while (Ratios.Count < 3) Ratios.Add(0.0);
            double total = OperationMode == OpMode.MassFlowBasis ? Str.W(inl) : Str.F(inl);
            var frac = new double[3];
            double used = 0;
            for (int k = 0; k < idx.Count - 1; k++)
            {
                double f;
                if (OperationMode == OpMode.Ratio) f = Ratios[idx[k]];
                else
                {
                    var spec = k == 0 ? StreamFlowSpec : Stream2FlowSpec;
                    f = total > 0 ? spec / total : 0;
                }
                if (f < 0) throw new UnitOperationCalculationException("Negative split specification.");
                frac[idx[k]] = f;
                used += f;
            }
            if (used > 1 + 1e-9) throw new UnitOperationCalculationException("The specified split exceeds the inlet flow.");
            frac[idx[idx.Count - 1]] = Math.Max(0, 1 - used);
            var n = Str.Moles(inl);
            double t = Str.T(inl), p = Str.P(inl);
            foreach (var i in idx)
            {
                Ratios[i] = frac[i];
                var o = GetOutletMaterialStream(i);
                Str.SetMoles(o, Str.Scale(n, frac[i]));
                FlashPT(o, t, p);
            }
            Calculated = true;
        }
    }

    public class HeaterCooler : UnitOpBase
    {
        /// <summary>OutletTemperature: duty from T; HeatAdded: T from duty; DeltaP: outlet vapour fraction given, duty computed.</summary>
        public enum CalculationMode { OutletTemperature, DeltaP, HeatAdded }

        public HeaterCooler() { }

        public HeaterCooler(string name, string description) : base(name, description) { }

        public CalculationMode CalcMode { get; set; } = CalculationMode.OutletTemperature;

        protected override string ModeDescription { get { return "Outlet temperature: the duty is calculated. Heat added: the outlet temperature is calculated. Pressure drop: the outlet is brought to the given vapour fraction at the reduced pressure and the duty is calculated."; } }

        public double DeltaP { get; set; }

        public double OutletTemperature { get; set; } = 298.15;

        /// <summary>Heat added (+) or removed (-), W.</summary>
        public double DeltaQ { get; set; }

        /// <summary>Efficiency, %.</summary>
        public double Eficiencia { get; set; } = 100.0;

        public double OutletVaporFraction { get; set; }

        public double DeltaT { get; set; }

        protected override void DefineProperties(List<Prop> l)
        {
            const string k = "PROP_HT_";
            l.Add(P(k + "0", u => u.deltaP, () => DeltaP, v => DeltaP = v));
            l.Add(P(k + "1", u => u.temperature, () => OutletTemperature, v => OutletTemperature = v));
            l.Add(P(k + "2", u => u.heatflow, () => DeltaQ, v => DeltaQ = v));
            l.Add(P(k + "3", null, () => Eficiencia, v => Eficiencia = v));
            l.Add(P(k + "4", null, () => OutletVaporFraction, v => OutletVaporFraction = v));
            l.Add(P(k + "5", u => u.deltaT, () => DeltaT));
        }

        public override void Calculate(object args = null)
        {
            var inl = Inlet(0);
            var outl = Outlet(0);
            double w = Str.W(inl), h1 = Str.H(inl), p2 = Str.P(inl) - DeltaP;
            double eff = Eficiencia > 0 ? Eficiencia / 100.0 : 1.0;
            Str.SetMoles(outl, Str.Moles(inl));
            switch (CalcMode)
            {
                case CalculationMode.OutletTemperature:
                    FlashPT(outl, OutletTemperature, p2);
                    DeltaQ = w * (Str.H(outl) - h1) / eff;
                    break;
                case CalculationMode.HeatAdded:
                    if (w <= 0) FlashPT(outl, Str.T(inl), p2);
                    else FlashPH(outl, p2, h1 + DeltaQ * eff / w);
                    break;
                default:
                    FlashPVF(outl, p2, Math.Max(0, Math.Min(1, OutletVaporFraction)));
                    DeltaQ = w * (Str.H(outl) - h1) / eff;
                    break;
            }
            OutletTemperature = Str.T(outl);
            OutletVaporFraction = Str.VF(outl);
            DeltaT = OutletTemperature - Str.T(inl);
            SetEnergy(DeltaQ);
            Calculated = true;
        }
    }

    public class Pump : UnitOpBase
    {
        public enum CalculationMode { Power, Delta_P, Efficiency, OutletPressure }

        public Pump() { }

        public Pump(string name, string description) : base(name, description) { }

        public CalculationMode CalcMode { get; set; } = CalculationMode.Delta_P;

        protected override string ModeDescription { get { return "Pressure increase or outlet pressure: the power follows from the volumetric flow and the efficiency. Power: the pressure increase is calculated. Efficiency: calculated from the pressure increase and the power."; } }

        /// <summary>Pressure increase, Pa.</summary>
        public double DeltaP { get; set; }

        public double Pout { get; set; } = 101325;

        /// <summary>Efficiency, %.</summary>
        public double Eficiencia { get; set; } = 75.0;

        /// <summary>Power, W.</summary>
        public double DeltaQ { get; set; }

        public double DeltaT { get; set; }

        protected override void DefineProperties(List<Prop> l)
        {
            l.Add(P("PROP_PU_0", u => u.deltaP, () => DeltaP, v => DeltaP = v));
            l.Add(P("PROP_PU_1", null, () => Eficiencia, v => Eficiencia = v));
            l.Add(P("PROP_PU_2", u => u.heatflow, () => DeltaQ, v => DeltaQ = v));
            l.Add(P("PROP_PU_3", u => u.pressure, () => Pout, v => Pout = v));
        }

        public override void Calculate(object args = null)
        {
            var inl = Inlet(0);
            var outl = Outlet(0);
            double w = Str.W(inl), p1 = Str.P(inl), h1 = Str.H(inl);
            double vdot = Str.Vdot(inl);
            double eff = Eficiencia > 0 ? Eficiencia / 100.0 : 1.0;
            switch (CalcMode)
            {
                case CalculationMode.Delta_P:
                    DeltaQ = vdot * DeltaP / eff;
                    break;
                case CalculationMode.OutletPressure:
                    DeltaP = Pout - p1;
                    DeltaQ = vdot * DeltaP / eff;
                    break;
                case CalculationMode.Power:
                    if (vdot <= 0) throw new UnitOperationCalculationException("The inlet has no volumetric flow.");
                    DeltaP = DeltaQ * eff / vdot;
                    break;
                case CalculationMode.Efficiency:
                    if (DeltaQ <= 0) throw new UnitOperationCalculationException("The power must be positive to calculate the efficiency.");
                    Eficiencia = vdot * DeltaP / DeltaQ * 100.0;
                    break;
            }
            Pout = p1 + DeltaP;
            if (Pout <= 0) throw new UnitOperationCalculationException("The outlet pressure is not positive.");
            Str.SetMoles(outl, Str.Moles(inl));
            if (w > 0) FlashPH(outl, Pout, h1 + DeltaQ / w); else FlashPT(outl, Str.T(inl), Pout);
            DeltaT = Str.T(outl) - Str.T(inl);
            SetEnergy(DeltaQ);
            Calculated = true;
        }
    }

    public class AdiabaticExpanderCompressor : UnitOpBase
    {
        public enum CalculationMode { OutletPressure, DeltaP, DeltaT, PowerGenerated }

        public enum ProcessPathType { Adiabatic, Polytropic }

        public AdiabaticExpanderCompressor() { }

        public AdiabaticExpanderCompressor(string name, string description) : base(name, description) { }

        public CalculationMode CalcMode { get; set; } = CalculationMode.DeltaP;

        protected override string ModeDescription { get { return "Outlet pressure or pressure change given: the power is calculated. Temperature change or power given: the outlet pressure is found by iteration (the sign of the pressure change chooses compression or expansion)."; } }

        public ProcessPathType ProcessPath { get; set; } = ProcessPathType.Adiabatic;

        /// <summary>Pressure change, Pa: positive compresses, negative expands.</summary>
        public double DeltaP { get; set; }

        public double OutletPressure { get; set; } = 101325;

        public double DeltaT { get; set; }

        /// <summary>Power required (compression) or generated (expansion), W, positive.</summary>
        public double DeltaQ { get; set; }

        public double AdiabaticEfficiency { get; set; } = 75.0;

        public double PolytropicEfficiency { get; set; } = 75.0;

        public double AdiabaticHead { get; set; }

        public double PolytropicHead { get; set; }

        protected override void DefineProperties(List<Prop> l)
        {
            const string k = "PROP_CO_";
            l.Add(P(k + "0", u => u.deltaP, () => DeltaP, v => DeltaP = v));
            l.Add(P(k + "1", null, () => AdiabaticEfficiency, v => AdiabaticEfficiency = v));
            l.Add(P(k + "2", u => u.heatflow, () => DeltaQ, v => DeltaQ = v));
            l.Add(P(k + "3", u => u.pressure, () => OutletPressure, v => OutletPressure = v));
            l.Add(P(k + "4", u => u.deltaT, () => DeltaT, v => DeltaT = v));
        }

        private const double g = 9.80665;

        /// <summary>Actual and isentropic specific enthalpy changes for an outlet pressure.</summary>
        private void Work(MaterialStream inl, MaterialStream scratch, double p2, out double dh, out double dhs)
        {
            double p1 = Str.P(inl);
            FlashPS(scratch, p2, Str.S(inl));
            dhs = Str.H(scratch) - Str.H(inl);
            double eta = (ProcessPath == ProcessPathType.Adiabatic ? AdiabaticEfficiency : PolytropicEfficiency) / 100.0;
            if (eta <= 0) eta = 1.0;
            dh = p2 >= p1 ? dhs / eta : dhs * eta;
        }

        public override void Calculate(object args = null)
        {
            var inl = Inlet(0);
            var outl = Outlet(0);
            double w = Str.W(inl), p1 = Str.P(inl), t1 = Str.T(inl), h1 = Str.H(inl);
            var scratch = Scratch(inl);
            double dh, dhs, p2;
            switch (CalcMode)
            {
                case CalculationMode.OutletPressure:
                    p2 = OutletPressure;
                    break;
                case CalculationMode.DeltaP:
                    p2 = p1 + DeltaP;
                    break;
                case CalculationMode.DeltaT:
                    {
                        var tgt = t1 + DeltaT;
                        Func<double, double> f = p =>
                        {
                            Work(inl, scratch, p, out var a, out var b);
                            FlashPH(scratch, p, h1 + a);
                            return Str.T(scratch) - tgt;
                        };
                        p2 = DeltaT >= 0 ? Secant(f, p1 * 1.5, p1 * 2.0, 1e-4) : Secant(f, p1 * 0.8, p1 * 0.6, 1e-4);
                        break;
                    }
                default:
                    {
                        if (w <= 0) throw new UnitOperationCalculationException("No flow to calculate the outlet pressure from the power.");
                        double sign = DeltaP >= 0 ? 1 : -1;
                        Func<double, double> f = p =>
                        {
                            Work(inl, scratch, p, out var a, out var b);
                            return (w * a - sign * DeltaQ) / Math.Max(1.0, Math.Abs(DeltaQ));
                        };
                        p2 = sign > 0 ? Secant(f, p1 * 1.5, p1 * 2.0, 1e-7) : Secant(f, p1 * 0.8, p1 * 0.6, 1e-7);
                        break;
                    }
            }
            if (p2 <= 0) throw new UnitOperationCalculationException("The outlet pressure is not positive.");
            Work(inl, scratch, p2, out dh, out dhs);
            Str.SetMoles(outl, Str.Moles(inl));
            FlashPH(outl, p2, h1 + dh);
            OutletPressure = p2;
            DeltaP = p2 - p1;
            DeltaT = Str.T(outl) - t1;
            DeltaQ = Math.Abs(w * dh);
            double etap = PolytropicEfficiency > 0 ? PolytropicEfficiency / 100.0 : 1.0;
            AdiabaticHead = Math.Abs(dhs) / g;
            PolytropicHead = (p2 >= p1 ? Math.Abs(dh) * etap : Math.Abs(dh) / etap) / g;
            SetEnergy(w * dh);
            Calculated = true;
        }
    }

    public class Valve : UnitOpBase
    {
        /// <summary>Cv, Cg and OpeningPercent compute the pressure drop from Kv (liquid sizing equation).</summary>
        public enum CalculationMode { DELTA_P, OUTLET_PRESSURE, Cv, Cg, OpeningPercent }

        public Valve() { }

        public Valve(string name, string description) : base(name, description) { }

        public CalculationMode CalcMode { get; set; } = CalculationMode.DELTA_P;

        protected override string ModeDescription { get { return "Isenthalpic expansion to the given outlet pressure or pressure drop, or with the pressure drop from Kv (Kv modes) or from Kv(max) and the opening: dP (bar) = SG (Q (m3/h) / Kv)^2."; } }

        public double OutletPressure { get; set; } = 101325;

        public double DeltaP { get; set; }

        /// <summary>Kv at full opening, m3/h at 1 bar pressure drop (water).</summary>
        public double Kv { get; set; } = 100;

        public bool EnableOpeningKvRelationship { get; set; }

        /// <summary>Kv/Kvmax (%) as an expression of the opening OP (%).</summary>
        public string PercentOpeningVersusPercentKvExpression { get; set; } = "OP";

        public double OpeningPct { get; set; } = 50;

        public double DeltaT { get; set; }

        public double OutletTemperature { get; set; }

        protected override void DefineProperties(List<Prop> l)
        {
            l.Add(P("PROP_VA_0", u => u.pressure, () => OutletPressure, v => OutletPressure = v));
            l.Add(P("PROP_VA_1", u => u.deltaP, () => DeltaP, v => DeltaP = v));
            l.Add(P("PROP_VA_2", u => u.deltaT, () => DeltaT));
            l.Add(P("PROP_VA_3", null, () => Kv, v => Kv = v));
            l.Add(P("PROP_VA_4", null, () => OpeningPct, v => OpeningPct = v));
            l.Add(P("PROP_VA_5", u => u.temperature, () => OutletTemperature));
        }

        private double KvFraction(double op)
        {
            if (!EnableOpeningKvRelationship) return op / 100.0;
            var expr = System.Text.RegularExpressions.Regex.Replace(PercentOpeningVersusPercentKvExpression ?? "OP", @"\bOP\b", "(" + op.ToString("R", CultureInfo.InvariantCulture) + ")");
            return expr.ParseExpressionToDouble() / 100.0;
        }

        public override void Calculate(object args = null)
        {
            var inl = Inlet(0);
            var outl = Outlet(0);
            double p1 = Str.P(inl), h1 = Str.H(inl), w = Str.W(inl);
            double rho = Str.Rho(inl);
            double qh = rho > 0 ? w / rho * 3600.0 : 0;
            double p2;
            switch (CalcMode)
            {
                case CalculationMode.DELTA_P:
                    p2 = p1 - DeltaP;
                    break;
                case CalculationMode.OUTLET_PRESSURE:
                    p2 = OutletPressure;
                    break;
                default:
                    {
                        double kv = CalcMode == CalculationMode.OpeningPercent ? Kv * KvFraction(OpeningPct) : Kv;
                        if (kv <= 0) throw new UnitOperationCalculationException("Kv must be positive.");
                        p2 = p1 - 1e5 * Math.Pow(qh / kv, 2) * rho / 1000.0;
                        break;
                    }
            }
            if (p2 <= 0) throw new UnitOperationCalculationException("The outlet pressure is not positive.");
            DeltaP = p1 - p2;
            OutletPressure = p2;
            if ((CalcMode == CalculationMode.DELTA_P || CalcMode == CalculationMode.OUTLET_PRESSURE) && Kv > 0 && DeltaP > 0 && rho > 0)
            {
                // opening that gives the Kv this pressure drop needs
                double kvreq = qh / Math.Sqrt(DeltaP / 1e5 / (rho / 1000.0));
                if (!EnableOpeningKvRelationship) OpeningPct = kvreq / Kv * 100.0;
                else
                {
                    OpeningPct = Bisect(op => Kv * KvFraction(op) - kvreq, 0, 100, 1e-9 * Kv);
                }
            }
            Str.SetMoles(outl, Str.Moles(inl));
            if (w > 0) FlashPH(outl, p2, h1); else FlashPT(outl, Str.T(inl), p2);
            OutletTemperature = Str.T(outl);
            DeltaT = Str.T(inl) - OutletTemperature;
            Calculated = true;
        }
    }
}
