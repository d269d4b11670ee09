// Engine stand-in: the enumerations of the simulation engine's interface layer, as the app and
// the VB flowsheet base use them.
namespace PortableInterfaces.Enums
{
    public enum PropertyType
    {
        /// <summary>Every property.</summary>
        ALL = 0,
        /// <summary>Writable only (inputs).</summary>
        WR = 1,
        /// <summary>Read only (results).</summary>
        RO = 2,
        /// <summary>Read and write.</summary>
        RW = 3,
        WR_RW = 4,
        RO_RW = 5,
    }

    public enum StreamSpec
    {
        Pressure_and_Temperature = 0,
        Pressure_and_Enthalpy = 1,
        Pressure_and_Entropy = 2,
        Temperature_and_VaporFraction = 3,
        Pressure_and_VaporFraction = 4,
    }

    /// <summary>Quantity kinds; the names are listed to the user by CalculatorView.</summary>
    public enum UnitOfMeasure
    {
        none,
        temperature,
        pressure,
        deltaP,
        deltaT,
        heatflow,
        distance,
        diameter,
        thickness,
        volume,
        mass,
        density,
        amount,
        molarflow,
        molar_flow,
        massflow,
        volumetricFlow,
        enthalpy,
        molar_enthalpy,
        entropy,
        molar_entropy,
        heatCapacityCp,
        heat_transf_coeff,
        foulingfactor,
        area,
        viscosity,
        cinematic_viscosity,
        thermalConductivity,
        surfaceTension,
        molecularWeight,
        molar_volume,
        mass_concentration,
        molar_concentration,
        molecular_flowrate,
        velocity,
        time,
        reac_rate,
        compressibility,
        head,
    }

    public enum AdjustVarType
    {
        None = 0,
        Manipulated = 1,
        Controlled = 2,
        Referenced = 3,
    }

    public enum ReportFormat
    {
        PDF = 0,
        Text = 1,
    }

    public enum PhaseName
    {
        Mixture = 0,
        Vapor = 1,
        Liquid = 2,
        Solid = 3,
    }

    /// <summary>UI positions 0..6 follow this order.</summary>
    public enum ReactionBasis
    {
        Activity = 0,
        Concentration = 1,
        Fugacity = 2,
        MassConc = 3,
        MolarFrac = 4,
        PartialPressure = 5,
        MassFrac = 6,
    }

    public enum ReactionType
    {
        Conversion = 0,
        Equilibrium = 1,
        Kinetic = 2,
        HeterogeneousCatalytic = 3,
    }

    public enum StabilityTestSeverity
    {
        Low = 0,
        Medium = 1,
        High = 2,
    }
}

namespace PortableInterfaces.Enums.GraphicObjects
{
    /// <summary>
    /// Object kinds. Pairs of names for the same kind share one value (aliases), except the names
    /// that appear side by side in one switch of the property editor, which must differ.
    /// </summary>
    public enum ObjectType
    {
        GO_Invalid = -1,
        MaterialStream = 0,
        EnergyStream = 1,
        Mixer = 2, OT_Mixer = 2,
        Splitter = 3, OT_Splitter = 3,
        Heater = 4, OT_Heater = 4,
        OT_Cooler = 5, Cooler = 5,
        Pump = 6, OT_Pump = 6,
        Valve = 7, OT_Valve = 7,
        Vessel = 8, OT_Vessel = 8,
        ExpanderCompressor = 9, Compressor = 9, Expander = 9,
        OT_Expander = 10,
        HeatExchanger = 11,
        ShortcutColumn = 12,
        DistillationColumn = 13,
        AbsorptionColumn = 14,
        ComponentSeparator = 15, OT_Separator = 15, SeparatorCompoundSeparation = 15,
        SeparatorSectionSeparation = 16,
        SolidSeparator = 17, SolidsSeparator = 17,
        Pipe = 18,
        Recycle = 19, OT_Recycle = 19,
        OT_Reciclo = 20,
        OT_Adjust = 21, OT_Ajuste = 21,
        ConversionReactor = 22, RCT_Conversion = 22,
        EquilibriumReactor = 23, RCT_Equilibrium = 23,
        GibbsReactor = 24, RCT_Gibbs = 24,
        CSTR = 25, RCT_CSTR = 25,
        PFR = 26, RCT_PFR = 26,
        NodeIn = 27,
        NodeOut = 28,
        GO_Table = 40, Table = 40,
        GO_Text = 41, Text = 41,
        GO_Image = 42,
        GO_Rectangle = 43,
        GO_Ellipse = 44,
        GO_Shape = 45,
        GO_Plugin = 46,
        AdjustLink = 47,
    }
}

namespace PortableSharedClasses.SystemsOfUnits
{
    /// <summary>
    /// Host of <c>Enums.StabTestSeverity</c>, which BinaryEnvelopeView reaches with only
    /// <c>using PortableInterfaces;</c> and <c>using PortableSharedClasses.SystemsOfUnits;</c>
    /// (a using directive does not import the nested namespace PortableInterfaces.Enums).
    /// Its members are values of <see cref="PortableInterfaces.Enums.StabilityTestSeverity"/>.
    /// </summary>
    public static class Enums
    {
        public static class StabTestSeverity
        {
            public const PortableInterfaces.Enums.StabilityTestSeverity Fast = PortableInterfaces.Enums.StabilityTestSeverity.Low;
            public const PortableInterfaces.Enums.StabilityTestSeverity Normal = PortableInterfaces.Enums.StabilityTestSeverity.Medium;
        }
    }
}

// Namespaces the app imports without using any member of them.
namespace PortableInterfaces.Interfaces.UnitOfMeasure { internal static class NamespacePlaceholder { } }
namespace PortableInterfaces.Interfaces.Flowsheet { internal static class NamespacePlaceholder { } }
namespace PortableSharedClasses.Structures { internal static class NamespacePlaceholder { } }
namespace PortableSharedClasses.StaticMethods { internal static class NamespacePlaceholder { } }
namespace PortableSharedClasses.Enums.GraphicObjects { internal static class NamespacePlaceholder { } }
