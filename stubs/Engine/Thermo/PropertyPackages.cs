// Engine stand-in: the named property packages the app offers. Each one calculates with the single
// ideal model of PropertyPackage and keeps its own parameter tables (interaction parameters,
// compound parameters, fluid lists) so that the package editors work. Also the parameter records,
// the package factory by display name, the user compound database reader and the phase envelope
// options.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using Newtonsoft.Json;
using PortableDTL.DTL.SimulationObjects.PropertyPackages.Auxiliary;
using PortableSharedClasses.BaseClasses;

namespace PortableDTL.DTL.SimulationObjects.PropertyPackages
{
    /// <summary>A binary interaction parameter table: compound -> compound -> record.</summary>
    public class IPTable<T>
    {
        public Dictionary<string, Dictionary<string, T>> InteractionParameters { get; set; } = new Dictionary<string, Dictionary<string, T>>();
    }

    public class RaoultPropertyPackage : PropertyPackage
    {
        public RaoultPropertyPackage() { Name = "Raoult's Law"; }
        public RaoultPropertyPackage(bool comode) : this() { }
    }

    public class IdealGasPropertyPackage : PropertyPackage
    {
        public IdealGasPropertyPackage() { Name = "Ideal Gas"; }
    }

    public class PengRobinsonPropertyPackage : PropertyPackage
    {
        /// <summary>
        /// The class overrides no member of PropertyPackage, so its own code gives these kij values
        /// no part in any calculation. In the Peng-Robinson equation of state proper, kij enters
        /// the mixing rule as a_ij = (1 − kij)·sqrt(a_i·a_j).
        /// </summary>
        [JsonIgnore] public IPTable<PR_IPData> m_pr { get; set; } = new IPTable<PR_IPData>();
        /// <summary>The same table as m_pr.InteractionParameters (saved with the package).</summary>
        public Dictionary<string, Dictionary<string, PR_IPData>> InteractionParameters
        {
            get { return m_pr.InteractionParameters; }
            set { m_pr.InteractionParameters = value ?? new Dictionary<string, Dictionary<string, PR_IPData>>(); }
        }
        public PengRobinsonPropertyPackage() { Name = "Peng-Robinson (PR)"; }
    }

    public class SoaveRedlichKwongPropertyPackage : PropertyPackage
    {
        /// <summary>
        /// As with the Peng-Robinson class, nothing here overrides PropertyPackage, so its own code
        /// gives kij no role. The Soave-Redlich-Kwong equation proper uses kij in the same mixing
        /// rule, a_ij = (1 − kij)·sqrt(a_i·a_j).
        /// </summary>
        [JsonIgnore] public IPTable<PR_IPData> m_pr { get; set; } = new IPTable<PR_IPData>();
        /// <summary>The same table as m_pr.InteractionParameters (saved with the package).</summary>
        public Dictionary<string, Dictionary<string, PR_IPData>> InteractionParameters
        {
            get { return m_pr.InteractionParameters; }
            set { m_pr.InteractionParameters = value ?? new Dictionary<string, Dictionary<string, PR_IPData>>(); }
        }
        public SoaveRedlichKwongPropertyPackage() { Name = "Soave-Redlich-Kwong (SRK)"; }
    }

    public class LKPPropertyPackage : PropertyPackage
    {
        [JsonIgnore] public IPTable<LKP_IPData> m_lk { get; set; } = new IPTable<LKP_IPData>();
        /// <summary>The same table as m_lk.InteractionParameters (saved with the package).</summary>
        public Dictionary<string, Dictionary<string, LKP_IPData>> InteractionParameters
        {
            get { return m_lk.InteractionParameters; }
            set { m_lk.InteractionParameters = value ?? new Dictionary<string, Dictionary<string, LKP_IPData>>(); }
        }
        public LKPPropertyPackage() { Name = "Lee-Kesler-Plöcker"; }
    }

    public class GERG2008PropertyPackage : PropertyPackage
    {
        public GERG2008PropertyPackage() { Name = "GERG-2008"; }
    }

    public class PCSAFT2PropertyPackage : PropertyPackage
    {
        public bool UseLeeKeslerEnthalpy { get; set; } = true;
        public bool UseLeeKeslerCpCv { get; set; } = true;
        /// <summary>CAS number -> parameters.</summary>
        public Dictionary<string, PCSParam> CompoundParameters { get; set; } = new Dictionary<string, PCSParam>();
        public Dictionary<string, Dictionary<string, PCSIP>> InteractionParameters { get; set; } = new Dictionary<string, Dictionary<string, PCSIP>>();
        public PCSAFT2PropertyPackage() { Name = "PC-SAFT"; }
    }

    public class NRTLPropertyPackage : PropertyPackage
    {
        [JsonIgnore] public IPTable<NRTL_IPData> m_uni { get; set; } = new IPTable<NRTL_IPData>();
        /// <summary>The same table as m_uni.InteractionParameters (saved with the package).</summary>
        public Dictionary<string, Dictionary<string, NRTL_IPData>> InteractionParameters
        {
            get { return m_uni.InteractionParameters; }
            set { m_uni.InteractionParameters = value ?? new Dictionary<string, Dictionary<string, NRTL_IPData>>(); }
        }
        public NRTLPropertyPackage() { Name = "NRTL"; }
    }

    public class UNIQUACPropertyPackage : PropertyPackage
    {
        [JsonIgnore] public IPTable<UNIQUAC_IPData> m_uni { get; set; } = new IPTable<UNIQUAC_IPData>();
        /// <summary>The same table as m_uni.InteractionParameters (saved with the package).</summary>
        public Dictionary<string, Dictionary<string, UNIQUAC_IPData>> InteractionParameters
        {
            get { return m_uni.InteractionParameters; }
            set { m_uni.InteractionParameters = value ?? new Dictionary<string, Dictionary<string, UNIQUAC_IPData>>(); }
        }
        public UNIQUACPropertyPackage() { Name = "UNIQUAC"; }
    }

    public class MODFACPropertyPackage : PropertyPackage
    {
        public MODFACPropertyPackage() { Name = "Modified UNIFAC (Dortmund)"; }
    }

    public class CoolPropPropertyPackage : PropertyPackage
    {
        [JsonIgnore] public CoolPropInterface_Xamarin.CoolPropObject CoolProp { get; set; }
        public CoolPropPropertyPackage() { Name = "CoolProp"; }
    }

    public class CoolPropIncompressiblePurePropertyPackage : PropertyPackage
    {
        [JsonIgnore] public CoolPropInterface_Xamarin.CoolPropObject CoolProp { get; set; }
        /// <summary>Fluids offered (the compounds of the stand-in's database) -> formula.</summary>
        [JsonIgnore] public Dictionary<string, string> FluidDataList { get { return DatabaseFluids(); } }
        public string FluidName { get; set; } = "Water";
        public CoolPropIncompressiblePurePropertyPackage() { Name = "CoolProp (Incompressible Fluids)"; }

        /// <summary>
        /// Any exception while loading the database is swallowed, so the list comes back empty, or
        /// holding only the compounds read before the failure. CoolProp itself offers its own fixed
        /// set of incompressible fluids, not a compound database.
        /// </summary>
        internal static Dictionary<string, string> DatabaseFluids()
        {
            var d = new Dictionary<string, string>();
            try { foreach (var c in ConstantProperties.LoadDefaultDatabase()) d[c.Name] = c.Formula; } catch (Exception) { }
            return d;
        }
    }

    public class CoolPropIncompressibleMixturePropertyPackage : PropertyPackage
    {
        [JsonIgnore] public CoolPropInterface_Xamarin.CoolPropObject CoolProp { get; set; }
        /// <summary>Solutes offered (the compounds of the stand-in's database) -> formula.</summary>
        [JsonIgnore] public Dictionary<string, string> SolutionDataList { get { return CoolPropIncompressiblePurePropertyPackage.DatabaseFluids(); } }
        public string SolventCompound { get; set; } = "";
        public string SoluteCompound { get; set; } = "";
        public string SoluteName { get; set; } = "";
        public CoolPropIncompressibleMixturePropertyPackage() { Name = "CoolProp (Incompressible Mixtures)"; }
    }

    /// <summary>Settings of the phase envelope utility (SI).</summary>
    public class PhaseEnvelopeOptions
    {
        public bool QualityLine { get; set; }
        public double QualityValue { get; set; } = 0.5;
        public bool StabilityCurve { get; set; }
        public bool PhaseIdentificationCurve { get; set; }
        public bool OperatingPoint { get; set; } = true;
        public bool BubbleUseCustomParameters { get; set; }
        public string BubbleCurveInitialFlash { get; set; } = "PVF";
        public double BubbleCurveInitialPressure { get; set; } = 101325;
        public double BubbleCurveInitialTemperature { get; set; } = 200;
        public double BubbleCurveMaximumTemperature { get; set; } = 2000;
        public double BubbleCurveDeltaP { get; set; } = 101325;
        public double BubbleCurveDeltaT { get; set; } = 5;
        public int BubbleCurveMaximumPoints { get; set; } = 300;
        public bool DewUseCustomParameters { get; set; }
        public string DewCurveInitialFlash { get; set; } = "PVF";
        public double DewCurveInitialPressure { get; set; } = 101325;
        public double DewCurveInitialTemperature { get; set; } = 200;
        public double DewCurveMaximumTemperature { get; set; } = 2000;
        public double DewCurveDeltaP { get; set; } = 101325;
        public double DewCurveDeltaT { get; set; } = 5;
        public int DewCurveMaximumPoints { get; set; } = 300;
    }
}

namespace PortableDTL.DTL.SimulationObjects.PropertyPackages.Auxiliary
{
    /// <summary>PC-SAFT compound parameters.</summary>
    public class PCSParam
    {
        public string compound { get; set; } = "";
        public string casno { get; set; } = "";
        public double mw { get; set; }
        public double m { get; set; }
        public double sigma { get; set; }
        public double epsilon { get; set; }
        /// <summary>Three lines: number of sites, association volume matrix, association energy matrix.</summary>
        public string associationparams { get; set; } = "";
    }

    public class PCSIP
    {
        public string compound1 { get; set; } = "";
        public string compound2 { get; set; } = "";
        public double kij { get; set; }
    }

    public class NRTL_IPData
    {
        public double A12 { get; set; }
        public double A21 { get; set; }
        public double alpha12 { get; set; } = 0.3;
    }

    public class UNIQUAC_IPData
    {
        public double A12 { get; set; }
        public double A21 { get; set; }
    }

    public class PR_IPData
    {
        public double kij { get; set; }
    }

    public class LKP_IPData
    {
        public double kij { get; set; }
    }

    /// <summary>Modified UNIFAC (Dortmund) subgroup names by subgroup id.</summary>
    public class Modfac
    {
        private static readonly string[] names =
        {
            "", "CH3", "CH2", "CH", "C", "CH2=CH", "CH=CH", "CH2=C", "CH=C", "ACH", "AC", "ACCH3", "ACCH2", "ACCH",
            "OH(P)", "CH3OH", "H2O", "ACOH", "CH3CO", "CH2CO", "CHO", "CH3COO", "CH2COO", "HCOO", "CH3O", "CH2O", "CHO(ether)",
        };

        /// <summary>
        /// Only ids 1 to 26 have names here, while the Modified UNIFAC (Dortmund) subgroup table
        /// runs much further. Any other id, 0 and negatives included, gives "Group " followed by
        /// the number, for example 40 gives "Group 40".
        /// </summary>
        public string ID2Group(int id)
        {
            return id > 0 && id < names.Length ? names[id] : "Group " + id.ToString(CultureInfo.InvariantCulture);
        }
    }
}

namespace PortableDTL.Thermodynamics
{
    using PortableDTL.DTL.SimulationObjects.PropertyPackages;

    /// <summary>Creates property packages from the names the app shows.</summary>
    public class Calculator
    {
        public PropertyPackage GetPropPackInstance(string name, bool comode)
        {
            PropertyPackage pp;
            switch (name)
            {
                case "Raoult's Law": pp = new RaoultPropertyPackage(); break;
                case "Ideal Gas": pp = new IdealGasPropertyPackage(); break;
                case "Peng-Robinson (PR)": pp = new PengRobinsonPropertyPackage(); break;
                case "Soave-Redlich-Kwong (SRK)": pp = new SoaveRedlichKwongPropertyPackage(); break;
                case "Lee-Kesler-Plöcker": pp = new LKPPropertyPackage(); break;
                case "GERG-2008": pp = new GERG2008PropertyPackage(); break;
                case "PC-SAFT": pp = new PCSAFT2PropertyPackage(); break;
                case "NRTL": pp = new NRTLPropertyPackage(); break;
                case "UNIQUAC": pp = new UNIQUACPropertyPackage(); break;
                case "Modified UNIFAC (Dortmund)": pp = new MODFACPropertyPackage(); break;
                case "CoolProp": pp = new CoolPropPropertyPackage(); break;
                case "CoolProp (Incompressible Fluids)": pp = new CoolPropIncompressiblePurePropertyPackage(); break;
                case "CoolProp (Incompressible Mixtures)": pp = new CoolPropIncompressibleMixturePropertyPackage(); break;
                default: pp = new PropertyPackage { Name = name }; break;
            }
            pp.Tag = pp.Name;
            return pp;
        }
    }
}

namespace PortableDTL.DTL.Databases
{
    /// <summary>
    /// Reads a user compound database. The stand-in's own form: one element per compound, values
    /// as attributes in SI (K, Pa, m3/kmol, kg/kmol, kJ/kg, kJ/mol for fusion, kg/m3), for example
    /// <code>
    /// &lt;compounds&gt;
    ///   &lt;compound name="Water" formula="H2O" cas="7732-18-5" mw="18.015" tc="647.1" pc="22055000" vc="0.0559"
    ///             w="0.345" tb="373.15" tf="273.15" hfus="6.01" hf="-13423" gf="-12689" rho25="997"
    ///             cp="32.24 0.001924 1.055e-05 -3.596e-09" /&gt;
    /// &lt;/compounds&gt;
    /// </code>
    /// cp holds the ideal-gas Cp coefficients A B C D (kJ/[kmol.K], Cp = A + BT + CT^2 + DT^3).
    /// Element and attribute names are matched case-insensitively; missing values are 0.
    /// </summary>
    public static class UserDB
    {
        public static ConstantProperties[] ReadComps(XDocument xdoc)
        {
            var list = new List<ConstantProperties>();
            if (xdoc == null || xdoc.Root == null) return list.ToArray();
            foreach (var el in xdoc.Root.Descendants().Where(e => e.Name.LocalName.Equals("compound", StringComparison.OrdinalIgnoreCase)))
            {
                Func<string, string> s = a => el.Attributes().FirstOrDefault(x => x.Name.LocalName.Equals(a, StringComparison.OrdinalIgnoreCase))?.Value ?? "";
                Func<string, double> d = a => double.TryParse(s(a), NumberStyles.Float, CultureInfo.InvariantCulture, out var v) ? v : 0.0;
                var name = s("name");
                if (name == "") continue;
                var cp = new ConstantProperties
                {
                    Name = name, Formula = s("formula"), CAS_Number = s("cas"), OriginalDB = "User",
                    Molar_Weight = d("mw"), Critical_Temperature = d("tc"), Critical_Pressure = d("pc"), Critical_Volume = d("vc"),
                    Acentric_Factor = d("w"), Normal_Boiling_Point = d("tb"), TemperatureOfFusion = d("tf"), EnthalpyOfFusionAtTf = d("hfus"),
                    IG_Enthalpy_of_Formation_25C = d("hf"), IG_Gibbs_Energy_of_Formation_25C = d("gf"), Liquid_Density_25C = d("rho25"),
                };
                var cpc = s("cp").Split(new[] { ' ', ';' }, StringSplitOptions.RemoveEmptyEntries)
                    .Select(t => double.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, out var v) ? v : 0.0).ToList();
                while (cpc.Count < 4) cpc.Add(0.0);
                cp.IG_Cp_Coefficients = cpc.Take(4).ToArray();
                if (cp.Critical_Volume > 0 && cp.Critical_Temperature > 0)
                    cp.Critical_Compressibility = cp.Critical_Pressure * cp.Critical_Volume / (8314.46 * cp.Critical_Temperature);
                list.Add(cp);
            }
            return list.ToArray();
        }
    }
}

namespace CoolPropInterface_Xamarin
{
    /// <summary>Stand-in of the native CoolProp wrapper (the ideal model needs nothing from it).</summary>
    public class CoolPropObject
    {
        public CoolPropObject() { }
    }
}
