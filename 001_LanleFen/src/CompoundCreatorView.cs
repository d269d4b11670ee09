/*
 * Builds a scrolling form whose rows write straight into one new ConstantProperties, comp, and
 * into the local sg, all starting at zero. The estimate button reads the boiling point and sg,
 * then fills the constant boxes by setting their text, so each box's own handler stores the
 * estimate. The create button checks the name and the four required constants, derives the
 * critical compressibility, critical volume and Rackett factor, then adds comp to the flowsheet's
 * available compounds. When the context is MainActivity, it also saves every user compound as JSON
 * in the preferences.
 */
using System;
using System.Collections.Generic;
using Android.App;
using Android.Content;
using Android.Util;
using Android.Widget;
using Newtonsoft.Json;

using LanleFen.Code;

using PortableSharedClasses.BaseClasses;
using PortableSharedClasses.SystemsOfUnits;

namespace LanleFen
{
    /// <summary>
    /// Creates a user compound from its constants. Missing critical constants, acentric factor
    /// and heat capacity can be estimated from the boiling point and specific gravity. The new
    /// compound joins the available compounds and the user compounds kept in the preferences
    /// ("usercomps"), so it is there on the next start too.
    /// </summary>
    public class CompoundCreatorView : LinearLayout
    {

        public Flowsheet flowsheet;
        public Dialog dialog;

        const int PanelId = 10000;

        public CompoundCreatorView(Context context) : base(context) { }

        public CompoundCreatorView(Context context, IAttributeSet attrs) : base(context, attrs) { }

        public CompoundCreatorView(Context context, Flowsheet fs) : base(context)
        {
            flowsheet = fs;
            Initialize();
        }

        void Initialize()
        {
            FocusableInTouchMode = true;

            var scroller = new ScrollView(Context);
            var panel = new LinearLayout(Context) { Orientation = Orientation.Vertical, Id = PanelId };
            scroller.AddView(panel);
            AddView(scroller);

            var su = flowsheet.FlowsheetOptions.SelectedUnitSystem;
            var nf = flowsheet.FlowsheetOptions.NumberFormat;

            // One instance serves the whole form, and the create button adds this same object to
            // the flowsheet.
            var comp = new ConstantProperties { OriginalDB = "User", CurrentDB = "User" };
            // Only the estimate button uses the specific gravity, and it is never stored in comp.
            double sg = 0.0;

            Shared.CreateAndAddLabelBoxRow(this, PanelId, "CREATE COMPOUND");

            Shared.CreateAndAddStringEditorRow(this, PanelId, "Name", "", (s, e, box) => comp.Name = box.Text.Trim());
            Shared.CreateAndAddStringEditorRow(this, PanelId, "Formula", "", (s, e, box) => comp.Formula = box.Text.Trim());
            Shared.CreateAndAddStringEditorRow(this, PanelId, "CAS Number", "", (s, e, box) => comp.CAS_Number = box.Text.Trim());

            Shared.CreateAndAddLabelBoxRow(this, PanelId, "CONSTANTS");

            // Each box writes its value in SI into comp; Number builds one and keeps it for the
            // estimate button.
            var boxes = new Dictionary<string, EditText>();
            // With a unit, the box shows the value in the flowsheet's unit and stores it in SI, so
            // a temperature typed in the display unit is kept in kelvin.
            void Number(string key, string label, string unit, double value, Action<double> set)
            {
                boxes[key] = Shared.CreateAndAddTextBoxRow(this, PanelId, nf, label + (unit == "" ? "" : " (" + unit + ")"),
                    unit == "" ? value : UnitsConverter.ConvertFromSI(unit, value), (s, e, box) =>
                    {
                        // Text that is not a number is ignored, so the field keeps its last stored
                        // value.
                        if (!Shared.IsValidDouble(box.Text)) return;
                        var v = double.Parse(box.Text);
                        set(unit == "" ? v : UnitsConverter.ConvertToSI(unit, v));
                    });
            }

            // These rows pass an empty unit, so the value is taken in the unit printed in the
            // label and stored unchanged.
            Number("mw", "Molar Mass (kg/kmol)", "", 0.0, v => comp.Molar_Weight = v);
            Number("tb", "Normal Boiling Point", su.temperature, 0.0, v => comp.Normal_Boiling_Point = v);
            Number("sg", "Specific Gravity (for estimates)", "", 0.0, v => sg = v);
            Number("tc", "Critical Temperature", su.temperature, 0.0, v => comp.Critical_Temperature = v);
            Number("pc", "Critical Pressure", su.pressure, 0.0, v => comp.Critical_Pressure = v);
            Number("vc", "Critical Volume (m3/kmol)", "", 0.0, v => comp.Critical_Volume = v);
            Number("w", "Acentric Factor", "", 0.0, v => comp.Acentric_Factor = v);
            Number("rho", "Liquid Density at 25 C (kg/m3, 0 = Rackett)", "", 0.0, v => comp.Liquid_Density_25C = v);
            Number("hf", "Ideal Gas Enthalpy of Formation at 25 C (kJ/kg)", "", 0.0, v => comp.IG_Enthalpy_of_Formation_25C = v);
            Number("gf", "Ideal Gas Gibbs Energy of Formation at 25 C (kJ/kg)", "", 0.0, v => comp.IG_Gibbs_Energy_of_Formation_25C = v);

            Shared.CreateAndAddLabelBoxRow(this, PanelId, "IDEAL GAS HEAT CAPACITY");
            Shared.CreateAndAddDescriptionRow(this, PanelId, "Cp = A + B T + C T^2 + D T^3, in kJ/(kmol.K) with T in K.");
            var cpnames = new[] { "A", "B", "C", "D" };
            for (int i = 0; i < 4; i++)
            {
                // The loop variable is copied so each handler writes its own coefficient;
                // capturing i itself would leave every handler indexing 4 once the loop ends.
                var k = i;
                boxes["cp" + k] = Shared.CreateAndAddTextBoxRow(this, PanelId, "G6", cpnames[k], 0.0, (s, e, box) =>
                {
                    // Coefficients are stored as typed, in the order A, B, C, D, with no unit
                    // conversion.
                    if (Shared.IsValidDouble(box.Text)) comp.IG_Cp_Coefficients[k] = double.Parse(box.Text);
                });
            }

            Shared.CreateAndAddButtonRow(this, PanelId, "Estimate from Boiling Point and Specific Gravity", (s, e, b) =>
            {
                // The estimate needs both of these; the molar mass passed along may still be zero.
                if (comp.Normal_Boiling_Point <= 0 || sg <= 0)
                {
                    Toast.MakeText(Context, "Please enter the normal boiling point and the specific gravity first.", ToastLength.Long).Show();
                    return;
                }
                // The estimate is a separate object named "x", and only the values copied below
                // reach comp, so the name, formula, boiling point and formation energies stay as
                // entered.
                var est = Petroleum.PseudoCompound(flowsheet, "x", comp.Normal_Boiling_Point, sg, comp.Molar_Weight);
                // Setting each box's text stores the value through its own handler.
                boxes["mw"].Text = est.Molar_Weight.ToString(nf);
                // Critical temperature and pressure come back in SI and are converted to the
                // display unit here because the box handlers convert them back to SI.
                boxes["tc"].Text = UnitsConverter.ConvertFromSI(su.temperature, est.Critical_Temperature).ToString(nf);
                boxes["pc"].Text = UnitsConverter.ConvertFromSI(su.pressure, est.Critical_Pressure).ToString(nf);
                boxes["vc"].Text = est.Critical_Volume.ToString("G6");
                boxes["w"].Text = est.Acentric_Factor.ToString("G6");
                boxes["rho"].Text = est.Liquid_Density_25C.ToString(nf);
                for (int i = 0; i < 4; i++) boxes["cp" + i].Text = est.IG_Cp_Coefficients[i].ToString("G6");
            });

            Shared.CreateAndAddButtonRow(this, PanelId, "Create and Add Compound", (s, e, b) =>
            {
                // The name is checked against the keys of the available compounds, so a second tap
                // after a successful add is refused as a duplicate.
                if (string.IsNullOrEmpty(comp.Name) || flowsheet.AvailableCompounds.ContainsKey(comp.Name))
                {
                    Toast.MakeText(Context, "Please enter a name not used by another compound.", ToastLength.Long).Show();
                    return;
                }
                // Critical volume and acentric factor may still be zero here; the steps below
                // derive what is missing.
                if (comp.Molar_Weight <= 0 || comp.Critical_Temperature <= 0 || comp.Critical_Pressure <= 0 || comp.Normal_Boiling_Point <= 0)
                {
                    Toast.MakeText(Context, "Molar mass, boiling point, critical temperature and critical pressure must be positive.", ToastLength.Long).Show();
                    return;
                }
                if (comp.Critical_Volume > 0)
                {
                    // With R = 8314.46 J/(kmol.K), Pc in Pa, Vc in m3/kmol and Tc in K, Zc has no
                    // unit; Pc = 4.6e6, Vc = 0.099 and Tc = 190.6 give about 0.287.
                    comp.Critical_Compressibility = comp.Critical_Pressure * comp.Critical_Volume / (8314.46 * comp.Critical_Temperature);
                }
                else
                {
                    // Pitzer: Zc = 0.291 - 0.080 w.
                    comp.Critical_Compressibility = 0.291 - 0.080 * comp.Acentric_Factor;
                    // Vc follows from Zc by the same relation; with w = 0, Tc = 500 K and Pc = 3e6
                    // Pa, Zc is 0.291 and Vc about 0.403 m3/kmol.
                    comp.Critical_Volume = comp.Critical_Compressibility * 8314.46 * comp.Critical_Temperature / comp.Critical_Pressure;
                }
                // The Rackett factor is always derived from the acentric factor, so w = 0.2 gives
                // 0.27301.
                comp.Z_Rackett = 0.29056 - 0.08775 * comp.Acentric_Factor;
                if (string.IsNullOrEmpty(comp.Formula)) comp.Formula = comp.Name;

                // Add does not meet a duplicate key here because the name was checked above.
                flowsheet.AvailableCompounds.Add(comp.Name, comp);

                // Outside MainActivity the compound joins this flowsheet only and is not saved.
                var mw = Context as MainActivity;
                if (mw != null)
                {
                    mw.usercomps[comp.Name] = comp;
                    // The whole usercomps dictionary is serialized and replaces the stored string,
                    // so earlier user compounds are written again together with the new one; Apply
                    // commits without waiting for the write.
                    var editor = Context.GetSharedPreferences("prefs.txt", FileCreationMode.Private).Edit();
                    editor.PutString("usercomps", JsonConvert.SerializeObject(mw.usercomps));
                    editor.Apply();
                }

                Toast.MakeText(Context, "Compound " + comp.Name + " added to the list of available compounds.", ToastLength.Long).Show();
                // Without a host dialog the form stays open after the add.
                dialog?.Dismiss();
            });
        }
    }
}
