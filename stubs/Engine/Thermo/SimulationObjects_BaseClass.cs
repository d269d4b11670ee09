// Engine stand-in: the base class of every simulation object (streams, unit operations, reactors,
// logical blocks): flowsheet link, property package choice, connections, property access by key,
// save/load and cloning.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Xml.Linq;
using Newtonsoft.Json;
using PortableDTL.DTL.SimulationObjects.PropertyPackages;
using PortableDTL.DTL.SimulationObjects.Streams;
using PortableFlowsheetDrawing.GraphicObjects;
using PortableInterfaces;
using PortableInterfaces.Enums;

namespace PortableDTL
{
    public class SimulationObjects_BaseClass : ISimulationObject
    {
        [NonSerialized] private IFlowsheet _flowsheet;
        [NonSerialized] private PropertyPackage _pp;
        private string _pppid = "";

        /// <summary>Stored flash algorithm name ("", "Default", "VLE", "VLLE", "LLE", "SVLE", "SVLLE").</summary>
        public string _fa = "";

        /// <summary>Unique id (key of the flowsheet's SimulationObjects).</summary>
        public string Name { get; set; } = Guid.NewGuid().ToString();

        [JsonIgnore] public GraphicObject GraphicObject { get; set; }

        IGraphicObject ISimulationObject.GraphicObject
        {
            get { return GraphicObject; }
            set { GraphicObject = (GraphicObject)value; }
        }

        public bool Calculated { get; set; }

        public string ErrorMessage { get; set; } = "";

        public bool IsAdjustAttached { get; set; }

        public string AttachedAdjustId { get; set; } = "";

        public AdjustVarType AdjustVarType { get; set; } = AdjustVarType.None;

        public string PreferredFlashAlgorithm
        {
            get { return _fa; }
            set { _fa = value ?? ""; }
        }

        /// <summary>UniqueID of the preferred property package ("" = the flowsheet's first).</summary>
        public string PreferredPropertyPackageID
        {
            get { return _pppid; }
            set { _pppid = value ?? ""; }
        }

        /// <summary>The chosen package of the flowsheet, else its first one.</summary>
        [JsonIgnore]
        public IPropertyPackage PreferredPropertyPackage
        {
            get
            {
                var fs = GetFlowsheet();
                if (fs == null || fs.PropertyPackages == null) return _pp;
                if (_pppid != "" && fs.PropertyPackages.ContainsKey(_pppid)) return fs.PropertyPackages[_pppid];
                return fs.PropertyPackages.Values.FirstOrDefault();
            }
            set
            {
                _pppid = value == null ? "" : value.UniqueID ?? "";
                // a new preference replaces a package set directly
                _pp = GetFlowsheet() == null ? value as PropertyPackage : null;
            }
        }

        /// <summary>The package used to calculate this object: one set explicitly, else the preferred one.</summary>
        [JsonIgnore]
        public PropertyPackage PropertyPackage
        {
            get
            {
                if (_pp != null) return _pp;
                return PreferredPropertyPackage as PropertyPackage;
            }
            set { _pp = value; }
        }

        public void SetPropertyPackageObject(PropertyPackage pp) { _pp = pp; }

        public IFlowsheet GetFlowsheet() { return _flowsheet; }

        public virtual void SetFlowsheet(IFlowsheet fs) { _flowsheet = fs; }

        public virtual void Calculate(object args = null) { Calculated = true; }

        public virtual void DeCalculate() { Calculated = false; }

        public virtual IEnumerable<string> GetProperties(PropertyType proptype) { return new List<string>(); }

        public virtual object GetPropertyValue(string prop, IUnitsOfMeasure su = null) { return null; }

        public virtual bool SetPropertyValue(string prop, object value, IUnitsOfMeasure su = null) { return false; }

        public virtual string GetPropertyUnit(string prop, IUnitsOfMeasure su = null) { return ""; }

        public virtual string GetPropertyDescription(string label) { return ""; }

        public string GetDisplayName()
        {
            var n = GetType().Name.Replace("_", " ");
            var sb = new StringBuilder();
            for (int i = 0; i < n.Length; i++)
            {
                if (i > 0 && char.IsUpper(n[i]) && char.IsLower(n[i - 1])) sb.Append(' ');
                sb.Append(n[i]);
            }
            return sb.ToString();
        }

        /// <summary>Calculates this object alone and lists its properties afterwards.</summary>
        public virtual string GetDebugReport()
        {
            var su = GetFlowsheet()?.FlowsheetOptions?.SelectedUnitSystem;
            var sb = new StringBuilder();
            sb.AppendLine("Object: " + (GraphicObject != null ? GraphicObject.Tag : Name) + " (" + GetDisplayName() + ")");
            sb.AppendLine("Property package: " + (PropertyPackage != null ? PropertyPackage.Tag : "none"));
            sb.AppendLine();
            try
            {
                Calculate();
                sb.AppendLine("Calculation finished.");
            }
            catch (Exception ex)
            {
                sb.AppendLine("Calculation error: " + ex.Message);
            }
            sb.AppendLine();
            foreach (var p in GetProperties(PropertyType.ALL))
            {
                object v;
                try { v = GetPropertyValue(p, su); } catch (Exception ex) { v = ex.Message; }
                var label = GetFlowsheet() != null ? GetFlowsheet().GetTranslatedString(p) : p;
                sb.AppendLine(label + ": " + (v is double d ? d.ToString("G6", CultureInfo.InvariantCulture) : v) + " " + GetPropertyUnit(p, su));
            }
            return sb.ToString();
        }

        // ---- connections ----

        private SimulationObjects_BaseClass Attached(ConnectionPoint cp, bool from)
        {
            if (cp == null || !cp.IsAttached || cp.AttachedConnector == null) return null;
            var go = from ? cp.AttachedConnector.AttachedFrom : cp.AttachedConnector.AttachedTo;
            var fs = GetFlowsheet();
            if (go == null || fs == null || !fs.SimulationObjects.ContainsKey(go.Name)) return null;
            return fs.SimulationObjects[go.Name] as SimulationObjects_BaseClass;
        }

        private ConnectionPoint Connector(bool input, int i)
        {
            if (GraphicObject == null) return null;
            var list = input ? GraphicObject.InputConnectors : GraphicObject.OutputConnectors;
            return list != null && i >= 0 && i < list.Count ? list[i] : null;
        }

        public MaterialStream GetInletMaterialStream(int i) { return Attached(Connector(true, i), true) as MaterialStream; }

        public MaterialStream GetOutletMaterialStream(int i) { return Attached(Connector(false, i), false) as MaterialStream; }

        public EnergyStream GetInletEnergyStream(int i) { return Attached(Connector(true, i), true) as EnergyStream; }

        public EnergyStream GetOutletEnergyStream(int i) { return Attached(Connector(false, i), false) as EnergyStream; }

        /// <summary>The energy stream on the energy connector, whichever way it is attached.</summary>
        public EnergyStream GetEnergyStream()
        {
            if (GraphicObject == null || GraphicObject.EnergyConnector == null) return null;
            var cp = GraphicObject.EnergyConnector;
            if (!cp.IsAttached || cp.AttachedConnector == null) return null;
            var c = cp.AttachedConnector;
            var other = c.AttachedFrom == GraphicObject ? c.AttachedTo : c.AttachedFrom;
            var fs = GetFlowsheet();
            if (other == null || fs == null || !fs.SimulationObjects.ContainsKey(other.Name)) return null;
            return fs.SimulationObjects[other.Name] as EnergyStream;
        }

        // ---- save / load / clone ----

        private static bool Skipped(Type t)
        {
            return typeof(IGraphicObject).IsAssignableFrom(t) || typeof(IFlowsheet).IsAssignableFrom(t) ||
                   typeof(IPropertyPackage).IsAssignableFrom(t) || typeof(ISimulationObject).IsAssignableFrom(t) ||
                   typeof(Delegate).IsAssignableFrom(t);
        }

        private IEnumerable<MemberInfo> SavedMembers()
        {
            var flags = BindingFlags.Public | BindingFlags.Instance;
            foreach (var p in GetType().GetProperties(flags))
            {
                if (!p.CanRead || !p.CanWrite || p.GetIndexParameters().Length > 0 || p.GetSetMethod() == null) continue;
                if (p.IsDefined(typeof(JsonIgnoreAttribute)) || Skipped(p.PropertyType)) continue;
                yield return p;
            }
            foreach (var f in GetType().GetFields(flags))
            {
                if (f.IsInitOnly || f.IsDefined(typeof(JsonIgnoreAttribute)) || Skipped(f.FieldType)) continue;
                yield return f;
            }
        }

        private static readonly JsonSerializerSettings jsettings = new JsonSerializerSettings
        {
            TypeNameHandling = TypeNameHandling.Auto,
            ReferenceLoopHandling = ReferenceLoopHandling.Ignore,
            Culture = CultureInfo.InvariantCulture,
        };

        /// <summary>Public read/write members as elements (simple values as text, others as JSON).</summary>
        public virtual List<XElement> SaveData()
        {
            var list = new List<XElement>();
            foreach (var m in SavedMembers())
            {
                object v; Type t;
                if (m is PropertyInfo p) { v = p.GetValue(this); t = p.PropertyType; } else { v = ((FieldInfo)m).GetValue(this); t = ((FieldInfo)m).FieldType; }
                var u = Nullable.GetUnderlyingType(t) ?? t;
                string s;
                if (v == null) s = "";
                else if (u.IsPrimitive || u.IsEnum || u == typeof(string) || u == typeof(decimal)) s = Convert.ToString(v, CultureInfo.InvariantCulture);
                else s = JsonConvert.SerializeObject(v, t, jsettings);
                list.Add(new XElement(m.Name, s));
            }
            return list;
        }

        public virtual bool LoadData(List<XElement> data)
        {
            var members = SavedMembers().ToDictionary(m => m.Name);
            foreach (var el in data)
            {
                if (!members.TryGetValue(el.Name.LocalName, out var m)) continue;
                Type t = m is PropertyInfo p ? p.PropertyType : ((FieldInfo)m).FieldType;
                var u = Nullable.GetUnderlyingType(t) ?? t;
                object v;
                try
                {
                    if (el.Value == "" && (Nullable.GetUnderlyingType(t) != null || !u.IsValueType)) v = u == typeof(string) ? "" : null;
                    else if (u.IsEnum) v = Enum.Parse(u, el.Value);
                    else if (u.IsPrimitive || u == typeof(string) || u == typeof(decimal)) v = Convert.ChangeType(el.Value, u, CultureInfo.InvariantCulture);
                    else v = JsonConvert.DeserializeObject(el.Value, t, jsettings);
                }
                catch (Exception) { continue; }
                if (m is PropertyInfo pi) pi.SetValue(this, v); else ((FieldInfo)m).SetValue(this, v);
            }
            return true;
        }

        /// <summary>Deep copy through SaveData/LoadData, with a new Name; same flowsheet, no graphic.</summary>
        public virtual SimulationObjects_BaseClass Clone()
        {
            var c = (SimulationObjects_BaseClass)Activator.CreateInstance(GetType());
            c.SetFlowsheet(GetFlowsheet());
            c.LoadData(SaveData());
            c.Name = Guid.NewGuid().ToString();
            c._pp = _pp;
            return c;
        }

        public override string ToString() { return GraphicObject != null ? GraphicObject.Tag : Name; }
    }
}
