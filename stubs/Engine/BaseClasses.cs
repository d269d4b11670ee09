// Engine stand-in: compound data records, compounds in a phase, reactions and reaction sets.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json;
using PortableInterfaces;
using PortableInterfaces.Enums;

namespace PortableSharedClasses.BaseClasses
{
    /// <summary>
    /// Pure-compound constants, in SI (K, Pa, m3/kmol, kg/kmol, kJ/kg for formation properties)
    /// except where noted. JSON (de)serialisable.
    /// </summary>
    public class ConstantProperties : ICompoundConstantProperties
    {
        public string Name { get; set; } = "";
        public int ID { get; set; }
        public string OriginalDB { get; set; } = "Default";
        public string CurrentDB { get; set; } = "Default";
        public string Formula { get; set; } = "";
        public string SMILES { get; set; } = "";
        public string InChI { get; set; } = "";
        public string CAS_Number { get; set; } = "";
        /// <summary>kg/kmol.</summary>
        public double Molar_Weight { get; set; }
        /// <summary>K.</summary>
        public double Critical_Temperature { get; set; }
        /// <summary>Pa.</summary>
        public double Critical_Pressure { get; set; }
        /// <summary>m3/kmol.</summary>
        public double Critical_Volume { get; set; }
        public double Critical_Compressibility { get; set; }
        public double Acentric_Factor { get; set; }
        /// <summary>Ideal gas heat of formation at 25 C, kJ/kg.</summary>
        public double IG_Enthalpy_of_Formation_25C { get; set; }
        /// <summary>Ideal gas Gibbs energy of formation at 25 C, kJ/kg.</summary>
        public double IG_Gibbs_Energy_of_Formation_25C { get; set; }
        /// <summary>K.</summary>
        public double Normal_Boiling_Point { get; set; }
        /// <summary>K.</summary>
        public double TemperatureOfFusion { get; set; }
        /// <summary>kJ/mol.</summary>
        public double EnthalpyOfFusionAtTf { get; set; }
        public double Chao_Seader_Acentricity { get; set; }
        public double Chao_Seader_Solubility_Parameter { get; set; }
        /// <summary>mL/mol.</summary>
        public double Chao_Seader_Liquid_Molar_Volume { get; set; }
        public double Z_Rackett { get; set; }
        /// <summary>Liquid density at 25 C, kg/m3 (0 = use Rackett).</summary>
        public double Liquid_Density_25C { get; set; }
        public double PR_Volume_Translation_Coefficient { get; set; }
        public double SRK_Volume_Translation_Coefficient { get; set; }
        public double UNIQUAC_R { get; set; }
        public double UNIQUAC_Q { get; set; }
        /// <summary>Ideal gas Cp = A + B T + C T^2 + D T^3 (T in K), kJ/(kmol.K).</summary>
        public double[] IG_Cp_Coefficients { get; set; } = new double[4];
        /// <summary>Element symbol -> atoms per molecule (for the Gibbs reactor).</summary>
        public Dictionary<string, double> Elements { get; set; } = new Dictionary<string, double>();
        /// <summary>Modified UNIFAC group id -> count (may be null).</summary>
        public Dictionary<int, double> MODFACGroups { get; set; }
        public bool IsSalt { get; set; }
        public bool IsIon { get; set; }
        public bool IsBlackOil { get; set; }
        public bool IsHYPO { get; set; }

        // Correlation validity ranges (K; 0 = unset).
        public double Vapor_Viscosity_Tmin { get; set; }
        public double Vapor_Viscosity_Tmax { get; set; }
        public double Vapor_Thermal_Conductivity_Tmin { get; set; }
        public double Vapor_Thermal_Conductivity_Tmax { get; set; }
        public double Liquid_Heat_Capacity_Tmin { get; set; }
        public double Liquid_Heat_Capacity_Tmax { get; set; }
        public double HVap_TMIN { get; set; }
        public double HVap_TMAX { get; set; }
        public double Vapor_Pressure_TMIN { get; set; }
        public double Vapor_Pressure_TMAX { get; set; }
        public double Surface_Tension_Tmin { get; set; }
        public double Surface_Tension_Tmax { get; set; }
        public double Liquid_Density_Tmin { get; set; }
        public double Liquid_Density_Tmax { get; set; }
        public double Liquid_Thermal_Conductivity_Tmin { get; set; }
        public double Liquid_Thermal_Conductivity_Tmax { get; set; }
        public double Solid_Density_Tmin { get; set; }
        public double Solid_Density_Tmax { get; set; }
        public double Solid_Heat_Capacity_Tmin { get; set; }
        public double Solid_Heat_Capacity_Tmax { get; set; }

        public ConstantProperties Clone()
        {
            return JsonConvert.DeserializeObject<ConstantProperties>(JsonConvert.SerializeObject(this));
        }

        /// <summary>
        /// Reads the compound data file shipped with the engine (Data/compounds.json next to the
        /// assembly) and fills in the derived constants.
        /// </summary>
        public static List<ConstantProperties> LoadDefaultDatabase()
        {
            var path = Path.Combine(AppContext.BaseDirectory, "Data", "compounds.json");
            if (!File.Exists(path))
                path = Path.Combine(Path.GetDirectoryName(typeof(ConstantProperties).Assembly.Location) ?? "", "Data", "compounds.json");
            var list = Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(path))["Compounds"].ToObject<List<ConstantProperties>>();
            int id = 1;
            foreach (var c in list)
            {
                c.ID = id++;
                c.OriginalDB = "Default";
                c.CurrentDB = "Default";
                if (c.Critical_Compressibility == 0 && c.Critical_Volume > 0)
                    c.Critical_Compressibility = c.Critical_Pressure * c.Critical_Volume / (8314.46 * c.Critical_Temperature);
                if (c.Z_Rackett == 0)
                    c.Z_Rackett = 0.29056 - 0.08775 * c.Acentric_Factor;
                if (c.Chao_Seader_Acentricity == 0)
                    c.Chao_Seader_Acentricity = c.Acentric_Factor;
                if (c.Vapor_Pressure_TMAX == 0)
                {
                    c.Vapor_Pressure_TMIN = c.TemperatureOfFusion > 0 ? c.TemperatureOfFusion : 0.4 * c.Critical_Temperature;
                    c.Vapor_Pressure_TMAX = c.Critical_Temperature;
                }
                if (c.Liquid_Density_Tmax == 0)
                {
                    c.Liquid_Density_Tmin = c.Vapor_Pressure_TMIN;
                    c.Liquid_Density_Tmax = c.Critical_Temperature;
                }
            }
            return list;
        }
    }

    /// <summary>A compound inside a phase. Fractions and flows are null until calculated (SI).</summary>
    public class Compound : ICompound
    {
        public Compound() { }

        public Compound(string name, string description)
        {
            Name = name;
            Description = description;
        }

        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
        public double? MoleFraction { get; set; } = 0.0;
        public double? MassFraction { get; set; } = 0.0;
        /// <summary>mol/s.</summary>
        public double? MolarFlow { get; set; } = 0.0;
        /// <summary>kg/s.</summary>
        public double? MassFlow { get; set; } = 0.0;
        public double? PartialPressure { get; set; } = 0.0;
        [JsonConverter(typeof(ConstantPropertiesConverter))]
        public ICompoundConstantProperties ConstantProperties { get; set; }

        public Compound Clone()
        {
            var c = (Compound)MemberwiseClone();
            return c;
        }
    }

    /// <summary>Reads an ICompoundConstantProperties as a ConstantProperties record.</summary>
    public class ConstantPropertiesConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return typeof(ICompoundConstantProperties).IsAssignableFrom(objectType);
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            return reader.TokenType == JsonToken.Null ? null : serializer.Deserialize<ConstantProperties>(reader);
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            serializer.Serialize(writer, value);
        }
    }

    /// <summary>A compound's part in a reaction.</summary>
    public class ReactionStoichBase
    {
        public ReactionStoichBase() { }

        public ReactionStoichBase(string compName, double stoichCoeff, bool isBaseReactant, double directOrder, double reverseOrder)
        {
            CompName = compName;
            StoichCoeff = stoichCoeff;
            IsBaseReactant = isBaseReactant;
            DirectOrder = directOrder;
            ReverseOrder = reverseOrder;
        }

        public string CompName { get; set; } = "";
        /// <summary>Negative for reactants, positive for products.</summary>
        public double StoichCoeff { get; set; }
        public bool IsBaseReactant { get; set; }
        public double DirectOrder { get; set; }
        public double ReverseOrder { get; set; }
    }

    public class Reaction : IReaction
    {
        public Reaction() { }

        public Reaction(string name, string id, string description)
        {
            Name = name;
            ID = id;
            Description = description;
        }

        public string ID { get; set; } = "";
        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
        public ReactionType ReactionType { get; set; } = ReactionType.Conversion;
        public Dictionary<string, ReactionStoichBase> Components { get; set; } = new Dictionary<string, ReactionStoichBase>();
        public string BaseReactant { get; set; } = "";
        public PhaseName ReactionPhase { get; set; } = PhaseName.Vapor;
        public ReactionBasis ReactionBasis { get; set; } = ReactionBasis.MolarFrac;
        /// <summary>Conversion reactions: conversion of the base reactant in %, as an
        /// expression of T (K) or a number.</summary>
        public string Expression { get; set; } = "0";
        /// <summary>Equilibrium reactions: a fixed equilibrium constant (0 = from Gibbs energies).</summary>
        public double ConstantKeqValue { get; set; }
        public double Tmin { get; set; } = 0;
        public double Tmax { get; set; } = 2000;
        /// <summary>Kinetic rate constants k = A exp(-E/RT), E in J/mol.</summary>
        public double A_Forward { get; set; }
        public double E_Forward { get; set; }
        public double A_Reverse { get; set; }
        public double E_Reverse { get; set; }
        public string ConcUnit { get; set; } = "mol/m3";
        public string VelUnit { get; set; } = "mol/[m3.s]";
        /// <summary>Heat of reaction, kJ/kmol of base compound.</summary>
        public double ReactionHeat { get; set; }

        public Reaction Clone()
        {
            var r = (Reaction)MemberwiseClone();
            r.Components = Components.ToDictionary(kv => kv.Key,
                kv => new ReactionStoichBase(kv.Value.CompName, kv.Value.StoichCoeff, kv.Value.IsBaseReactant, kv.Value.DirectOrder, kv.Value.ReverseOrder));
            return r;
        }
    }

    /// <summary>A reaction's membership in a set.</summary>
    public class ReactionSetBase
    {
        public ReactionSetBase() { }

        public ReactionSetBase(string reactionID, int rank, bool isActive)
        {
            ReactionID = reactionID;
            Rank = rank;
            IsActive = isActive;
        }

        public string ReactionID { get; set; } = "";
        public int Rank { get; set; }
        public bool IsActive { get; set; }
    }

    public class ReactionSet : IReactionSet
    {
        public ReactionSet() { }

        public ReactionSet(string id, string name, string description)
        {
            ID = id;
            Name = name;
            Description = description;
        }

        public string ID { get; set; } = "";
        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
        public Dictionary<string, ReactionSetBase> Reactions { get; set; } = new Dictionary<string, ReactionSetBase>();

        public ReactionSet Clone()
        {
            var s = new ReactionSet(ID, Name, Description);
            foreach (var kv in Reactions)
                s.Reactions.Add(kv.Key, new ReactionSetBase(kv.Value.ReactionID, kv.Value.Rank, kv.Value.IsActive));
            return s;
        }
    }
}
