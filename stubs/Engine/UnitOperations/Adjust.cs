// Engine stand-in: the adjust (controller) block. It changes one property of one object until a
// property of another object reaches the target, recalculating the flowsheet between steps (secant).
using System;
using System.Collections.Generic;
using System.Globalization;
using Newtonsoft.Json;
using PortableDTL.UnitOperations;
using PortableSharedClasses.Exceptions;

namespace PortableDTL.DTL.SimulationObjects.UnitOperations
{
    /// <summary>The object (by Name) and property key an adjust reads or writes.</summary>
    public class AdjustObjectInfo
    {
        public string ID { get; set; } = "";
        public string PropertyName { get; set; } = "";
    }

    public class Adjust : UnitOpBase
    {
        public Adjust() { }

        public Adjust(string name, string description) : base(name, description) { }

        public AdjustObjectInfo ManipulatedObjectData { get; set; } = new AdjustObjectInfo();

        public AdjustObjectInfo ControlledObjectData { get; set; } = new AdjustObjectInfo();

        [JsonIgnore] public SimulationObjects_BaseClass ManipulatedObject { get; set; }

        [JsonIgnore] public SimulationObjects_BaseClass ControlledObject { get; set; }

        /// <summary>Target of the controlled property, SI.</summary>
        public double AdjustValue { get; set; }

        public int MaxIterations { get; set; } = 25;

        /// <summary>Relative tolerance on the controlled property (absolute when the target is 0).</summary>
        public double Tolerance { get; set; } = 1e-4;

        public bool Active { get; set; } = true;

        public double Error { get; set; }

        public int IterationsTaken { get; set; }

        public bool Converged { get; set; }

        protected override void DefineProperties(List<Prop> l)
        {
            Func<PortableInterfaces.IUnitsOfMeasure, string> unit = u =>
            {
                var c = Resolve(ControlledObjectData, ControlledObject);
                return c != null && ControlledObjectData.PropertyName != "" ? c.GetPropertyUnit(ControlledObjectData.PropertyName, u) : "";
            };
            l.Add(P("PROP_AC_0", unit, () => AdjustValue, v => AdjustValue = v));
            l.Add(P("PROP_AC_1", null, () => Error));
            l.Add(P("PROP_AC_2", null, () => IterationsTaken));
        }

        private SimulationObjects_BaseClass Resolve(AdjustObjectInfo info, SimulationObjects_BaseClass cached)
        {
            var fs = GetFlowsheet();
            if (fs != null && info != null && fs.SimulationObjects.ContainsKey(info.ID)) return fs.SimulationObjects[info.ID] as SimulationObjects_BaseClass;
            return cached;
        }

        /// <summary>The adjust does its work in SolveAdjust, called by the flowsheet solver.</summary>
        public override void Calculate(object args = null)
        {
            var c = Resolve(ControlledObjectData, ControlledObject);
            if (c != null && ControlledObjectData.PropertyName != "")
                Error = Convert.ToDouble(c.GetPropertyValue(ControlledObjectData.PropertyName), CultureInfo.InvariantCulture) - AdjustValue;
            Calculated = true;
        }

        /// <summary>
        /// Moves the manipulated property (secant) until the controlled one meets AdjustValue;
        /// recalc must recalculate the flowsheet downstream of the manipulated object. Returns
        /// true when converged; throws when the iteration fails.
        /// </summary>
        public bool SolveAdjust(Action recalc)
        {
            var m = Resolve(ManipulatedObjectData, ManipulatedObject);
            var c = Resolve(ControlledObjectData, ControlledObject);
            if (m == null || c == null || ManipulatedObjectData.PropertyName == "" || ControlledObjectData.PropertyName == "")
                throw new UnitOperationCalculationException("Define the manipulated and controlled objects and properties.");
            ManipulatedObject = m;
            ControlledObject = c;
            string mp = ManipulatedObjectData.PropertyName, cp = ControlledObjectData.PropertyName;
            double tol = Tolerance * (AdjustValue != 0 ? Math.Abs(AdjustValue) : 1.0);
            IterationsTaken = 0;
            Func<double, double> f = x =>
            {
                m.SetPropertyValue(mp, x);
                recalc();
                IterationsTaken++;
                return Convert.ToDouble(c.GetPropertyValue(cp), CultureInfo.InvariantCulture) - AdjustValue;
            };
            double x0 = Convert.ToDouble(m.GetPropertyValue(mp), CultureInfo.InvariantCulture);
            double f0 = f(x0);
            if (Math.Abs(f0) <= tol) { Error = f0; Converged = true; return true; }
            double x1 = x0 != 0 ? x0 * 1.01 : 1e-3;
            double f1 = f(x1);
            for (int i = 0; i < MaxIterations && Math.Abs(f1) > tol; i++)
            {
                if (f1 == f0) throw new UnitOperationCalculationException("The controlled property does not respond to the manipulated one.");
                double x2 = x1 - f1 * (x1 - x0) / (f1 - f0);
                if (x1 > 0 && x2 <= 0) x2 = x1 / 2;
                x0 = x1; f0 = f1;
                x1 = x2; f1 = f(x1);
            }
            Error = f1;
            Converged = Math.Abs(f1) <= tol;
            Calculated = true;
            if (!Converged) throw new GeneralDivergenceException("The adjust did not converge in " + MaxIterations + " iterations (error " + f1.ToString("G4", CultureInfo.InvariantCulture) + ").");
            return true;
        }
    }
}
