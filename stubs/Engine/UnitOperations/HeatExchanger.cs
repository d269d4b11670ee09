// Engine stand-in: two-stream heat exchanger (LMTD method, counter or parallel flow) and its
// shell-and-tube geometry record.
using System;
using System.Collections.Generic;
using PortableDTL.DTL.SimulationObjects.Streams;
using PortableDTL.UnitOperations;
using PortableSharedClasses.Exceptions;

namespace PortableDTL.UnitOperations.Auxiliary.HeatExchanger
{
    /// <summary>Shell-and-tube geometry (SI: m, K.m2/W, W/[m.K]; counts; list positions).</summary>
    public class STProperties
    {
        public int Shell_NumberOfShellsInSeries { get; set; } = 1;
        public int Shell_NumberOfPasses { get; set; } = 1;
        public double Shell_Di { get; set; } = 0.5;
        public double Shell_Fouling { get; set; }
        public double Shell_BaffleSpacing { get; set; } = 0.25;
        /// <summary>% of the shell diameter.</summary>
        public double Shell_BaffleCut { get; set; } = 25;
        /// <summary>0 single, 1 double, 2 triple, 3 quadruple.</summary>
        public int Shell_BaffleType { get; set; }
        /// <summary>0 horizontal, 1 vertical.</summary>
        public int Shell_BaffleOrientation { get; set; }
        public double Tube_Di { get; set; } = 0.016;
        public double Tube_De { get; set; } = 0.019;
        public double Tube_Length { get; set; } = 3.0;
        public double Tube_Fouling { get; set; }
        public double Tube_Roughness { get; set; } = 4.5e-5;
        public double Tube_ThermalConductivity { get; set; } = 50;
        public int Tube_PassesPerShell { get; set; } = 2;
        public int Tube_NumberPerShell { get; set; } = 100;
        public double Tube_Pitch { get; set; } = 0.025;
        /// <summary>0 triangle, 1 rotated triangle, 2 square, 3 rotated square.</summary>
        public int Tube_Layout { get; set; }
        /// <summary>0 hot fluid in the tubes, 1 cold fluid.</summary>
        public int Tube_Fluid { get; set; }

        /// <summary>Outer tube area of all shells, m2.</summary>
        public double OuterArea()
        {
            return Math.PI * Tube_De * Tube_Length * Tube_NumberPerShell * Math.Max(1, Shell_NumberOfShellsInSeries);
        }
    }
}

namespace PortableDTL.DTL.SimulationObjects.UnitOperations
{
    /// <summary>Exchanges heat between inlet 1 and inlet 2 (the hotter one is the hot side); outlet i belongs to inlet i.</summary>
    public class HeatExchanger : UnitOpBase
    {
        public enum HeatExchangerCalcMode { HotOutletTemperature, ColdOutletTemperature, OutletTemperatures, OutletTemperaturesUA, Area, ShellandTubeRating, ShellandTubeDesign, PinchPoint, CalcAreaOnly }

        public enum FlowDirection { Counterflow, Parallelflow }

        public enum SpecifiedTemperature { Cold, Hot }

        public HeatExchanger() { }

        public HeatExchanger(string name, string description) : base(name, description) { }

        public HeatExchangerCalcMode CalculationMode { get; set; } = HeatExchangerCalcMode.OutletTemperaturesUA;

        protected override string ModeDescription { get { return "Chooses the specifications: an outlet temperature, the heat exchanged, U and A, U and MITA, or the shell-and-tube geometry; the other values follow from the energy balance and the LMTD."; } }
        public FlowDirection FlowDir { get; set; } = FlowDirection.Counterflow;
        public SpecifiedTemperature DefinedTemperature { get; set; } = SpecifiedTemperature.Cold;
        public double HotSidePressureDrop { get; set; }
        public double ColdSidePressureDrop { get; set; }
        public double ColdSideOutletTemperature { get; set; } = 298.15;
        public double HotSideOutletTemperature { get; set; } = 298.15;
        /// <summary>W/[m2.K].</summary>
        public double OverallCoefficient { get; set; } = 1000;
        public double Area { get; set; } = 1;
        /// <summary>Heat from the hot to the cold side, W.</summary>
        public double Q { get; set; }
        /// <summary>Minimum approach temperature, K.</summary>
        public double MITA { get; set; } = 5;
        /// <summary>Q over the largest possible Q, %.</summary>
        public double ThermalEfficiency { get; set; }
        public bool IgnoreLMTDError { get; set; }
        public double LMTD { get; set; }
        public double MaxHeatExchange { get; set; }

        public global::PortableDTL.UnitOperations.Auxiliary.HeatExchanger.STProperties STProperties { get; set; } = new global::PortableDTL.UnitOperations.Auxiliary.HeatExchanger.STProperties();

        protected override void DefineProperties(List<Prop> l)
        {
            l.Add(P("PROP_HX_0", u => u.deltaP, () => HotSidePressureDrop, v => HotSidePressureDrop = v));
            l.Add(P("PROP_HX_1", u => u.deltaP, () => ColdSidePressureDrop, v => ColdSidePressureDrop = v));
            l.Add(P("PROP_HX_2", u => u.temperature, () => HotSideOutletTemperature, v => HotSideOutletTemperature = v));
            l.Add(P("PROP_HX_3", u => u.temperature, () => ColdSideOutletTemperature, v => ColdSideOutletTemperature = v));
            l.Add(P("PROP_HX_4", u => u.heat_transf_coeff, () => OverallCoefficient, v => OverallCoefficient = v));
            l.Add(P("PROP_HX_5", u => u.area, () => Area, v => Area = v));
            l.Add(P("PROP_HX_6", u => u.heatflow, () => Q, v => Q = v));
            l.Add(P("PROP_HX_7", u => u.deltaT, () => MITA, v => MITA = v));
            l.Add(P("PROP_HX_8", u => u.deltaT, () => LMTD));
            l.Add(P("PROP_HX_9", null, () => ThermalEfficiency));
            l.Add(P("PROP_HX_10", u => u.heatflow, () => MaxHeatExchange));
        }

        private double Lmtd(double th1, double th2, double tc1, double tc2)
        {
            double d1, d2;
            if (FlowDir == FlowDirection.Counterflow) { d1 = th1 - tc2; d2 = th2 - tc1; }
            else { d1 = th1 - tc1; d2 = th2 - tc2; }
            if (d1 <= 0 || d2 <= 0) return double.NaN;
            return Math.Abs(d1 - d2) < 1e-6 ? d1 : (d1 - d2) / Math.Log(d1 / d2);
        }

        private double MinApproach(double th1, double th2, double tc1, double tc2)
        {
            return FlowDir == FlowDirection.Counterflow ? Math.Min(th1 - tc2, th2 - tc1) : th2 - tc2;
        }

        public override void Calculate(object args = null)
        {
            var in0 = Inlet(0); var in1 = Inlet(1);
            var out0 = Outlet(0); var out1 = Outlet(1);
            bool hot0 = Str.T(in0) >= Str.T(in1);
            var hin = hot0 ? in0 : in1; var cin = hot0 ? in1 : in0;
            var hout = hot0 ? out0 : out1; var cout = hot0 ? out1 : out0;
            double wh = Str.W(hin), wc = Str.W(cin), hh1 = Str.H(hin), hc1 = Str.H(cin);
            double th1 = Str.T(hin), tc1 = Str.T(cin);
            double ph2 = Str.P(hin) - HotSidePressureDrop, pc2 = Str.P(cin) - ColdSidePressureDrop;
            if (wh <= 0 || wc <= 0) throw new UnitOperationCalculationException("Both inlets need a flow.");
            Str.SetMoles(hout, Str.Moles(hin));
            Str.SetMoles(cout, Str.Moles(cin));

            // largest possible duty: the hot side cooled to the cold inlet or the cold side heated to the hot inlet
            var s = Scratch(hin);
            FlashPT(s, tc1, ph2);
            double qh = wh * (hh1 - Str.H(s));
            s = Scratch(cin);
            FlashPT(s, th1, pc2);
            double qc = wc * (Str.H(s) - hc1);
            MaxHeatExchange = Math.Max(0, Math.Min(qh, qc));

            Action<double> byQ = q =>
            {
                FlashPH(hout, ph2, hh1 - q / wh);
                FlashPH(cout, pc2, hc1 + q / wc);
            };
            Func<double> lm = () => Lmtd(th1, Str.T(hout), tc1, Str.T(cout));
            double u = OverallCoefficient;
            bool needArea = false;
            switch (CalculationMode)
            {
                case HeatExchangerCalcMode.HotOutletTemperature:
                    FlashPT(cout, ColdSideOutletTemperature, pc2);
                    Q = wc * (Str.H(cout) - hc1);
                    FlashPH(hout, ph2, hh1 - Q / wh);
                    break;
                case HeatExchangerCalcMode.ColdOutletTemperature:
                    FlashPT(hout, HotSideOutletTemperature, ph2);
                    Q = wh * (hh1 - Str.H(hout));
                    FlashPH(cout, pc2, hc1 + Q / wc);
                    break;
                case HeatExchangerCalcMode.OutletTemperatures:
                    if (Q > MaxHeatExchange * (1 + 1e-9) && !IgnoreLMTDError)
                        throw new UnitOperationCalculationException("The heat exchanged is larger than the largest possible (" + MaxHeatExchange.ToString("G6") + " W).");
                    byQ(Q);
                    break;
                case HeatExchangerCalcMode.OutletTemperaturesUA:
                case HeatExchangerCalcMode.ShellandTubeRating:
                    {
                        double a = Area;
                        if (CalculationMode == HeatExchangerCalcMode.ShellandTubeRating)
                        {
                            a = STProperties.OuterArea();
                            // Rating mode in this stub only adds the shell and tube fouling
                            // resistances to OverallCoefficient and uses the outer tube area as A.
                            // The engine's shell-and-tube rating instead works out the film
                            // coefficients and side pressure drops from the geometry. Here, the
                            // baffle, pitch, layout, roughness, wall conductivity and tube-fluid
                            // settings never enter the result, and the set pressure drops are used
                            // unchanged.
                            u = 1.0 / (1.0 / Math.Max(u, 1e-9) + STProperties.Shell_Fouling + STProperties.Tube_Fouling);
                            Area = a;
                        }
                        if (MaxHeatExchange <= 0) { Q = 0; byQ(0); break; }
                        Func<double, double> g = q =>
                        {
                            byQ(q);
                            var d = lm();
                            return double.IsNaN(d) ? q : q - u * a * d;
                        };
                        Q = Bisect(g, 0, MaxHeatExchange * (1 - 1e-9), 1e-6 * Math.Max(1.0, MaxHeatExchange));
                        byQ(Q);
                        break;
                    }
                case HeatExchangerCalcMode.Area:
                    if (DefinedTemperature == SpecifiedTemperature.Cold) goto case HeatExchangerCalcMode.HotOutletTemperature;
                    goto case HeatExchangerCalcMode.ColdOutletTemperature;
                case HeatExchangerCalcMode.CalcAreaOnly:
                case HeatExchangerCalcMode.ShellandTubeDesign:
                    FlashPT(hout, HotSideOutletTemperature, ph2);
                    FlashPT(cout, ColdSideOutletTemperature, pc2);
                    Q = wh * (hh1 - Str.H(hout));
                    needArea = true;
                    break;
                case HeatExchangerCalcMode.PinchPoint:
                    {
                        Func<double, double> g = q =>
                        {
                            byQ(q);
                            return MinApproach(th1, Str.T(hout), tc1, Str.T(cout)) - MITA;
                        };
                        if (g(0) < 0) throw new UnitOperationCalculationException("The MITA is larger than the inlet temperature difference.");
                        Q = g(MaxHeatExchange) >= 0 ? MaxHeatExchange : Bisect(g, 0, MaxHeatExchange, 1e-4);
                        byQ(Q);
                        needArea = true;
                        break;
                    }
            }
            if (CalculationMode == HeatExchangerCalcMode.Area) needArea = true;
            HotSideOutletTemperature = Str.T(hout);
            ColdSideOutletTemperature = Str.T(cout);
            var d0 = lm();
            if (double.IsNaN(d0))
            {
                if (!IgnoreLMTDError && Math.Abs(Q) > 0) throw new UnitOperationCalculationException("Temperature cross, the LMTD is not defined.");
                LMTD = 0;
            }
            else LMTD = d0;
            if (needArea && LMTD > 0 && u > 0)
            {
                Area = Q / (u * LMTD);
                if (CalculationMode == HeatExchangerCalcMode.ShellandTubeDesign)
                {
                    var st = STProperties;
                    var perTube = Math.PI * st.Tube_De * st.Tube_Length * Math.Max(1, st.Shell_NumberOfShellsInSeries);
                    if (perTube > 0) st.Tube_NumberPerShell = (int)Math.Ceiling(Area / perTube);
                }
            }
            else if (CalculationMode == HeatExchangerCalcMode.OutletTemperatures && LMTD > 0 && Area > 0)
                OverallCoefficient = Q / (Area * LMTD);
            ThermalEfficiency = MaxHeatExchange > 0 ? Q / MaxHeatExchange * 100.0 : 0;
            Calculated = true;
        }
    }
}
