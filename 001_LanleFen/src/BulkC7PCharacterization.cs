using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Android.Content;
using Android.Util;
using Android.Widget;

using LanleFen.Code;

using PortableInterfaces;
using PortableSharedClasses.BaseClasses;
using PortableSharedClasses.SystemsOfUnits;

namespace LanleFen
{
    /// <summary>
    /// Petroleum characterization from bulk C7+ data: the molar mass and specific gravity of the
    /// heavy fraction (and optionally its boiling point) are split into pseudo-compounds of equal
    /// mole fraction, with molar masses taken from an exponential distribution and a constant
    /// Watson K. Their properties come from the Riazi-Daubert and Lee-Kesler correlations; they
    /// are added to the available compounds and, if asked, to the simulation.
    /// </summary>
    public class BulkC7PCharacterization : LinearLayout
    {

        public IFlowsheet flowsheet;

        const int PanelId = 10000;

        public BulkC7PCharacterization(Context context) : base(context) { }

        public BulkC7PCharacterization(Context context, IAttributeSet attrs) : base(context, attrs) { }

        public BulkC7PCharacterization(Context context, IFlowsheet fs) : base(context)
        {
            flowsheet = fs;
            Initialize();
        }

        void Initialize()
        {
            FocusableInTouchMode = true;

            var scroller = new ScrollView(Context);
            var panel = new LinearLayout(Context) { Orientation = Orientation.Vertical, Id = PanelId };
            scroller.AddView(panel);
            AddView(scroller);

            var su = flowsheet.FlowsheetOptions.SelectedUnitSystem;
            var nf = flowsheet.FlowsheetOptions.NumberFormat;

            double mw = 200.0, sg = 0.85, tb = 0.0;
            int n = 5;
            string prefix = "C7+";
            bool addToSimulation = true;

            Shared.CreateAndAddLabelBoxRow(this, PanelId, "BULK C7+ CHARACTERIZATION");
            Shared.CreateAndAddDescriptionRow(this, PanelId, "Creates pseudo-compounds from the molar mass and specific gravity of the C7+ fraction.");

            Shared.CreateAndAddStringEditorRow(this, PanelId, "Name Prefix", prefix, (s, e, box) => prefix = box.Text.Trim());
            Shared.CreateAndAddTextBoxRow(this, PanelId, nf, "Molar Mass (kg/kmol)", mw, (s, e, box) => { if (Shared.IsValidDouble(box.Text)) mw = double.Parse(box.Text); });
            Shared.CreateAndAddTextBoxRow(this, PanelId, "N4", "Specific Gravity (60 F)", sg, (s, e, box) => { if (Shared.IsValidDouble(box.Text)) sg = double.Parse(box.Text); });
            Shared.CreateAndAddTextBoxRow(this, PanelId, nf, "Average Boiling Point (" + su.temperature + ", 0 = estimate)", 0.0, (s, e, box) =>
            {
                if (Shared.IsValidDouble(box.Text))
                {
                    var v = double.Parse(box.Text);
                    tb = v == 0 ? 0 : UnitsConverter.ConvertToSI(su.temperature, v);
                }
            });
            Shared.CreateAndAddTextBoxRow(this, PanelId, "N0", "Number of Pseudo-compounds", n, (s, e, box) => { if (int.TryParse(box.Text, out var i)) n = i; });
            Shared.CreateAndAddCheckBoxRow(this, PanelId, "Add to the Simulation", addToSimulation, (s, e, box) => addToSimulation = box.Checked);

            var results = Shared.CreateAndAddFullMultilineTextBoxRow(this, PanelId, "");
            results.SetLines(10);

            Shared.CreateAndAddButtonRow(this, PanelId, "Characterize", (s, e, b) =>
            {
                if (mw <= 90 || sg <= 0.5 || sg > 1.3 || n < 1 || n > 30 || prefix == "")
                {
                    Toast.MakeText(Context, "Please enter a molar mass above 90, a specific gravity between 0.5 and 1.3, a name prefix and 1 to 30 pseudo-compounds.", ToastLength.Long).Show();
                    return;
                }
                try
                {
                    // Watson K of the whole fraction, from its boiling point (given or estimated).
                    var tbulk = tb > 0 ? tb : Petroleum.BoilingPoint(mw, sg);
                    var kw = Petroleum.WatsonK(tbulk, sg);
                    var comps = new List<ConstantProperties>();
                    for (int i = 0; i < n; i++)
                    {
                        // Equal-probability slices of an exponential distribution above C6
                        // (MW 84): their mean is the bulk molar mass.
                        var mwi = 84 + (mw - 84) * Petroleum.ExponentialSlice(i, n);
                        double sgi = sg, tbi = tbulk;
                        for (int k = 0; k < 20; k++)
                        {
                            tbi = Petroleum.BoilingPoint(mwi, sgi);
                            sgi = Math.Pow(tbi * 1.8, 1.0 / 3.0) / kw;
                        }
                        comps.Add(Petroleum.PseudoCompound(flowsheet, prefix + "_" + (i + 1), tbi, sgi, mwi));
                    }
                    results.Text = Petroleum.Add(flowsheet, comps, addToSimulation, 1.0 / n, "Mole Fraction");
                }
                catch (Exception ex)
                {
                    results.Text = "Error: " + ex.Message;
                }
            });
        }
    }

    /// <summary>
    /// Property estimation for petroleum pseudo-compounds from the normal boiling point and the
    /// specific gravity: Riazi-Daubert (1980) for Tc, Pc, Vc and the molar mass, Lee-Kesler for
    /// the acentric factor and Kesler-Lee for the ideal gas heat capacity.
    /// </summary>
    static class Petroleum
    {
        /// <summary>
        /// Normal boiling point (K) from the molar mass and specific gravity (Riazi-Daubert
        /// solved for Tb).
        /// </summary>
        public static double BoilingPoint(double mw, double sg)
        {
            return Math.Pow(mw / (4.5673e-5 * Math.Pow(sg, -1.0164)), 1.0 / 2.1962) / 1.8;
        }

        public static double MolarMass(double tb, double sg)
        {
            return 4.5673e-5 * Math.Pow(tb * 1.8, 2.1962) * Math.Pow(sg, -1.0164);
        }

        public static double WatsonK(double tb, double sg)
        {
            return Math.Pow(tb * 1.8, 1.0 / 3.0) / sg;
        }

        /// <summary>
        /// Mean of slice i of n equal-probability slices of a unit exponential distribution.
        /// </summary>
        public static double ExponentialSlice(int i, int n)
        {
            Func<double, double> f = p => p >= 1 ? 0 : (1 - p) * (1 - Math.Log(1 - p));
            double p0 = (double)i / n, p1 = (double)(i + 1) / n;
            return (f(p0) - f(p1)) * n;
        }

        /// <summary>
        /// A pseudo-compound with its constants estimated from tb (K), sg and mw (kg/kmol; 0 to
        /// estimate). The name gets a number appended if the flowsheet already has it.
        /// </summary>
        public static ConstantProperties PseudoCompound(IFlowsheet fs, string name, double tb, double sg, double mw)
        {
            if (mw <= 0) mw = MolarMass(tb, sg);
            double tbR = tb * 1.8;
            double tc = 24.2787 * Math.Pow(tbR, 0.58848) * Math.Pow(sg, 0.3596) / 1.8;
            double pc = 3.12281e9 * Math.Pow(tbR, -2.3125) * Math.Pow(sg, 2.3201) * 6894.757;
            double vc = 7.0434e-7 * Math.Pow(tbR, 2.3829) * Math.Pow(sg, -1.683) * 0.062428;
            double w = AcentricFactor(tb, tc, pc);
            double kw = WatsonK(tb, sg);

            // Kesler-Lee ideal gas heat capacity, Btu/(lb.R) with T in R.
            double cf = Math.Pow((12.8 - kw) * (10 - kw) / (10 * w), 2);
            double a0 = -0.33886 + 0.02827 * kw - 0.26105 * cf + 0.59332 * w * cf;
            double a1 = (-(0.9291 - 1.1543 * kw + 0.0368 * kw * kw) + cf * (4.56 - 9.48 * w)) * 1e-4;
            double a2 = (-1.6658 + cf * (0.536 - 0.6828 * w)) * 1e-7;
            double f = 4.1868 * mw;

            var unique = name;
            for (int i = 2; fs.AvailableCompounds.ContainsKey(unique); i++) unique = name + "_" + i;

            return new ConstantProperties
            {
                Name = unique,
                OriginalDB = "Petroleum Characterization",
                CurrentDB = "User",
                Formula = unique,
                IsHYPO = true,
                Molar_Weight = mw,
                Normal_Boiling_Point = tb,
                Critical_Temperature = tc,
                Critical_Pressure = pc,
                Critical_Volume = vc,
                Critical_Compressibility = pc * vc / (8314.46 * tc),
                Acentric_Factor = w,
                Z_Rackett = 0.29056 - 0.08775 * w,
                Liquid_Density_25C = sg * 999.0,
                // kJ/(kmol.K) with T in K.
                IG_Cp_Coefficients = new[] { f * a0, f * a1 * 1.8, f * a2 * 1.8 * 1.8, 0.0 },
            };
        }

        /// <summary>
        /// Lee-Kesler acentric factor from Tb and Tc (K) and Pc (Pa).
        /// </summary>
        public static double AcentricFactor(double tb, double tc, double pc)
        {
            double tr = tb / tc;
            double lnp = Math.Log(pc / 101325.0);
            return (-lnp - 5.92714 + 6.09648 / tr + 1.28862 * Math.Log(tr) - 0.169347 * Math.Pow(tr, 6)) /
                (15.2518 - 15.6875 / tr - 13.4721 * Math.Log(tr) + 0.43577 * Math.Pow(tr, 6));
        }

        /// <summary>
        /// Adds the compounds to the available ones (and to the simulation if asked) and returns
        /// a text table of them; fraction is each one's share of the characterized fraction.
        /// </summary>
        public static string Add(IFlowsheet fs, List<ConstantProperties> comps, bool addToSimulation, double fraction, string fractionName)
        {
            var su = fs.FlowsheetOptions.SelectedUnitSystem;
            var sb = new StringBuilder();
            sb.AppendLine("Name; MW; SG; Tb (" + su.temperature + "); Tc (" + su.temperature + "); Pc (" + su.pressure + "); Acentric Factor; " + fractionName);
            foreach (var c in comps)
            {
                // Names made in one batch can repeat (e.g. rounded boiling points).
                var name = c.Name;
                for (int i = 2; fs.AvailableCompounds.ContainsKey(c.Name); i++) c.Name = c.Formula = name + "_" + i;
                fs.AvailableCompounds.Add(c.Name, c);
                if (addToSimulation) ((PortableFlowsheetBase.FlowsheetBase)fs).AddCompound(c.Name);
                sb.AppendLine(string.Join("; ", c.Name, c.Molar_Weight.ToString("N2"), (c.Liquid_Density_25C / 999.0).ToString("N4"),
                    UnitsConverter.ConvertFromSI(su.temperature, c.Normal_Boiling_Point).ToString("N2"),
                    UnitsConverter.ConvertFromSI(su.temperature, c.Critical_Temperature).ToString("N2"),
                    UnitsConverter.ConvertFromSI(su.pressure, c.Critical_Pressure).ToString("G5"),
                    c.Acentric_Factor.ToString("N4"), fraction.ToString("N4")));
            }
            sb.AppendLine();
            sb.AppendLine(comps.Count + " pseudo-compounds added to the available compounds" + (addToSimulation ? " and to the simulation." : "."));
            return sb.ToString();
        }
    }
}
