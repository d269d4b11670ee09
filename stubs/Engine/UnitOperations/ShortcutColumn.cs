// Engine stand-in: shortcut distillation column (Fenske minimum stages and non-key distribution,
// Underwood minimum reflux, Gilliland stage count, Kirkbride feed stage), ideal K-values from the
// property package's vapour pressures.
using System;
using System.Collections.Generic;
using System.Linq;
using PortableDTL.DTL.SimulationObjects.Streams;
using PortableSharedClasses.Exceptions;

namespace PortableDTL.UnitOperations
{
    public class ShortcutColumn : UnitOpBase
    {
        public enum CondenserType { TotalCond, PartialCond }

        public ShortcutColumn() { }

        public ShortcutColumn(string name, string description) : base(name, description) { }

        public string m_lightkey { get; set; } = "";
        public string m_heavykey { get; set; } = "";
        /// <summary>Light key mole fraction in the bottoms.</summary>
        public double m_lightkeymolarfrac { get; set; } = 0.01;
        /// <summary>Heavy key mole fraction in the distillate.</summary>
        public double m_heavykeymolarfrac { get; set; } = 0.01;
        public double m_refluxratio { get; set; } = 1.5;
        public double m_condenserpressure { get; set; } = 101325;
        public double m_boilerpressure { get; set; } = 101325;
        public CondenserType condtype { get; set; } = CondenserType.TotalCond;

        // results
        public double m_Rmin { get; set; }
        public double m_Nmin { get; set; }
        public double m_N { get; set; }
        public double ofs { get; set; }
        public double m_Qc { get; set; }
        public double m_Qb { get; set; }
        public double m_Tc { get; set; }
        public double m_Tb { get; set; }
        public double m_D { get; set; }
        public double m_B { get; set; }

        protected override void DefineProperties(List<Prop> l)
        {
            l.Add(P("PROP_SC_0", null, () => m_lightkeymolarfrac, v => m_lightkeymolarfrac = v));
            l.Add(P("PROP_SC_1", null, () => m_heavykeymolarfrac, v => m_heavykeymolarfrac = v));
            l.Add(P("PROP_SC_2", null, () => m_refluxratio, v => m_refluxratio = v));
            l.Add(P("PROP_SC_3", u => u.pressure, () => m_condenserpressure, v => m_condenserpressure = v));
            l.Add(P("PROP_SC_4", u => u.pressure, () => m_boilerpressure, v => m_boilerpressure = v));
            l.Add(P("PROP_SC_5", null, () => m_Rmin));
            l.Add(P("PROP_SC_6", null, () => m_Nmin));
            l.Add(P("PROP_SC_7", null, () => m_N));
            l.Add(P("PROP_SC_8", null, () => ofs));
            l.Add(P("PROP_SC_9", u => u.heatflow, () => m_Qc));
            l.Add(P("PROP_SC_10", u => u.heatflow, () => m_Qb));
            l.Add(P("PROP_SC_11", u => u.temperature, () => m_Tc));
            l.Add(P("PROP_SC_12", u => u.temperature, () => m_Tb));
            l.Add(P("PROP_SC_13", u => u.molarflow, () => m_D));
        }

        /// <summary>Raoult K-value of a compound at T (K) and P (Pa).</summary>
        private double K(string c, double t, double p)
        {
            return Convert.ToDouble(PP.AUX_PVAPi(c, t)) / p;
        }

        public override void Calculate(object args = null)
        {
            var feed = Inlet(0);
            var dist = Outlet(0);
            var bott = Outlet(1);
            if (string.IsNullOrEmpty(m_lightkey) || string.IsNullOrEmpty(m_heavykey) || m_lightkey == m_heavykey)
                throw new UnitOperationCalculationException("Define two different key compounds.");
            double xlb = m_lightkeymolarfrac, xhd = m_heavykeymolarfrac, R = m_refluxratio;
            double pc = m_condenserpressure, pb = m_boilerpressure, pavg = 0.5 * (pc + pb);
            var f = Str.Moles(feed);
            double F = f.Values.Sum();
            if (F <= 0) throw new UnitOperationCalculationException("The feed has no flow.");
            if (!f.ContainsKey(m_lightkey) || !f.ContainsKey(m_heavykey)) throw new UnitOperationCalculationException("A key compound is not in the feed.");
            var comps = f.Keys.ToList();
            var z = comps.ToDictionary(c => c, c => f[c] / F);

            // relative volatilities to the heavy key at the feed bubble point at the mean column pressure
            var s = Scratch(feed);
            FlashPVF(s, pavg, 0);
            double tref = Str.T(s);
            var alpha = comps.ToDictionary(c => c, c => K(c, tref, pavg) / K(m_heavykey, tref, pavg));
            double aLK = alpha[m_lightkey];
            if (aLK <= 1) throw new UnitOperationCalculationException("The light key is not more volatile than the heavy key.");

            // feed quality q = liquid fraction of the feed at the column pressure
            s = Scratch(feed);
            FlashPH(s, pavg, Str.H(feed));
            double q = 1 - Str.VF(s);

            // component split: keys from the specs, non-keys from the Fenske distribution
            var d = comps.ToDictionary(c => c, c => alpha[c] > aLK ? f[c] : alpha[c] < 1 ? 0.0 : 0.5 * f[c]);
            double D = d.Values.Sum(), nmin = 1;
            for (int it = 0; it < 200; it++)
            {
                double B = F - D;
                double bLK = xlb * B, dLK = f[m_lightkey] - bLK;
                double dHK = xhd * D, bHK = f[m_heavykey] - dHK;
                if (dLK <= 0 || bHK <= 0 || bLK <= 0 || dHK <= 0) throw new UnitOperationCalculationException("The key specifications cannot be met with this feed.");
                nmin = Math.Log(dLK / bLK * bHK / dHK) / Math.Log(aLK);
                foreach (var c in comps)
                {
                    if (c == m_lightkey) d[c] = dLK;
                    else if (c == m_heavykey) d[c] = dHK;
                    else
                    {
                        double r = dHK / bHK * Math.Pow(alpha[c], nmin);
                        d[c] = f[c] * r / (1 + r);
                    }
                }
                double Dn = d.Values.Sum();
                if (Math.Abs(Dn - D) < 1e-10 * F) { D = Dn; break; }
                D = 0.5 * (D + Dn);
            }
            var b = comps.ToDictionary(c => c, c => Math.Max(0, f[c] - d[c]));
            double Bt = b.Values.Sum();

            // Underwood: theta between the key volatilities, then the minimum reflux
            Func<double, double> uw = th => comps.Sum(c => alpha[c] * z[c] / (alpha[c] - th)) - (1 - q);
            double theta = Bisect(uw, 1 + 1e-8, aLK - 1e-8, 1e-12);
            double rmin = comps.Sum(c => alpha[c] * d[c] / D / (alpha[c] - theta)) - 1;
            if (rmin < 0) rmin = 0;
            if (R <= rmin) throw new UnitOperationCalculationException("The reflux ratio is below the minimum (" + rmin.ToString("G4") + ").");

            // Gilliland (Eduljee form) and Kirkbride
            double X = (R - rmin) / (R + 1);
            double Y = 1 - Math.Exp((1 + 54.4 * X) / (11 + 117.2 * X) * (X - 1) / Math.Sqrt(X));
            double N = (Y + nmin) / (1 - Y);
            double ratio = Math.Pow(z[m_heavykey] / z[m_lightkey] * Math.Pow(xlb / xhd, 2) * Bt / D, 0.206);
            double nr = N / (1 + ratio);

            // products and duties
            Str.SetMoles(dist, d);
            FlashPVF(dist, pc, condtype == CondenserType.TotalCond ? 0 : 1);
            Str.SetMoles(bott, b);
            FlashPVF(bott, pb, 0);
            var top = Scratch(dist);
            FlashPVF(top, pc, 1);
            double hv = Str.H(top);
            var liq = Scratch(dist);
            FlashPVF(liq, pc, 0);
            double wd = Str.W(dist);
            // vapour (R+1)D enters the condenser; RD returns as saturated liquid reflux, D leaves as product
            double qc = wd * (R + 1) * hv - wd * R * Str.H(liq) - wd * Str.H(dist);
            double qb = Str.W(dist) * Str.H(dist) + Str.W(bott) * Str.H(bott) + qc - Str.W(feed) * Str.H(feed);

            m_Rmin = rmin; m_Nmin = nmin; m_N = N; ofs = nr;
            m_Qc = qc; m_Qb = qb; m_Tc = Str.T(dist); m_Tb = Str.T(bott); m_D = D; m_B = Bt;
            var ec = GetOutletEnergyStream(2);
            if (ec != null) { ec.EnergyFlow = qc; ec.Calculated = true; }
            var eb = GetInletEnergyStream(1);
            if (eb != null) { eb.EnergyFlow = qb; eb.Calculated = true; }
            Calculated = true;
        }
    }
}
