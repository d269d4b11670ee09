using System;
using System.Collections.Generic;
using System.Linq;
using Android.Content;
using Android.Util;
using Android.Widget;
using Newtonsoft.Json;

using LanleFen.Code;

using PortableInterfaces.Enums;
using PortableSharedClasses.SystemsOfUnits;

namespace LanleFen
{
    /// <summary>
    /// Editor of the user's unit system: one spinner per kind of quantity, offering the units
    /// the converter knows for it. It starts from the saved set (prefs "UU"), else from the
    /// flowsheet's current units; the host reads userunits when the user confirms.
    /// </summary>
    public class UnitSetEditorView : LinearLayout
    {

        public User userunits;

        const int PanelId = 10000;

        public UnitSetEditorView(Context context) : base(context)
        {
            Initialize();
        }

        public UnitSetEditorView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
            Initialize();
        }

        void Initialize()
        {
            FocusableInTouchMode = true;

            var saved = Context.GetSharedPreferences("prefs.txt", FileCreationMode.Private).GetString("UU", "");
            if (!string.IsNullOrEmpty(saved))
            {
                userunits = JsonConvert.DeserializeObject<User>(saved);
            }
            else
            {
                // A copy of the units in use, renamed as the user set.
                userunits = new User();
                var current = (Context as MainActivity)?.flowsheet?.FlowsheetOptions?.SelectedUnitSystem;
                if (current != null)
                {
                    userunits = JsonConvert.DeserializeObject<User>(JsonConvert.SerializeObject(current));
                    userunits.Name = "User";
                }
            }

            var scroller = new ScrollView(Context);
            var panel = new LinearLayout(Context) { Orientation = Orientation.Vertical, Id = PanelId };
            scroller.AddView(panel);
            AddView(scroller);

            Shared.CreateAndAddLabelBoxRow(this, PanelId, "USER UNIT SYSTEM");

            // Every unit field of the set is named after its kind of quantity.
            foreach (var prop in typeof(Units).GetProperties().Where(p => p.PropertyType == typeof(string) && p.CanWrite && p.Name != "Name"))
            {
                if (!Enum.TryParse<UnitOfMeasure>(prop.Name, out var kind)) continue;
                var units = userunits.GetUnitSet(kind);
                if (units.Count == 0) continue;
                var value = (string)prop.GetValue(userunits);
                Shared.CreateAndAddSpinnerRow(this, PanelId, Caption(prop.Name), units, units.IndexOf(value), (sender, e, spinner) =>
                {
                    prop.SetValue(userunits, units[e.Position]);
                });
            }
        }

        static readonly Dictionary<string, string> Captions = new Dictionary<string, string>
        {
            { "deltaP", "Pressure Difference" }, { "deltaT", "Temperature Difference" }, { "heatflow", "Heat Flow" },
            { "distance", "Length" }, { "molarflow", "Molar Flow" }, { "massflow", "Mass Flow" },
            { "enthalpy", "Specific Enthalpy" }, { "entropy", "Specific Entropy" }, { "heat_transf_coeff", "Heat Transfer Coefficient" },
            { "heatCapacityCp", "Heat Capacity (Cp)" }, { "cinematic_viscosity", "Kinematic Viscosity" }, { "molecularWeight", "Molar Mass" },
            { "foulingfactor", "Fouling Factor" }, { "reac_rate", "Reaction Rate" },
        };

        /// <summary>
        /// A label for a unit field: "volumetricFlow" -> "Volumetric Flow", "molar_volume" ->
        /// "Molar Volume", or the entry in Captions.
        /// </summary>
        static string Caption(string name)
        {
            if (Captions.TryGetValue(name, out var c)) return c;
            var words = System.Text.RegularExpressions.Regex.Replace(name, "([a-z])([A-Z])", "$1 $2").Split('_');
            return string.Join(" ", words.Select(w => char.ToUpperInvariant(w[0]) + w.Substring(1)));
        }
    }
}
