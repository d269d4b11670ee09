// Engine stand-in: unit systems and unit conversion.
//
// SI base of every value the engine stores or exchanges (GetPropertyValue without units, stream
// and phase properties, ConvertToSI results):
//   temperature K, delta T K, pressure and delta P Pa, heat flow W, mass flow kg/s,
//   molar flow mol/s, volumetric flow m3/s, enthalpy kJ/kg, molar enthalpy kJ/kmol,
//   entropy and Cp kJ/[kg.K], molar entropy kJ/[kmol.K], length (distance, diameter, thickness,
//   head) m, area m2, volume m3, mass kg, amount mol, density and mass concentration kg/m3,
//   molar concentration mol/m3, molecular weight kg/kmol, molar volume m3/kmol,
//   viscosity Pa.s, kinematic viscosity m2/s, thermal conductivity W/[m.K],
//   heat transfer coefficient W/[m2.K], fouling factor K.m2/W, surface tension N/m,
//   velocity m/s, time s, reaction rate mol/[m3.s].
// The SI unit system uses exactly these units. Temperature differences have their own unit
// strings (K, ΔC, ΔF, ΔR) because conversion sees only the unit string.
using System;
using System.Collections.Generic;
using System.Linq;
using PortableInterfaces;
using PortableInterfaces.Enums;

namespace PortableSharedClasses.SystemsOfUnits
{
    public class Units : IUnitsOfMeasure
    {
        public string Name { get; set; } = "SI";
        public string temperature { get; set; } = "K";
        public string pressure { get; set; } = "Pa";
        public string deltaP { get; set; } = "Pa";
        public string deltaT { get; set; } = "K";
        public string heatflow { get; set; } = "W";
        public string distance { get; set; } = "m";
        public string diameter { get; set; } = "m";
        public string thickness { get; set; } = "m";
        public string volume { get; set; } = "m3";
        public string mass { get; set; } = "kg";
        public string density { get; set; } = "kg/m3";
        public string molarflow { get; set; } = "mol/s";
        public string massflow { get; set; } = "kg/s";
        public string volumetricFlow { get; set; } = "m3/s";
        public string enthalpy { get; set; } = "kJ/kg";
        public string molar_enthalpy { get; set; } = "kJ/kmol";
        public string entropy { get; set; } = "kJ/[kg.K]";
        public string molar_entropy { get; set; } = "kJ/[kmol.K]";
        public string heat_transf_coeff { get; set; } = "W/[m2.K]";
        public string area { get; set; } = "m2";
        public string heatCapacityCp { get; set; } = "kJ/[kg.K]";
        public string viscosity { get; set; } = "Pa.s";
        public string cinematic_viscosity { get; set; } = "m2/s";
        public string thermalConductivity { get; set; } = "W/[m.K]";
        public string surfaceTension { get; set; } = "N/m";
        public string molecularWeight { get; set; } = "kg/kmol";
        public string molar_volume { get; set; } = "m3/kmol";
        public string foulingfactor { get; set; } = "K.m2/W";
        public string velocity { get; set; } = "m/s";
        public string time { get; set; } = "s";
        public string reac_rate { get; set; } = "mol/[m3.s]";
        public string mass_concentration { get; set; } = "kg/m3";
        public string molar_concentration { get; set; } = "mol/m3";
        public string head { get; set; } = "m";

        /// <summary>The unit strings offered for a quantity kind (a new list on every call).</summary>
        public List<string> GetUnitSet(UnitOfMeasure measureID)
        {
            return UnitsConverter.UnitSets.TryGetValue(measureID, out var set) ? set.ToList() : new List<string>();
        }
    }

    public class SI : Units
    {
        public SI()
        {
            Name = "SI";
        }
    }

    public class CGS : Units
    {
        public CGS()
        {
            Name = "CGS";
            temperature = "C";
            pressure = "atm";
            deltaP = "atm";
            deltaT = "ΔC";
            heatflow = "kcal/h";
            distance = "cm";
            diameter = "mm";
            thickness = "mm";
            volume = "cm3";
            mass = "g";
            density = "g/cm3";
            molarflow = "mol/h";
            massflow = "g/s";
            volumetricFlow = "cm3/s";
            enthalpy = "cal/g";
            molar_enthalpy = "cal/mol";
            entropy = "cal/[g.C]";
            molar_entropy = "cal/[mol.C]";
            heat_transf_coeff = "cal/[cm2.s.C]";
            area = "cm2";
            heatCapacityCp = "cal/[g.C]";
            viscosity = "cP";
            cinematic_viscosity = "cSt";
            thermalConductivity = "cal/[cm.s.C]";
            surfaceTension = "dyn/cm";
            molecularWeight = "g/mol";
            molar_volume = "cm3/mol";
            foulingfactor = "C.cm2.s/cal";
            velocity = "cm/s";
            time = "s";
            reac_rate = "mol/[cm3.s]";
            mass_concentration = "g/cm3";
            molar_concentration = "mol/cm3";
            head = "cm";
        }
    }

    public class English : Units
    {
        public English()
        {
            Name = "ENG";
            temperature = "F";
            pressure = "psi";
            deltaP = "psi";
            deltaT = "ΔF";
            heatflow = "BTU/h";
            distance = "ft";
            diameter = "in";
            thickness = "in";
            volume = "ft3";
            mass = "lb";
            density = "lbm/ft3";
            molarflow = "lbmol/h";
            massflow = "lb/h";
            volumetricFlow = "ft3/h";
            enthalpy = "BTU/lb";
            molar_enthalpy = "BTU/lbmol";
            entropy = "BTU/[lb.R]";
            molar_entropy = "BTU/[lbmol.R]";
            heat_transf_coeff = "BTU/[ft2.h.R]";
            area = "ft2";
            heatCapacityCp = "BTU/[lb.R]";
            viscosity = "lbm/[ft.h]";
            cinematic_viscosity = "ft2/s";
            thermalConductivity = "BTU/[ft.h.R]";
            surfaceTension = "lbf/in";
            molecularWeight = "lbm/lbmol";
            molar_volume = "ft3/lbmol";
            foulingfactor = "ft2.h.F/BTU";
            velocity = "ft/s";
            time = "h";
            reac_rate = "lbmol/[ft3.h]";
            mass_concentration = "lbm/ft3";
            molar_concentration = "lbmol/ft3";
            head = "ft";
        }
    }

    /// <summary>The user's own unit set (stored as JSON; starts as a copy of SI).</summary>
    public class User : Units
    {
        public User()
        {
            Name = "User";
        }
    }

    public static class UnitsConverter
    {
        // unit -> (factor, offset): SI = value * factor + offset.
        static readonly Dictionary<string, (double f, double o)> table = new Dictionary<string, (double, double)>();

        /// <summary>Unit strings offered per quantity kind.</summary>
        internal static readonly Dictionary<UnitOfMeasure, string[]> UnitSets = new Dictionary<UnitOfMeasure, string[]>();

        const double lb = 0.45359237, ft = 0.3048, inch = 0.0254, cal = 4.1868, btu = 1055.05585262,
            atm = 101325.0, psi = 6894.757293168, kgf = 9.80665, h = 3600.0, d = 86400.0, gal = 0.003785411784, bbl = 0.158987294928;

        static void Add(UnitOfMeasure kind, params (string u, double f, double o)[] units)
        {
            UnitSets[kind] = units.Select(x => x.u).ToArray();
            foreach (var x in units) table[x.u] = (x.f, x.o);
        }

        static void Same(UnitOfMeasure kind, UnitOfMeasure like)
        {
            UnitSets[kind] = UnitSets[like];
        }

        static UnitsConverter()
        {
            Add(UnitOfMeasure.temperature, ("K", 1, 0), ("C", 1, 273.15), ("F", 5.0 / 9, 273.15 - 32 * 5.0 / 9), ("R", 5.0 / 9, 0));
            Add(UnitOfMeasure.deltaT, ("K", 1, 0), ("ΔC", 1, 0), ("ΔF", 5.0 / 9, 0), ("ΔR", 5.0 / 9, 0));
            Add(UnitOfMeasure.pressure, ("Pa", 1, 0), ("kPa", 1000, 0), ("MPa", 1e6, 0), ("bar", 1e5, 0), ("barg", 1e5, atm),
                ("mbar", 100, 0), ("atm", atm, 0), ("psi", psi, 0), ("psig", psi, atm), ("kgf/cm2", kgf * 1e4, 0), ("kgf/cm2g", kgf * 1e4, atm),
                ("kPag", 1000, atm), ("mmHg", atm / 760, 0), ("inHg", 3386.389, 0), ("ftH2O", 2989.067, 0));
            Add(UnitOfMeasure.deltaP, ("Pa", 1, 0), ("kPa", 1000, 0), ("MPa", 1e6, 0), ("bar", 1e5, 0), ("mbar", 100, 0), ("atm", atm, 0),
                ("psi", psi, 0), ("kgf/cm2", kgf * 1e4, 0), ("mmHg", atm / 760, 0), ("ftH2O", 2989.067, 0));
            Add(UnitOfMeasure.heatflow, ("W", 1, 0), ("kW", 1000, 0), ("MW", 1e6, 0), ("kJ/h", 1000 / h, 0), ("kJ/s", 1000, 0), ("MJ/h", 1e6 / h, 0),
                ("kcal/h", 1000 * cal / h, 0), ("cal/s", cal, 0), ("BTU/h", btu / h, 0), ("BTU/s", btu, 0), ("MMBTU/h", 1e6 * btu / h, 0), ("hp", 745.699872, 0));
            Add(UnitOfMeasure.distance, ("m", 1, 0), ("cm", 0.01, 0), ("mm", 0.001, 0), ("km", 1000, 0), ("ft", ft, 0), ("in", inch, 0), ("mi", 1609.344, 0));
            Add(UnitOfMeasure.diameter, ("m", 1, 0), ("cm", 0.01, 0), ("mm", 0.001, 0), ("ft", ft, 0), ("in", inch, 0));
            Same(UnitOfMeasure.thickness, UnitOfMeasure.diameter);
            Same(UnitOfMeasure.head, UnitOfMeasure.distance);
            Add(UnitOfMeasure.volume, ("m3", 1, 0), ("L", 0.001, 0), ("cm3", 1e-6, 0), ("mL", 1e-6, 0), ("ft3", ft * ft * ft, 0), ("gal[US]", gal, 0), ("bbl", bbl, 0));
            Add(UnitOfMeasure.mass, ("kg", 1, 0), ("g", 0.001, 0), ("t", 1000, 0), ("lb", lb, 0));
            Add(UnitOfMeasure.density, ("kg/m3", 1, 0), ("g/cm3", 1000, 0), ("g/L", 1, 0), ("lbm/ft3", lb / (ft * ft * ft), 0), ("lbm/gal[US]", lb / gal, 0));
            Same(UnitOfMeasure.mass_concentration, UnitOfMeasure.density);
            Add(UnitOfMeasure.amount, ("mol", 1, 0), ("kmol", 1000, 0), ("lbmol", 1000 * lb, 0));
            Add(UnitOfMeasure.molarflow, ("mol/s", 1, 0), ("mol/h", 1 / h, 0), ("mol/d", 1 / d, 0), ("kmol/s", 1000, 0), ("kmol/h", 1000 / h, 0),
                ("kmol/d", 1000 / d, 0), ("lbmol/h", 1000 * lb / h, 0), ("lbmol/s", 1000 * lb, 0), ("lbmol/d", 1000 * lb / d, 0));
            Same(UnitOfMeasure.molecular_flowrate, UnitOfMeasure.molarflow);
            Add(UnitOfMeasure.massflow, ("kg/s", 1, 0), ("kg/min", 1 / 60.0, 0), ("kg/h", 1 / h, 0), ("kg/d", 1 / d, 0), ("g/s", 0.001, 0), ("g/h", 0.001 / h, 0),
                ("t/h", 1000 / h, 0), ("t/d", 1000 / d, 0), ("lb/s", lb, 0), ("lb/min", lb / 60, 0), ("lb/h", lb / h, 0), ("lb/d", lb / d, 0));
            Add(UnitOfMeasure.volumetricFlow, ("m3/s", 1, 0), ("m3/h", 1 / h, 0), ("m3/d", 1 / d, 0), ("L/s", 0.001, 0), ("L/min", 0.001 / 60, 0), ("L/h", 0.001 / h, 0),
                ("cm3/s", 1e-6, 0), ("ft3/s", ft * ft * ft, 0), ("ft3/min", ft * ft * ft / 60, 0), ("ft3/h", ft * ft * ft / h, 0), ("ft3/d", ft * ft * ft / d, 0),
                ("gal[US]/min", gal / 60, 0), ("bbl/h", bbl / h, 0), ("bbl/d", bbl / d, 0));
            Add(UnitOfMeasure.enthalpy, ("kJ/kg", 1, 0), ("J/kg", 0.001, 0), ("J/g", 1, 0), ("cal/g", cal, 0), ("kcal/kg", cal, 0), ("BTU/lb", btu / 1000 / lb, 0));
            Add(UnitOfMeasure.molar_enthalpy, ("kJ/kmol", 1, 0), ("J/mol", 1, 0), ("kJ/mol", 1000, 0), ("cal/mol", cal, 0), ("kcal/kmol", cal, 0), ("BTU/lbmol", btu / 1000 / lb, 0));
            Add(UnitOfMeasure.entropy, ("kJ/[kg.K]", 1, 0), ("J/[kg.K]", 0.001, 0), ("J/[g.K]", 1, 0), ("cal/[g.C]", cal, 0), ("kcal/[kg.C]", cal, 0), ("BTU/[lb.R]", btu / 1000 / lb * 9 / 5, 0));
            Same(UnitOfMeasure.heatCapacityCp, UnitOfMeasure.entropy);
            Add(UnitOfMeasure.molar_entropy, ("kJ/[kmol.K]", 1, 0), ("J/[mol.K]", 1, 0), ("kJ/[mol.K]", 1000, 0), ("cal/[mol.C]", cal, 0), ("BTU/[lbmol.R]", btu / 1000 / lb * 9 / 5, 0));
            Add(UnitOfMeasure.heat_transf_coeff, ("W/[m2.K]", 1, 0), ("kW/[m2.K]", 1000, 0), ("cal/[cm2.s.C]", cal * 1e4, 0), ("kcal/[m2.h.C]", 1000 * cal / h, 0),
                ("BTU/[ft2.h.R]", btu / h / (ft * ft) * 9 / 5, 0));
            Add(UnitOfMeasure.foulingfactor, ("K.m2/W", 1, 0), ("C.cm2.s/cal", 1e-4 / cal, 0), ("ft2.h.F/BTU", ft * ft * h * 5 / 9 / btu, 0));
            Add(UnitOfMeasure.area, ("m2", 1, 0), ("cm2", 1e-4, 0), ("mm2", 1e-6, 0), ("ft2", ft * ft, 0), ("in2", inch * inch, 0));
            Add(UnitOfMeasure.viscosity, ("Pa.s", 1, 0), ("mPa.s", 0.001, 0), ("cP", 0.001, 0), ("P", 0.1, 0), ("kg/[m.s]", 1, 0), ("lbm/[ft.h]", lb / ft / h, 0), ("lbm/[ft.s]", lb / ft, 0));
            Add(UnitOfMeasure.cinematic_viscosity, ("m2/s", 1, 0), ("cSt", 1e-6, 0), ("St", 1e-4, 0), ("ft2/s", ft * ft, 0));
            Add(UnitOfMeasure.thermalConductivity, ("W/[m.K]", 1, 0), ("kW/[m.K]", 1000, 0), ("cal/[cm.s.C]", cal * 100, 0), ("kcal/[m.h.C]", 1000 * cal / h, 0),
                ("BTU/[ft.h.R]", btu / h / ft * 9 / 5, 0));
            Add(UnitOfMeasure.surfaceTension, ("N/m", 1, 0), ("mN/m", 0.001, 0), ("dyn/cm", 0.001, 0), ("lbf/in", 4.4482216152605 / inch, 0));
            Add(UnitOfMeasure.molecularWeight, ("kg/kmol", 1, 0), ("g/mol", 1, 0), ("lbm/lbmol", 1, 0));
            Add(UnitOfMeasure.molar_volume, ("m3/kmol", 1, 0), ("L/mol", 1, 0), ("cm3/mol", 0.001, 0), ("mL/mol", 0.001, 0), ("ft3/lbmol", ft * ft * ft / (1000 * lb) * 1000, 0));
            Add(UnitOfMeasure.velocity, ("m/s", 1, 0), ("cm/s", 0.01, 0), ("mm/s", 0.001, 0), ("km/h", 1 / 3.6, 0), ("ft/s", ft, 0), ("ft/min", ft / 60, 0), ("ft/h", ft / h, 0));
            Add(UnitOfMeasure.time, ("s", 1, 0), ("min", 60, 0), ("h", h, 0), ("d", d, 0));
            Add(UnitOfMeasure.reac_rate, ("mol/[m3.s]", 1, 0), ("kmol/[m3.s]", 1000, 0), ("kmol/[m3.h]", 1000 / h, 0), ("mol/[L.s]", 1000, 0), ("mol/[cm3.s]", 1e6, 0),
                ("lbmol/[ft3.h]", 1000 * lb / (ft * ft * ft) / h, 0));
            Same(UnitOfMeasure.molar_flow, UnitOfMeasure.reac_rate);
            Add(UnitOfMeasure.molar_concentration, ("mol/m3", 1, 0), ("kmol/m3", 1000, 0), ("mol/L", 1000, 0), ("mol/cm3", 1e6, 0), ("mol/mL", 1e6, 0), ("lbmol/ft3", 1000 * lb / (ft * ft * ft), 0));
            Add(UnitOfMeasure.compressibility, ("1/Pa", 1, 0), ("1/kPa", 0.001, 0), ("1/bar", 1e-5, 0), ("1/atm", 1 / atm, 0), ("1/psi", 1 / psi, 0));
            // Dimensionless and common aliases seen in data entry.
            table[""] = (1, 0);
            table["-"] = (1, 0);
            table["%"] = (1, 0);
            table["°C"] = table["C"];
            table["°F"] = table["F"];
            table["°R"] = table["R"];
            table["J/s"] = (1, 0);
            table["kgf/cm2_a"] = table["kgf/cm2"];
            table["lbm/h"] = table["lb/h"];
            table["lbm/s"] = table["lb/s"];
            table["m3/kmol"] = (1, 0);
        }

        /// <summary>Value in the named unit -> SI.</summary>
        public static double ConvertToSI(string unit, double value)
        {
            var c = Lookup(unit);
            return value * c.f + c.o;
        }

        /// <summary>SI value -> the named unit.</summary>
        public static double ConvertFromSI(string unit, double value)
        {
            var c = Lookup(unit);
            return (value - c.o) / c.f;
        }

        /// <summary>Converts between two units of the same kind.</summary>
        public static double Convert(string fromUnit, string toUnit, double value)
        {
            return ConvertFromSI(toUnit, ConvertToSI(fromUnit, value));
        }

        static (double f, double o) Lookup(string unit)
        {
            if (unit == null) return (1, 0);
            // Units outside the tables (labels such as "%" or a package's own) pass unchanged.
            return table.TryGetValue(unit.Trim(), out var c) ? c : (1, 0);
        }
    }
}

namespace PortableInterfaces
{
    /// <summary>
    /// Lets <c>SystemsOfUnits.UnitsConverter</c> resolve in a file that imports PortableInterfaces
    /// and PortableSharedClasses but not PortableSharedClasses.SystemsOfUnits (a using directive
    /// does not import nested namespaces). Forwards to the real converter.
    /// </summary>
    public static class SystemsOfUnits
    {
        public static class UnitsConverter
        {
            public static double ConvertToSI(string unit, double value)
            {
                return PortableSharedClasses.SystemsOfUnits.UnitsConverter.ConvertToSI(unit, value);
            }

            public static double ConvertFromSI(string unit, double value)
            {
                return PortableSharedClasses.SystemsOfUnits.UnitsConverter.ConvertFromSI(unit, value);
            }
        }
    }
}
