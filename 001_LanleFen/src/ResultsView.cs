/*
 * Builds a scrolling, read-only panel for SimObject with a title row, a status row and one row per
 * property. Every line shown is also appended to a StringBuilder, so the Share button sends the
 * same content as the screen. Property values pass through Format and take the flowsheet's unit
 * system and number format. A property whose read throws shows the exception message in
 * parentheses, and the rest of the list still appears.
 */
using System;
using System.Collections;
using System.Linq;
using System.Text;
using Android.Content;
using Android.Util;
using Android.Widget;

using LanleFen.Code;

using PortableInterfaces;
using PortableInterfaces.Enums;

namespace LanleFen
{
    /// <summary>
    /// Read-only results of a flowsheet object: its calculation state and every property with
    /// its value and unit in the flowsheet's unit system and number format, plus a button that
    /// shares the same list as text.
    /// </summary>
    public class ResultsView : LinearLayout
    {

        /// <summary>
        /// Must be set before Initialize; only the constructor taking the object sets it and builds
        /// the panel, while the others build nothing.
        /// </summary>
        public ISimulationObject SimObject = null;

        const int PanelId = 10000;

        public ResultsView(Context context) : base(context) { }

        public ResultsView(Context context, IAttributeSet attrs) : base(context, attrs) { }

        public ResultsView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle) { }

        public ResultsView(Context context, ISimulationObject selectedobject) : base(context)
        {
            SimObject = selectedobject;
            Initialize();
        }

        void Initialize()
        {
            FocusableInTouchMode = true;

            var scroller = new ScrollView(Context);
            var panel = new LinearLayout(Context) { Orientation = Orientation.Vertical, Id = PanelId };
            scroller.AddView(panel);
            AddView(scroller);

            // Flowsheet, unit system and number format are read once, when the panel is built.
            var fs = SimObject.GetFlowsheet();
            var su = fs.FlowsheetOptions.SelectedUnitSystem;
            var nf = fs.FlowsheetOptions.NumberFormat;
            var tag = SimObject.GraphicObject.Tag;

            // Built alongside the rows, so the shared text holds what was on screen when the panel
            // was made.
            var text = new StringBuilder();
            text.AppendLine(tag + " (" + SimObject.GetDisplayName() + ")");

            Shared.CreateAndAddLabelBoxRow(this, PanelId, "RESULTS: " + tag);

            string status;
            // Calculated takes precedence: a calculated object shows no error even if ErrorMessage
            // is set.
            if (SimObject.Calculated)
            {
                status = "Calculated";
            }
            else if (!string.IsNullOrEmpty(SimObject.ErrorMessage))
            {
                status = "Error: " + SimObject.ErrorMessage;
            }
            else
            {
                status = "Not calculated";
            }
            Shared.CreateAndAddDescriptionRow(this, PanelId, "Status", status);
            text.AppendLine("Status: " + status);

            // The results text size follows the "Text Report Font Size" setting.
            var prefs = Context.GetSharedPreferences("prefs.txt", FileCreationMode.Private);
            // If the setting does not parse, fontsize stays 0 and the check below leaves the
            // default text size.
            float.TryParse(prefs.GetString("fontsize1", "8"), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out var fontsize);

            Shared.CreateAndAddLabelBoxRow(this, PanelId, "PROPERTIES");

            foreach (var prop in SimObject.GetProperties(PropertyType.ALL))
            {
                string value;
                try
                {
                    value = Format(SimObject.GetPropertyValue(prop, su), nf);
                }
                catch (Exception ex)
                {
                    value = "(" + ex.Message + ")";
                }
                var unit = SimObject.GetPropertyUnit(prop, su);
                // The unit is added only to a nonempty value, so null or NaN results show blank
                // rather than a bare unit.
                if (!string.IsNullOrEmpty(unit) && value != "") value += " " + unit;
                var label = fs.GetTranslatedString(prop);
                var tv = Shared.CreateAndAddDescriptionRow(this, PanelId, label, value);
                // Sizes under 10 are raised to 10; the default setting 8 gives 10, and 12 stays
                // 12.
                if (fontsize > 0) tv.TextSize = Math.Max(fontsize, 10);
                text.AppendLine(label + ": " + value);
            }

            Shared.CreateAndAddButtonRow(this, PanelId, "Share Results", (s, e, b) =>
            {
                Shared.ShareText(Context, text.ToString(), "Results: " + tag);
            });
        }

        /// <summary>
        /// Numbers in the flowsheet's format, lists joined by commas, anything else as text.
        /// </summary>
        static string Format(object v, string nf)
        {
            // Null and NaN doubles both become empty text.
            if (v == null) return "";
            if (v is double) return double.IsNaN((double)v) ? "" : ((double)v).ToString(nf);
            if (v is float) return ((float)v).ToString(nf);
            var list = v as IEnumerable;
            // Strings are enumerable, so they are excluded to avoid joining their characters;
            // nested lists recurse, e.g. a double[] {1.5, 2} with format "N2" gives "1.50, 2.00".
            if (list != null && !(v is string)) return string.Join(", ", list.Cast<object>().Select(x => Format(x, nf)));
            return v.ToString();
        }
    }
}
