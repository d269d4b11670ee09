// Engine stand-in: the interface layer of the simulation engine (flowsheet, simulation objects,
// graphics, units, compounds, property packages, reactions), written from the app's call sites.
using System;
using System.Collections.Generic;
using PortableInterfaces.Enums;
using PortableInterfaces.Enums.GraphicObjects;

namespace PortableInterfaces
{
    public interface IFlowsheet
    {
        public enum MessageType
        {
            Information = 0,
            Warning = 1,
            GeneralError = 2,
            Tip = 3,
        }

        PortableSharedClasses.FlowsheetOptions FlowsheetOptions { get; set; }
        Dictionary<string, ISimulationObject> SimulationObjects { get; }
        Dictionary<string, ICompoundConstantProperties> SelectedCompounds { get; }
        Dictionary<string, ICompoundConstantProperties> AvailableCompounds { get; }
        Dictionary<string, IPropertyPackage> PropertyPackages { get; }
        Dictionary<string, IReactionSet> ReactionSets { get; }
        Dictionary<string, IReaction> Reactions { get; }

        /// <summary>UI label for a key (the key itself when there is none).</summary>
        string GetTranslatedString(string text);
        /// <summary>The object behind the surface's selection, or null.</summary>
        ISimulationObject GetSelectedFlowsheetSimulationObject(string tag);
        /// <summary>The object with that tag, or null.</summary>
        ISimulationObject GetFlowsheetSimulationObject(string tag);
        void ShowMessage(string text, MessageType mtype);
        /// <summary>Returns the PortableFlowsheetDrawing.GraphicsSurface.</summary>
        object GetSurface();
        void DeleteSelectedObject(object sender, EventArgs e, IGraphicObject gobj, bool confirmation = true, bool triggercalc = false);
        void CheckStatus();
        void AddGraphicObject(IGraphicObject obj);
        /// <summary>Creates a simulation object with its graphic; returns its Name (id).</summary>
        string AddObject(ObjectType t, int xcoord, int ycoord, string tag);
        void AddPropertyPackage(IPropertyPackage obj);
    }

    public interface ISimulationObject
    {
        /// <summary>Unique id, key of IFlowsheet.SimulationObjects.</summary>
        string Name { get; set; }
        IGraphicObject GraphicObject { get; set; }
        bool Calculated { get; set; }
        string ErrorMessage { get; set; }
        IPropertyPackage PreferredPropertyPackage { get; set; }
        /// <summary>"Default", "VLE", "VLLE", "LLE", "SVLE" or "SVLLE".</summary>
        string PreferredFlashAlgorithm { get; set; }
        bool IsAdjustAttached { get; set; }
        string AttachedAdjustId { get; set; }
        AdjustVarType AdjustVarType { get; set; }

        IFlowsheet GetFlowsheet();
        void SetFlowsheet(IFlowsheet fs);
        string GetDisplayName();
        string GetPropertyDescription(string p);
        IEnumerable<string> GetProperties(PropertyType proptype);
        /// <summary>In SI when su is null, else in su's units.</summary>
        object GetPropertyValue(string prop, IUnitsOfMeasure su = null);
        /// <summary>value in SI when su is null, else in su's units.</summary>
        bool SetPropertyValue(string prop, object propval, IUnitsOfMeasure su = null);
        string GetPropertyUnit(string prop, IUnitsOfMeasure su = null);
        void Calculate(object args = null);
        void DeCalculate();
    }

    public interface IGraphicObject
    {
        /// <summary>Same as the simulation object's Name (id).</summary>
        string Name { get; set; }
        string Tag { get; set; }
        ObjectType ObjectType { get; set; }
        int X { get; set; }
        int Y { get; set; }
        int Width { get; set; }
        int Height { get; set; }
        bool Calculated { get; set; }
        /// <summary>The simulation object this graphic stands for (null for text, tables...).</summary>
        ISimulationObject Owner { get; set; }
        IReadOnlyList<IConnectionPoint> InputConnectors { get; }
        IReadOnlyList<IConnectionPoint> OutputConnectors { get; }
        IConnectionPoint EnergyConnector { get; }
    }

    public interface IConnectionPoint
    {
        bool IsAttached { get; set; }
        string ConnectorName { get; set; }
        IConnector AttachedConnector { get; }
    }

    public interface IConnector
    {
        IGraphicObject AttachedFrom { get; }
        IGraphicObject AttachedTo { get; }
        int AttachedFromConnectorIndex { get; set; }
        int AttachedToConnectorIndex { get; set; }
        bool IsEnergyConnector { get; set; }
    }

    public interface IUnitsOfMeasure
    {
        string Name { get; set; }
        string temperature { get; set; }
        string pressure { get; set; }
        string deltaP { get; set; }
        string deltaT { get; set; }
        string heatflow { get; set; }
        string distance { get; set; }
        string diameter { get; set; }
        string thickness { get; set; }
        string volume { get; set; }
        string mass { get; set; }
        string density { get; set; }
        string molarflow { get; set; }
        string massflow { get; set; }
        string volumetricFlow { get; set; }
        string enthalpy { get; set; }
        string molar_enthalpy { get; set; }
        string entropy { get; set; }
        string molar_entropy { get; set; }
        string heat_transf_coeff { get; set; }
        string area { get; set; }
        string heatCapacityCp { get; set; }
        string viscosity { get; set; }
        string cinematic_viscosity { get; set; }
        string thermalConductivity { get; set; }
        string surfaceTension { get; set; }
        string molecularWeight { get; set; }
        string molar_volume { get; set; }
        string foulingfactor { get; set; }
        string velocity { get; set; }
        string time { get; set; }
        string reac_rate { get; set; }
        string mass_concentration { get; set; }
        string molar_concentration { get; set; }
        string head { get; set; }

        /// <summary>The unit strings offered for a quantity kind.</summary>
        List<string> GetUnitSet(UnitOfMeasure measureID);
    }

    public interface ICompoundConstantProperties
    {
        string Name { get; set; }
        int ID { get; set; }
        string OriginalDB { get; set; }
        string Formula { get; set; }
        string SMILES { get; set; }
        string InChI { get; set; }
        string CAS_Number { get; set; }
        double Molar_Weight { get; set; }
        double Critical_Temperature { get; set; }
        double Critical_Pressure { get; set; }
        double Critical_Volume { get; set; }
        double Critical_Compressibility { get; set; }
        double Acentric_Factor { get; set; }
        double IG_Enthalpy_of_Formation_25C { get; set; }
        double IG_Gibbs_Energy_of_Formation_25C { get; set; }
        double Normal_Boiling_Point { get; set; }
        double TemperatureOfFusion { get; set; }
        double EnthalpyOfFusionAtTf { get; set; }
        double Z_Rackett { get; set; }
        double Liquid_Density_25C { get; set; }
        double[] IG_Cp_Coefficients { get; set; }
        Dictionary<string, double> Elements { get; set; }
        bool IsSalt { get; set; }
        bool IsIon { get; set; }
        bool IsBlackOil { get; set; }
    }

    public interface ICompound
    {
        string Name { get; set; }
        double? MoleFraction { get; set; }
        double? MassFraction { get; set; }
        double? MolarFlow { get; set; }
        double? MassFlow { get; set; }
        ICompoundConstantProperties ConstantProperties { get; set; }
    }

    public interface IPropertyPackage
    {
        string Tag { get; set; }
        string Name { get; set; }
        string UniqueID { get; set; }
        IFlowsheet Flowsheet { get; set; }
    }

    public interface IReaction
    {
        string ID { get; set; }
        string Name { get; set; }
        string Description { get; set; }
        ReactionType ReactionType { get; set; }
    }

    public interface IReactionSet
    {
        string ID { get; set; }
        string Name { get; set; }
        string Description { get; set; }
        Dictionary<string, PortableSharedClasses.BaseClasses.ReactionSetBase> Reactions { get; }
    }
}
