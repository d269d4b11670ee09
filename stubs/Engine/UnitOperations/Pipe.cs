// Engine stand-in: pipe segment. Pressure drop by Darcy-Weisbach with the Churchill friction
// factor (homogeneous two-phase density) plus the elevation term, integrated over the sections and
// increments of the hydraulic profile; heat exchange with the surroundings by the thermal profile.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Newtonsoft.Json;
using PortableDTL.DTL.SimulationObjects.Streams;
using PortableDTL.UnitOperations.Auxiliary.Pipe;
using PortableSharedClasses.Exceptions;

namespace PortableDTL.UnitOperations.Auxiliary.Pipe
{
    /// <summary>
    /// Calculate goes through the Profile sections in key order. Each section runs Quantidade times
    /// and is cut into Incrementos pieces, and the state is carried from piece to piece in a
    /// scratch stream. Fittings take their length from FlowLength as an L/D multiple of DI. Each
    /// piece is iterated at most ten times, averaging density and viscosity between its two ends,
    /// until pressure and temperature move no more than TolP and TolT. Heat per piece comes from
    /// ThermalProfile, with EstimateU adding the chosen resistances on the outer diameter. Only
    /// after the last piece are the outlet stream, DeltaP, DeltaT, DeltaQ and the energy stream
    /// set.
    /// </summary>
    public enum PipeEditorStatus { Definir, OK, Autoadjusted }

    /// <summary>The hydraulic profile: sections keyed by their index, calculated in key order.</summary>
    public class PipeProfile
    {
        public PipeEditorStatus Status { get; set; } = PipeEditorStatus.Definir;

        public Dictionary<int, PipeSection> Sections { get; set; } = new Dictionary<int, PipeSection>();
    }

    /// <summary>One section: a straight tube or a fitting (equivalent length), repeated Quantidade times.</summary>
    public class PipeSection
    {
        /// <summary>Section kinds; fittings count as their equivalent length (L/D in FittingLD) of pipe.</summary>
        [JsonIgnore] public string[] SectionTypes1 { get; } = { "Straight Tube Section", "90° Elbow", "45° Elbow", "Tee (through)", "Tee (branch)", "Gate Valve (open)", "Globe Valve (open)", "Ball Valve (open)", "Check Valve" };

        private static readonly double[] FittingLD = { 0, 30, 16, 20, 60, 8, 340, 3, 100 };

        [JsonIgnore] public string[] PipeMaterials { get; } = { "Commercial Steel", "Stainless Steel", "Cast Iron", "Galvanized Steel", "Copper", "PVC", "Concrete" };

        private static readonly double[] MaterialConductivity = { 45, 16, 52, 45, 390, 0.19, 1.4 };

        public int Indice { get; set; } = 1;
        public string TipoSegmento { get; set; } = "Straight Tube Section";
        public int Quantidade { get; set; } = 1;
        public int Incrementos { get; set; } = 10;
        public string Material { get; set; } = "Commercial Steel";
        /// <summary>Length, m (straight sections).</summary>
        public double Comprimento { get; set; } = 1.0;
        /// <summary>Rise from inlet to outlet, m.</summary>
        public double Elevacao { get; set; }
        /// <summary>Outer and inner diameters, m.</summary>
        public double DE { get; set; } = 0.0603;
        public double DI { get; set; } = 0.0525;
        /// <summary>Absolute wall roughness, m.</summary>
        public double PipeWallRugosity { get; set; } = 4.57e-5;
        /// <summary>Wall conductivity (W/[m.K]) as an expression of T (K); empty = the material's value.</summary>
        public string PipeWallThermalConductivityExpression { get; set; } = "";

        /// <summary>Flow length of one repetition, m.</summary>
        public double FlowLength()
        {
            int i = Array.IndexOf(SectionTypes1, TipoSegmento);
            return i <= 0 ? Comprimento : FittingLD[i] * DI;
        }

        public double WallConductivity(double t)
        {
            var e = PipeWallThermalConductivityExpression;
            if (!string.IsNullOrWhiteSpace(e))
            {
                try { return System.Text.RegularExpressions.Regex.Replace(e, @"\bT\b", "(" + t.ToString("R", CultureInfo.InvariantCulture) + ")").ParseExpressionToDouble(); } catch (Exception) { }
            }
            int m = Array.IndexOf(PipeMaterials, Material);
            return MaterialConductivity[m < 0 ? 0 : m];
        }
    }

    /// <summary>Heat exchange definition of the pipe (SI).</summary>
    public class ThermalEditorDefinitions
    {
        /// <summary>
        /// ConstantOverallHTCAndTemperatureProfiles: U and ambient temperature given.
        /// ConstantConvectiveHTCAndHeatFlow: the heat flow Calor_trocado if not zero, else U estimated
        /// from the included resistances and the estimate ambient temperature.
        /// </summary>
        public enum ThermalProfileType { ConstantOverallHTCAndTemperatureProfiles, Adiabatic, ConstantConvectiveHTCAndHeatFlow }

        public ThermalProfileType TipoPerfil { get; set; } = ThermalProfileType.Adiabatic;
        public double CGTC_Definido { get; set; } = 10;
        public double Temp_amb_definir { get; set; } = 298.15;
        /// <summary>K/m along the pipe.</summary>
        public double AmbientTemperatureGradient { get; set; }
        /// <summary>Total heat added to the fluid, W.</summary>
        public double Calor_trocado { get; set; }
        public double Temp_amb_estimar { get; set; } = 298.15;
        public double AmbientTemperatureGradient_EstimateHTC { get; set; }
        public bool Incluir_paredes { get; set; } = true;
        public bool Incluir_cti { get; set; } = true;
        public bool Incluir_isolamento { get; set; }
        public bool Incluir_cte { get; set; } = true;
        /// <summary>Insulation material index.</summary>
        public int Material { get; set; }
        /// <summary>Insulation conductivity, W/[m.K].</summary>
        public double Condtermica { get; set; } = 0.7;
        /// <summary>Insulation thickness, m.</summary>
        public double Espessura { get; set; } = 0.01;
        /// <summary>External medium: 0 air, 1 water, other buried.</summary>
        public int Meio { get; set; }
        /// <summary>Medium velocity (m/s) or burial depth (m).</summary>
        public double Velocidade { get; set; } = 1.0;
    }
}

namespace PortableDTL.UnitOperations
{
    public class Pipe : UnitOpBase
    {
        public enum specmode { Isothermic, Calculate_DELTAP, Calculate_OUTLETP }

        public Pipe() { }

        public Pipe(string name, string description) : base(name, description) { }

        public specmode Specification { get; set; } = specmode.Calculate_OUTLETP;

        protected override string ModeDescription { get { return "Isothermic: the outlet keeps the inlet temperature. The other modes integrate the pressure drop (friction and elevation) and the heat exchanged over every increment of the hydraulic profile and give the outlet pressure and temperature."; } }
        public double OutletPressure { get; set; } = 101325;
        public double OutletTemperature { get; set; } = 298.15;
        /// <summary>Convergence tolerances of each increment, Pa and K.</summary>
        public double TolP { get; set; } = 10;
        public double TolT { get; set; } = 0.01;
        public bool IncludeJTEffect { get; set; } = true;
        public PipeProfile Profile { get; set; } = new PipeProfile();
        public ThermalEditorDefinitions ThermalProfile { get; set; } = new ThermalEditorDefinitions();
        public double DeltaP { get; set; }
        public double DeltaT { get; set; }
        /// <summary>Heat added to the fluid, W.</summary>
        public double DeltaQ { get; set; }
        public double TotalLength { get; set; }

        protected override void DefineProperties(List<Prop> l)
        {
            l.Add(P("PROP_PS_0", u => u.deltaP, () => DeltaP));
            l.Add(P("PROP_PS_1", u => u.deltaT, () => DeltaT));
            l.Add(P("PROP_PS_2", u => u.heatflow, () => DeltaQ));
            l.Add(P("PROP_PS_3", u => u.pressure, () => OutletPressure, v => OutletPressure = v));
            l.Add(P("PROP_PS_4", u => u.temperature, () => OutletTemperature, v => OutletTemperature = v));
            l.Add(P("PROP_PS_5", u => u.deltaP, () => TolP, v => TolP = v));
            l.Add(P("PROP_PS_6", u => u.deltaT, () => TolT, v => TolT = v));
            l.Add(P("PROP_PS_7", u => u.distance, () => TotalLength));
        }

        /// <summary>Darcy friction factor (Churchill, all regimes).</summary>
        public static double Churchill(double re, double relRough)
        {
            if (re <= 0) return 0;
            double a = Math.Pow(2.457 * Math.Log(1.0 / (Math.Pow(7.0 / re, 0.9) + 0.27 * relRough)), 16);
            double b = Math.Pow(37530.0 / re, 16);
            return 8.0 * Math.Pow(Math.Pow(8.0 / re, 12) + 1.0 / Math.Pow(a + b, 1.5), 1.0 / 12.0);
        }

        /// <summary>Overall HTC (outer area) estimated from the included resistances.</summary>
        private double EstimateU(MaterialStream s, PipeSection sec, double vel, double rho, double mu)
        {
            var tp = ThermalProfile;
            double r = 0, de = sec.DE > sec.DI ? sec.DE : sec.DI;
            if (tp.Incluir_cti)
            {
                double k = s.Phases[0].Properties.thermalConductivity.GetValueOrDefault();
                if (k <= 0) k = (Str.VF(s) < 1 ? s.Phases[Str.Liquid] : s.Phases[Str.Vapor]).Properties.thermalConductivity.GetValueOrDefault();
                double cp = s.Phases[0].Properties.heatCapacityCp.GetValueOrDefault() * 1000.0;
                double re = rho * vel * sec.DI / Math.Max(mu, 1e-9);
                double pr = k > 0 ? cp * mu / k : 0;
                double nu = re > 2300 && pr > 0 ? 0.023 * Math.Pow(re, 0.8) * Math.Pow(pr, 0.4) : 3.66;
                double hi = k > 0 ? nu * k / sec.DI : 0;
                if (hi > 0) r += de / sec.DI / hi;
            }
            if (tp.Incluir_paredes && de > sec.DI) r += de * Math.Log(de / sec.DI) / (2 * sec.WallConductivity(Str.T(s)));
            double dout = de;
            if (tp.Incluir_isolamento && tp.Espessura > 0 && tp.Condtermica > 0)
            {
                dout = de + 2 * tp.Espessura;
                r += de * Math.Log(dout / de) / (2 * tp.Condtermica);
            }
            if (tp.Incluir_cte)
            {
                double v = Math.Max(0, tp.Velocidade);
                double he = tp.Meio == 0 ? 5.7 + 3.8 * v : tp.Meio == 1 ? 300 + 1000 * Math.Sqrt(v) : 2.0 / Math.Max(1.0, v);
                r += de / dout / he;
            }
            return r > 0 ? 1.0 / r : 0;
        }

        public override void Calculate(object args = null)
        {
            var inl = Inlet(0);
            var outl = Outlet(0);
            var sections = Profile.Sections.OrderBy(k => k.Key).Select(k => k.Value).ToList();
            if (sections.Count == 0) throw new UnitOperationCalculationException("The hydraulic profile has no sections.");
            double w = Str.W(inl), t0 = Str.T(inl), p0 = Str.P(inl), h0 = Str.H(inl);
            TotalLength = sections.Sum(s => s.FlowLength() * Math.Max(1, s.Quantidade));
            var tp = ThermalProfile;
            var ws = Scratch(inl);
            var end = Scratch(inl);
            double x = 0, qtot = 0;
            const double g = 9.80665;
            foreach (var sec in sections)
            {
                if (sec.DI <= 0) throw new UnitOperationCalculationException("Section " + sec.Indice + " has no internal diameter.");
                double area = Math.PI * sec.DI * sec.DI / 4;
                int n = Math.Max(1, sec.Incrementos);
                for (int rep = 0; rep < Math.Max(1, sec.Quantidade); rep++)
                {
                    double dl = sec.FlowLength() / n, dz = sec.Elevacao / n;
                    for (int k = 0; k < n; k++)
                    {
                        double p = Str.P(ws), t = Str.T(ws), h = Str.H(ws);
                        double rho0 = Str.Rho(ws), mu0 = Str.Mu(ws);
                        double rho = rho0, mu = mu0, pn = p, tn = t, dq = 0;
                        for (int it = 0; it < 10; it++)
                        {
                            if (rho <= 0) throw new UnitOperationCalculationException("No density for the pressure drop.");
                            double vel = w / (rho * area);
                            double re = rho * vel * sec.DI / Math.Max(mu, 1e-9);
                            double f = Churchill(re, sec.PipeWallRugosity / sec.DI);
                            double pnew = p - f * dl / sec.DI * rho * vel * vel / 2 - rho * g * dz;
                            if (pnew <= 0) throw new UnitOperationCalculationException("The pressure falls to zero along the pipe.");
                            double de = sec.DE > sec.DI ? sec.DE : sec.DI;
                            switch (tp.TipoPerfil)
                            {
                                case ThermalEditorDefinitions.ThermalProfileType.ConstantOverallHTCAndTemperatureProfiles:
                                    dq = tp.CGTC_Definido * Math.PI * de * dl * (tp.Temp_amb_definir + tp.AmbientTemperatureGradient * (x + dl / 2) - 0.5 * (t + tn));
                                    break;
                                case ThermalEditorDefinitions.ThermalProfileType.ConstantConvectiveHTCAndHeatFlow:
                                    if (tp.Calor_trocado != 0) dq = tp.Calor_trocado * dl / Math.Max(TotalLength, 1e-12);
                                    else dq = EstimateU(ws, sec, vel, rho, mu) * Math.PI * de * dl * (tp.Temp_amb_estimar + tp.AmbientTemperatureGradient_EstimateHTC * (x + dl / 2) - 0.5 * (t + tn));
                                    break;
                                default:
                                    dq = 0;
                                    break;
                            }
                            end.CopyFrom(ws);
                            if (Specification == specmode.Isothermic || w <= 0) FlashPT(end, t0, pnew);
                            else if (IncludeJTEffect) FlashPH(end, pnew, h + dq / w);
                            else
                            {
                                FlashPH(end, p, h + dq / w);
                                FlashPT(end, Str.T(end), pnew);
                            }
                            bool done = Math.Abs(pnew - pn) <= TolP && Math.Abs(Str.T(end) - tn) <= TolT;
                            pn = pnew; tn = Str.T(end);
                            var rho1 = Str.Rho(end);
                            rho = rho1 > 0 ? 0.5 * (rho0 + rho1) : rho0;
                            mu = 0.5 * (mu0 + Str.Mu(end));
                            if (done && it > 0) break;
                        }
                        ws.CopyFrom(end);
                        qtot += dq;
                        x += dl;
                    }
                }
            }
            Str.SetMoles(outl, Str.Moles(inl));
            FlashPT(outl, Str.T(ws), Str.P(ws));
            OutletPressure = Str.P(outl);
            OutletTemperature = Str.T(outl);
            DeltaP = p0 - OutletPressure;
            DeltaT = OutletTemperature - t0;
            DeltaQ = Specification == specmode.Isothermic ? w * (Str.H(outl) - h0) : qtot;
            Profile.Status = PipeEditorStatus.OK;
            SetEnergy(DeltaQ);
            Calculated = true;
        }
    }
}
