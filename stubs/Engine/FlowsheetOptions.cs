// Engine stand-in: the per-simulation settings object of the engine's flowsheet.
using System.Collections.Generic;
using PortableInterfaces;
using PortableSharedClasses.SystemsOfUnits;

namespace PortableSharedClasses
{
    public class FlowsheetOptions
    {
        public IUnitsOfMeasure SelectedUnitSystem { get; set; } = new SI();
        public string NumberFormat { get; set; } = "N4";
        public string FractionNumberFormat { get; set; } = "N4";
        public string SimulationName { get; set; } = "";
        public string FilePath { get; set; } = "";
        public bool FlowsheetDisplayGrid { get; set; } = false;
        public bool FlowsheetSnapToGrid { get; set; } = false;
        /// <summary>0..4 (a legacy 6 is read as 1).</summary>
        public int FlashAlgorithm { get; set; } = 0;
        /// <summary>Simulation object type name -> property keys shown on the flowsheet.</summary>
        public Dictionary<string, List<string>> VisibleProperties { get; set; } = new Dictionary<string, List<string>>();
        public bool DisplayCornerPropertyList { get; set; } = false;
        /// <summary>An SKColors field name.</summary>
        public string DisplayCornerPropertyListFontColor { get; set; } = "White";
        public int DisplayCornerPropertyListFontSize { get; set; } = 12;
        public int DisplayCornerPropertyListPadding { get; set; } = 4;
        /// <summary>0 = no, 1 = yes, 2 = smart.</summary>
        public int AddObjectsWithStreams { get; set; } = 0;
    }
}
