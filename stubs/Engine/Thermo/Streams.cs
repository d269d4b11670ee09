// Engine stand-in: material and energy streams. A material stream holds its phases (0 overall,
// 1 overall liquid, 2 vapour, 3 liquid 1, 4 liquid 2, 7 solid), each with SI properties and a
// compound list, and flashes itself with its property package at its state specification.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using Newtonsoft.Json;
using PortableDTL.DTL.SimulationObjects.PropertyPackages;
using PortableInterfaces;
using PortableInterfaces.Enums;
using PortableSharedClasses.BaseClasses;
using PortableSharedClasses.SystemsOfUnits;

namespace PortableDTL.DTL.SimulationObjects.Streams
{
    /// <summary>Phase properties, SI (enthalpy kJ/kg, entropy kJ/[kg.K], flows kg/s, mol/s, m3/s).</summary>
    public class PhaseProperties
    {
        public double? temperature, pressure, enthalpy, entropy, molar_enthalpy, molar_entropy;
        public double? molarfraction, massfraction, molarflow, massflow, volumetric_flow;
        public double? density, molecularWeight, heatCapacityCp, heatCapacityCv, viscosity, kinematic_viscosity;
        public double? thermalConductivity, compressibilityFactor, surfaceTension;

        public PhaseProperties Clone() { return (PhaseProperties)MemberwiseClone(); }
    }

    public class Phase
    {
        public string Name { get; set; }
        public int ID { get; set; }
        public PhaseProperties Properties { get; set; } = new PhaseProperties();
        public Dictionary<string, ICompound> Compounds { get; set; } = new Dictionary<string, ICompound>();

        public Phase() { }

        public Phase(string name, int id) { Name = name; ID = id; }
    }

    public class MaterialStream : SimulationObjects_BaseClass
    {
        public static readonly int[] PhaseIDs = { 0, 1, 2, 3, 4, 7 };
        private static readonly string[] PhaseNames = { "Mixture", "OverallLiquid", "Vapor", "Liquid1", "Liquid2", "Solid" };

        [JsonIgnore] public Dictionary<int, Phase> Phases { get; set; } = new Dictionary<int, Phase>();

        public StreamSpec SpecType { get; set; } = StreamSpec.Pressure_and_Temperature;

        public string Description { get; set; } = "";

        public MaterialStream() : this("", "") { }

        public MaterialStream(string name, string description)
        {
            if (!string.IsNullOrEmpty(name)) Name = name;
            Description = description ?? "";
            for (int i = 0; i < PhaseIDs.Length; i++) Phases[PhaseIDs[i]] = new Phase(PhaseNames[i], PhaseIDs[i]);
            var p0 = Phases[0].Properties;
            p0.temperature = 298.15;
            p0.pressure = 101325;
            p0.massflow = 1.0;
            Phases[2].Properties.molarfraction = 0.0;
        }

        /// <summary>Adds a compound entry to every phase (no-op if present).</summary>
        public void AddCompound(string name, ICompoundConstantProperties cprops)
        {
            foreach (var p in Phases.Values)
            {
                if (p.Compounds.ContainsKey(name)) continue;
                p.Compounds.Add(name, new Compound(name, "") { ConstantProperties = cprops, MoleFraction = 0.0, MassFraction = 0.0 });
            }
        }

        public void RemoveCompound(string name)
        {
            foreach (var p in Phases.Values) p.Compounds.Remove(name);
        }

        /// <summary>Makes the compound lists match the flowsheet's selected compounds.</summary>
        public void SyncCompounds()
        {
            var fs = GetFlowsheet();
            if (fs == null) return;
            foreach (var n in Phases[0].Compounds.Keys.ToList()) if (!fs.SelectedCompounds.ContainsKey(n)) RemoveCompound(n);
            foreach (var kv in fs.SelectedCompounds) AddCompound(kv.Key, kv.Value);
        }

        [JsonIgnore] public List<string> CompoundNames { get { return Phases[0].Compounds.Keys.ToList(); } }

        [JsonIgnore] public List<ConstantProperties> CompoundConstants
        {
            get { return Phases[0].Compounds.Values.Select(c => (ConstantProperties)c.ConstantProperties).ToList(); }
        }

        public double[] GetOverallMoleComposition() { return Phases[0].Compounds.Values.Select(c => c.MoleFraction.GetValueOrDefault()).ToArray(); }

        /// <summary>Sets the overall mole fractions (normalised) and the matching mass fractions.</summary>
        public void SetOverallMoleComposition(double[] z)
        {
            var comps = Phases[0].Compounds.Values.ToList();
            double s = z.Sum();
            for (int i = 0; i < comps.Count; i++) comps[i].MoleFraction = s > 0 ? z[i] / s : 1.0 / comps.Count;
            UpdateMassFractionsFromMole(0);
        }

        private void UpdateMassFractionsFromMole(int phase)
        {
            var comps = Phases[phase].Compounds.Values.ToList();
            double mw = comps.Sum(c => c.MoleFraction.GetValueOrDefault() * c.ConstantProperties.Molar_Weight);
            foreach (var c in comps) c.MassFraction = mw > 0 ? c.MoleFraction.GetValueOrDefault() * c.ConstantProperties.Molar_Weight / mw : 0.0;
        }

        public void NormalizeOverallMoleComposition()
        {
            var comps = Phases[0].Compounds.Values.ToList();
            if (comps.Count == 0) return;
            double s = comps.Sum(c => c.MoleFraction.GetValueOrDefault());
            foreach (var c in comps) c.MoleFraction = s > 0 ? c.MoleFraction.GetValueOrDefault() / s : 1.0 / comps.Count;
        }

        public void NormalizeOverallMassComposition()
        {
            var comps = Phases[0].Compounds.Values.ToList();
            if (comps.Count == 0) return;
            double s = comps.Sum(c => c.MassFraction.GetValueOrDefault());
            if (s <= 0) { UpdateMassFractionsFromMole(0); return; }
            foreach (var c in comps) c.MassFraction = c.MassFraction.GetValueOrDefault() / s;
        }

        /// <summary>Copies the overall composition to every other phase.</summary>
        public void EqualizeOverallComposition()
        {
            foreach (var p in Phases.Values)
            {
                if (p.ID == 0) continue;
                foreach (var kv in Phases[0].Compounds)
                {
                    if (!p.Compounds.ContainsKey(kv.Key)) continue;
                    p.Compounds[kv.Key].MoleFraction = kv.Value.MoleFraction;
                    p.Compounds[kv.Key].MassFraction = kv.Value.MassFraction;
                }
            }
        }

        /// <summary>A detached copy carrying this stream's package, compounds and overall state (for the utilities).</summary>
        public MaterialStream CreateMixture()
        {
            var ms = new MaterialStream("", "");
            ms.SetFlowsheet(GetFlowsheet());
            ms.PropertyPackage = PropertyPackage;
            ms.CopyFrom(this);
            return ms;
        }

        /// <summary>Copies phases (values, compositions, compound links) and the spec from another stream.</summary>
        public void CopyFrom(MaterialStream other)
        {
            SpecType = other.SpecType;
            Phases = new Dictionary<int, Phase>();
            foreach (var kv in other.Phases)
            {
                var p = new Phase(kv.Value.Name, kv.Value.ID) { Properties = kv.Value.Properties.Clone() };
                foreach (var c in kv.Value.Compounds)
                    p.Compounds.Add(c.Key, new Compound(c.Key, "") { ConstantProperties = c.Value.ConstantProperties, MoleFraction = c.Value.MoleFraction, MassFraction = c.Value.MassFraction, MolarFlow = c.Value.MolarFlow, MassFlow = c.Value.MassFlow });
                Phases[kv.Key] = p;
            }
        }

        /// <summary>Clears every calculated value, keeping the feed specification.</summary>
        public void Clear()
        {
            foreach (var p in Phases.Values)
            {
                if (p.ID == 0) continue;
                p.Properties = new PhaseProperties();
                foreach (var c in p.Compounds.Values) { c.MoleFraction = 0; c.MassFraction = 0; c.MolarFlow = 0; c.MassFlow = 0; }
            }
            Calculated = false;
        }

        public override void DeCalculate() { Calculated = false; }

        public override SimulationObjects_BaseClass Clone()
        {
            var c = (MaterialStream)base.Clone();
            c.CopyFrom(this);
            return c;
        }

        /// <summary>Flashes the stream with its property package: at args (a StreamSpec) if given, else at SpecType.</summary>
        public override void Calculate(object args = null)
        {
            var pp = PropertyPackage;
            if (pp == null) throw new Exception("No property package is associated with this stream.");
            if (Phases[0].Compounds.Count == 0) throw new Exception("The stream has no compounds.");
            var spec = args is StreamSpec s ? s : SpecType;
            pp.CurrentMaterialStream = this;
            pp.CalculateStream(this, spec);
            Calculated = true;
            ErrorMessage = "";
        }

        // ---- properties by key ----

        private static readonly string[] basicProps =
        {
            "PROP_MS_0", "PROP_MS_1", "PROP_MS_2", "PROP_MS_3", "PROP_MS_4", "PROP_MS_5", "PROP_MS_6", "PROP_MS_7", "PROP_MS_8", "PROP_MS_9",
            "PROP_MS_10", "PROP_MS_11", "PROP_MS_12", "PROP_MS_13", "PROP_MS_14", "PROP_MS_15", "PROP_MS_16", "PROP_MS_17", "PROP_MS_18", "PROP_MS_19",
            "PROP_MS_20", "PROP_MS_21", "PROP_MS_22", "PROP_MS_23", "PROP_MS_24", "PROP_MS_25", "PROP_MS_26", "PROP_MS_27", "PROP_MS_28", "PROP_MS_29",
        };
        private static readonly string[] writable = { "PROP_MS_0", "PROP_MS_1", "PROP_MS_2", "PROP_MS_3", "PROP_MS_4", "PROP_MS_5", "PROP_MS_6", "PROP_MS_9" };
        private static readonly string[] compProps = { "PROP_MS_102", "PROP_MS_103", "PROP_MS_104", "PROP_MS_105", "PROP_MS_106", "PROP_MS_107" };
        private static readonly string[] compWritable = { "PROP_MS_102", "PROP_MS_104" };

        private IEnumerable<string> CompoundKeys()
        {
            var names = Phases[0].Compounds.Count > 0 || GetFlowsheet() == null ? Phases[0].Compounds.Keys.ToList() : GetFlowsheet().SelectedCompounds.Keys.ToList();
            return names;
        }

        public override IEnumerable<string> GetProperties(PropertyType proptype)
        {
            var list = new List<string>();
            bool wr = proptype == PropertyType.WR || proptype == PropertyType.WR_RW || proptype == PropertyType.RW;
            bool ro = proptype == PropertyType.RO;
            foreach (var p in basicProps)
                if (proptype == PropertyType.ALL || proptype == PropertyType.RO_RW || (wr && writable.Contains(p)) || (ro && !writable.Contains(p))) list.Add(p);
            foreach (var p in compProps)
                if (proptype == PropertyType.ALL || proptype == PropertyType.RO_RW || (wr && compWritable.Contains(p)) || (ro && !compWritable.Contains(p)))
                    foreach (var c in CompoundKeys()) list.Add(p + "/" + c);
            return list;
        }

        /// <summary>The quantity kind of a key, used for its unit.</summary>
        private static string UnitKind(string key)
        {
            switch (key.Split('/')[0])
            {
                case "PROP_MS_0": return "temperature";
                case "PROP_MS_1": return "pressure";
                case "PROP_MS_2": case "PROP_MS_23": case "PROP_MS_24": case "PROP_MS_105": return "massflow";
                case "PROP_MS_3": case "PROP_MS_21": case "PROP_MS_22": case "PROP_MS_104": return "molarflow";
                case "PROP_MS_4": case "PROP_MS_25": case "PROP_MS_26": return "volumetricFlow";
                case "PROP_MS_5": return "enthalpy";
                case "PROP_MS_6": return "entropy";
                case "PROP_MS_7": return "molecularWeight";
                case "PROP_MS_8": case "PROP_MS_13": case "PROP_MS_14": return "density";
                case "PROP_MS_12": return "heatCapacityCp";
                case "PROP_MS_15": case "PROP_MS_16": return "viscosity";
                case "PROP_MS_17": case "PROP_MS_18": return "thermalConductivity";
                case "PROP_MS_20": return "surfaceTension";
                case "PROP_MS_27": return "molar_enthalpy";
                case "PROP_MS_28": return "molar_entropy";
                case "PROP_MS_29": return "heatflow";
                default: return "";
            }
        }

        internal static string UnitOf(string kind, IUnitsOfMeasure su)
        {
            if (kind == "") return "";
            su = su ?? new SI();
            var pi = typeof(IUnitsOfMeasure).GetProperty(kind);
            return pi == null ? "" : (string)pi.GetValue(su);
        }

        public override string GetPropertyUnit(string prop, IUnitsOfMeasure su = null) { return UnitOf(UnitKind(prop), su); }

        private double? RawValue(string prop)
        {
            var parts = prop.Split(new[] { '/' }, 2);
            var p0 = Phases[0].Properties; var pv = Phases[2].Properties; var pl = Phases[1].Properties;
            if (parts.Length == 2)
            {
                var name = parts[1];
                if (!Phases[0].Compounds.ContainsKey(name)) return null;
                switch (parts[0])
                {
                    case "PROP_MS_102": return Phases[0].Compounds[name].MoleFraction;
                    case "PROP_MS_103": return Phases[0].Compounds[name].MassFraction;
                    case "PROP_MS_104": return Phases[0].Compounds[name].MoleFraction.GetValueOrDefault() * p0.molarflow.GetValueOrDefault();
                    case "PROP_MS_105": return Phases[0].Compounds[name].MassFraction.GetValueOrDefault() * p0.massflow.GetValueOrDefault();
                    case "PROP_MS_106": return Phases[2].Compounds[name].MoleFraction;
                    case "PROP_MS_107": return Phases[1].Compounds[name].MoleFraction;
                }
                return null;
            }
            switch (prop)
            {
                case "PROP_MS_0": return p0.temperature;
                case "PROP_MS_1": return p0.pressure;
                case "PROP_MS_2": return p0.massflow;
                case "PROP_MS_3": return p0.molarflow;
                case "PROP_MS_4": return p0.volumetric_flow;
                case "PROP_MS_5": return p0.enthalpy;
                case "PROP_MS_6": return p0.entropy;
                case "PROP_MS_7": return p0.molecularWeight;
                case "PROP_MS_8": return p0.density;
                case "PROP_MS_9": return pv.molarfraction;
                case "PROP_MS_10": return pv.massfraction;
                case "PROP_MS_11": return pl.molarfraction;
                case "PROP_MS_12": return p0.heatCapacityCp;
                case "PROP_MS_13": return pv.density;
                case "PROP_MS_14": return pl.density;
                case "PROP_MS_15": return pv.viscosity;
                case "PROP_MS_16": return pl.viscosity;
                case "PROP_MS_17": return pv.thermalConductivity;
                case "PROP_MS_18": return pl.thermalConductivity;
                case "PROP_MS_19": return pv.compressibilityFactor;
                case "PROP_MS_20": return pl.surfaceTension;
                case "PROP_MS_21": return pv.molarflow;
                case "PROP_MS_22": return pl.molarflow;
                case "PROP_MS_23": return pv.massflow;
                case "PROP_MS_24": return pl.massflow;
                case "PROP_MS_25": return pv.volumetric_flow;
                case "PROP_MS_26": return pl.volumetric_flow;
                case "PROP_MS_27": return p0.molar_enthalpy;
                case "PROP_MS_28": return p0.molar_entropy;
                case "PROP_MS_29": return p0.massflow.HasValue && p0.enthalpy.HasValue ? p0.massflow * p0.enthalpy * 1000.0 : null;
            }
            return null;
        }

        public override object GetPropertyValue(string prop, IUnitsOfMeasure su = null)
        {
            var v = RawValue(prop);
            if (!v.HasValue) return 0.0;
            var kind = UnitKind(prop);
            if (su == null || kind == "") return v.Value;
            return UnitsConverter.ConvertFromSI(UnitOf(kind, su), v.Value);
        }

        public override bool SetPropertyValue(string prop, object value, IUnitsOfMeasure su = null)
        {
            double v = Convert.ToDouble(value, CultureInfo.InvariantCulture);
            var kind = UnitKind(prop);
            if (su != null && kind != "") v = UnitsConverter.ConvertToSI(UnitOf(kind, su), v);
            var p0 = Phases[0].Properties;
            var parts = prop.Split(new[] { '/' }, 2);
            if (parts.Length == 2)
            {
                if (!Phases[0].Compounds.ContainsKey(parts[1])) return false;
                if (parts[0] == "PROP_MS_102")
                {
                    Phases[0].Compounds[parts[1]].MoleFraction = v;
                    UpdateMassFractionsFromMole(0);
                    return true;
                }
                if (parts[0] == "PROP_MS_104")
                {
                    var flows = Phases[0].Compounds.ToDictionary(c => c.Key, c => c.Value.MoleFraction.GetValueOrDefault() * p0.molarflow.GetValueOrDefault());
                    flows[parts[1]] = v;
                    double tot = flows.Values.Sum();
                    foreach (var c in Phases[0].Compounds) c.Value.MoleFraction = tot > 0 ? flows[c.Key] / tot : 0.0;
                    UpdateMassFractionsFromMole(0);
                    p0.molarflow = tot; p0.massflow = null; p0.volumetric_flow = null;
                    return true;
                }
                return false;
            }
            switch (prop)
            {
                case "PROP_MS_0": p0.temperature = v; return true;
                case "PROP_MS_1": p0.pressure = v; return true;
                case "PROP_MS_2": p0.massflow = v; p0.molarflow = null; p0.volumetric_flow = null; return true;
                case "PROP_MS_3": p0.molarflow = v; p0.massflow = null; p0.volumetric_flow = null; return true;
                case "PROP_MS_4": p0.volumetric_flow = v; p0.massflow = null; p0.molarflow = null; return true;
                case "PROP_MS_5": p0.enthalpy = v; return true;
                case "PROP_MS_6": p0.entropy = v; return true;
                case "PROP_MS_9": Phases[2].Properties.molarfraction = v; return true;
            }
            return false;
        }

        public override string GetPropertyDescription(string label)
        {
            switch (label)
            {
                case "Flash Specification": return "The pair of state variables the stream is calculated from.";
                case "Temperature": return "Stream temperature (used by the T/P and T/VF specifications).";
                case "Pressure": return "Stream pressure (used by every specification except T/VF).";
                case "Specific Enthalpy": return "Mixture enthalpy per unit mass (used by the P/H specification).";
                case "Specific Entropy": return "Mixture entropy per unit mass (used by the P/S specification).";
                case "Vapor Phase Mole Fraction (spec)": return "Vapour mole fraction, 0 to 1 (used by the T/VF and P/VF specifications).";
                case "Mass Flow": return "Total mass flow. Entering it clears the molar and volumetric flows.";
                case "Molar Flow": return "Total molar flow. Entering it clears the mass and volumetric flows.";
                case "Volumetric Flow": return "Total volumetric flow at stream conditions. Entering it clears the mass and molar flows.";
            }
            return "";
        }

        // ---- save / load ----

        public override List<XElement> SaveData()
        {
            var list = base.SaveData();
            var phases = new XElement("Phases");
            foreach (var p in Phases.Values)
            {
                var pe = new XElement("Phase", new XAttribute("ID", p.ID), new XAttribute("Name", p.Name ?? ""));
                foreach (var f in typeof(PhaseProperties).GetFields())
                {
                    var v = (double?)f.GetValue(p.Properties);
                    if (v.HasValue) pe.Add(new XElement(f.Name, v.Value.ToString("R", CultureInfo.InvariantCulture)));
                }
                foreach (var c in p.Compounds.Values)
                    pe.Add(new XElement("Compound", new XAttribute("Name", c.Name ?? ""),
                        new XAttribute("MoleFraction", c.MoleFraction.GetValueOrDefault().ToString("R", CultureInfo.InvariantCulture)),
                        new XAttribute("MassFraction", c.MassFraction.GetValueOrDefault().ToString("R", CultureInfo.InvariantCulture))));
                phases.Add(pe);
            }
            list.Add(phases);
            return list;
        }

        public override bool LoadData(List<XElement> data)
        {
            base.LoadData(data);
            var phases = data.FirstOrDefault(e => e.Name.LocalName == "Phases");
            if (phases == null) return true;
            var fs = GetFlowsheet();
            foreach (var pe in phases.Elements("Phase"))
            {
                int id = int.Parse(pe.Attribute("ID").Value, CultureInfo.InvariantCulture);
                var p = new Phase((string)pe.Attribute("Name"), id);
                foreach (var f in typeof(PhaseProperties).GetFields())
                {
                    var el = pe.Element(f.Name);
                    if (el != null) f.SetValue(p.Properties, (double?)double.Parse(el.Value, CultureInfo.InvariantCulture));
                }
                foreach (var ce in pe.Elements("Compound"))
                {
                    var name = (string)ce.Attribute("Name");
                    ICompoundConstantProperties cp = null;
                    if (fs != null && fs.SelectedCompounds.ContainsKey(name)) cp = fs.SelectedCompounds[name];
                    else if (fs != null && fs.AvailableCompounds.ContainsKey(name)) cp = fs.AvailableCompounds[name];
                    else if (Phases.ContainsKey(id) && Phases[id].Compounds.ContainsKey(name)) cp = Phases[id].Compounds[name].ConstantProperties;
                    p.Compounds[name] = new Compound(name, "")
                    {
                        ConstantProperties = cp,
                        MoleFraction = double.Parse((string)ce.Attribute("MoleFraction"), CultureInfo.InvariantCulture),
                        MassFraction = double.Parse((string)ce.Attribute("MassFraction"), CultureInfo.InvariantCulture),
                    };
                }
                Phases[id] = p;
            }
            return true;
        }
    }

    public class EnergyStream : SimulationObjects_BaseClass
    {
        /// <summary>Energy flow, W.</summary>
        public double? EnergyFlow { get; set; } = 0.0;

        public string Description { get; set; } = "";

        public EnergyStream() { }

        public EnergyStream(string name, string description)
        {
            if (!string.IsNullOrEmpty(name)) Name = name;
            Description = description ?? "";
        }

        public override void Calculate(object args = null) { Calculated = true; }

        public override IEnumerable<string> GetProperties(PropertyType proptype)
        {
            return proptype == PropertyType.RO ? new List<string>() : new List<string> { "PROP_ES_0" };
        }

        public override string GetPropertyUnit(string prop, IUnitsOfMeasure su = null)
        {
            return prop == "PROP_ES_0" ? MaterialStream.UnitOf("heatflow", su) : "";
        }

        public override object GetPropertyValue(string prop, IUnitsOfMeasure su = null)
        {
            if (prop != "PROP_ES_0") return 0.0;
            var v = EnergyFlow.GetValueOrDefault();
            return su == null ? v : UnitsConverter.ConvertFromSI(su.heatflow, v);
        }

        public override bool SetPropertyValue(string prop, object value, IUnitsOfMeasure su = null)
        {
            if (prop != "PROP_ES_0") return false;
            double v = Convert.ToDouble(value, CultureInfo.InvariantCulture);
            EnergyFlow = su == null ? v : UnitsConverter.ConvertToSI(su.heatflow, v);
            return true;
        }

        public override string GetPropertyDescription(string label)
        {
            return label.StartsWith("Energy") ? "Heat or work flow carried by the stream." : "";
        }
    }
}
