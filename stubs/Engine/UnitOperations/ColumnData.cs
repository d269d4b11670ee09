// Engine stand-in: data records of the rigorous columns (stages, stream links, condenser/reboiler
// specs, initial estimates).
using System;
using System.Collections.Generic;

namespace PortableDTL.UnitOperations.Auxiliary.SepOps
{
    /// <summary>A number wrapped in an object so lists and dictionaries of it can be edited in place.</summary>
    public class Parameter
    {
        public Parameter() { }

        public Parameter(double value) { Value = value; }

        public double Value { get; set; }
    }

    public class Stage
    {
        public Stage() : this(Guid.NewGuid().ToString()) { }

        public Stage(string id)
        {
            ID = id;
        }

        public string ID { get; set; }
        public string Name { get; set; } = "";
        /// <summary>Pressure, Pa.</summary>
        public double P { get; set; } = 101325;
        public double Efficiency { get; set; } = 1.0;
    }

    /// <summary>A stream attached to a column: its role, the stage it belongs to, and for side draws the phase and flow.</summary>
    public class StreamInformation
    {
        /// <summary>MaterialStream is another name of Material.</summary>
        public enum Type { Material, Energy, MaterialStream = Material }

        /// <summary>The two editors' spellings reach the same values: SideDraw = Sidedraw, TopProduct = Distillate, BottomsProduct = BottomsLiquid.</summary>
        public enum Behavior { Feed, Sidedraw, Distillate, BottomsLiquid, SideDraw = Sidedraw, TopProduct = Distillate, BottomsProduct = BottomsLiquid }

        public enum Phase { L, V, Liquid = L, Vapor = V }

        public StreamInformation() { }

        public string ID { get; set; } = "";
        /// <summary>Name of the flowsheet object.</summary>
        public string StreamID { get; set; } = "";
        public Type StreamType { get; set; } = Type.Material;
        public Behavior StreamBehavior { get; set; } = Behavior.Feed;
        public Phase StreamPhase { get; set; } = Phase.L;
        /// <summary>Stage ID ("" = the column picks).</summary>
        public string AssociatedStage { get; set; } = "";
        /// <summary>Side draw molar flow, mol/s.</summary>
        public Parameter FlowRate { get; set; } = new Parameter();
    }

    /// <summary>A condenser ("C") or reboiler ("R") specification; SpecValue is in SpecUnit.</summary>
    public class ColumnSpec
    {
        public enum SpecType { Component_Mass_Flow_Rate, Component_Recovery, Stream_Ratio, Component_Fraction, Heat_Duty, Component_Molar_Flow_Rate, Product_Molar_Flow_Rate, Product_Mass_Flow_Rate, Temperature }

        public ColumnSpec() { }

        public SpecType SType { get; set; } = SpecType.Stream_Ratio;
        public string ComponentID { get; set; } = "";
        public double SpecValue { get; set; }
        public string SpecUnit { get; set; } = "";
    }

    /// <summary>Per-stage starting values of a column (SI): temperatures, flows and compositions.</summary>
    public class InitialEstimates
    {
        public List<Parameter> StageTemps { get; set; } = new List<Parameter>();
        public List<Parameter> LiqMolarFlows { get; set; } = new List<Parameter>();
        public List<Parameter> VapMolarFlows { get; set; } = new List<Parameter>();
        public List<Dictionary<string, Parameter>> LiqCompositions { get; set; } = new List<Dictionary<string, Parameter>>();
        public List<Dictionary<string, Parameter>> VapCompositions { get; set; } = new List<Dictionary<string, Parameter>>();
    }
}
