/*
 * Builds an editor for the shell-and-tube settings of a heat exchanger simulation object, reading
 * from and writing to the STProperties of the HeatExchanger cast from SimObject. Rows are created
 * first with placeholder values and then filled from the stored properties. Only after that are
 * the text handlers attached, so the initial fill does not write back. Lengths, diameters, fouling
 * factors and conductivity are stored in SI and shown in the flowsheet's selected unit system,
 * converted with UnitsConverter in both directions; counts are shown as plain integers, and list
 * choices are stored as their position in the spinner list. Edits reach the object immediately, on
 * every text change.
 */
using System;
using System.Collections.Generic;
using Android.App;
using Android.Content;
using Android.Graphics;
using Android.Text;
using Android.Text.Style;
using Android.Util;
using Android.Views;
using Android.Views.InputMethods;
using Android.Widget;
using Java.Lang;
using Java.Util;
using Xamarin.Essentials;
using PortableDTL;
using PortableSharedClasses.SystemsOfUnits;
using PortableInterfaces;
using PortableDTL.UnitOperations.Auxiliary.HeatExchanger;
using PortableDTL.DTL.SimulationObjects.UnitOperations;

namespace LanleFen
{
    public class ShellAndTubeEditorView : LinearLayout
    {
        /// <summary>
        /// Must be a HeatExchanger, because Initialize casts it without checking.
        /// </summary>
        public ISimulationObject SimObject;

        public ShellAndTubeEditorView(Context context) : base(context)
        {
            Initialize();
        }

        public ShellAndTubeEditorView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
            Initialize();
        }

        public ShellAndTubeEditorView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
        {
            Initialize();
        }

        /// <summary>
        /// Only this constructor sets SimObject before Initialize runs; the others produce an empty
        /// view because of the null check there.
        /// </summary>
        public ShellAndTubeEditorView(Context context, ISimulationObject selectedobject) : base(context)
        {
            this.SimObject = selectedobject;
            Initialize();
        }

        private void Initialize()
        {
            // Views inflated from layout XML arrive here with SimObject still null and stay empty.
            if (SimObject == null) return;

            FocusableInTouchMode = true;

            AddView(View.Inflate(Context, Resource.Layout.EditBox_ShellAndTube, null));

            // Every row below is appended into the layout with this id, taken from the inflated
            // EditBox_ShellAndTube layout.
            int result_id = Resource.Id.EditBox_ShellAndTube_Layout;

            // Read once; every unit label and every conversion in this view uses these captured
            // settings.
            var units = SimObject.GetFlowsheet().FlowsheetOptions.SelectedUnitSystem;
            var nf = SimObject.GetFlowsheet().FlowsheetOptions.NumberFormat;
            // st is shared by every handler below; each edit changes it directly, with no separate
            // save or cancel step.
            var st = ((HeatExchanger)SimObject).STProperties;

            Code.Shared.CreateAndAddLabelBoxRow(this, result_id, "Shell Side Properties");
            // Each text row starts at 0.0 with no handler; its real value is written in the fill
            // step further down.
            var txtShellsInSeries = Code.Shared.CreateAndAddTextBoxRow(this, result_id, nf, "Shells in Series", 0.0, null);
            var txtShellPasses = Code.Shared.CreateAndAddTextBoxRow(this, result_id, nf, "Shell Passes", 0.0, null);
            var txtShellDi = Code.Shared.CreateAndAddTextBoxRow(this, result_id, nf, "Internal Diameter (" + units.diameter + ")", 0.0, null);
            var txtShellFouling = Code.Shared.CreateAndAddTextBoxRow(this, result_id, nf, "Fouling Factor (" + units.foulingfactor + ")", 0.0, null);
            var txtBaffleSpacing = Code.Shared.CreateAndAddTextBoxRow(this, result_id, nf, "Baffle Spacing (" + units.thickness + ")", 0.0, null);
            var txtBaffleCut = Code.Shared.CreateAndAddTextBoxRow(this, result_id, nf, "Baffle Cut (% diameter)", 0.0, null);
            // The handler stores the selected index, so list order is the stored code: Single is 0
            // and Quadruple is 3. Reordering the entries would change what existing values mean.
            var spBaffleType = Code.Shared.CreateAndAddSpinnerRow(this, result_id, "Baffle Type", new List<string>()
                { "Single", "Double", "Triple", "Quadruple" }, 0, (s, e, spinner) => { st.Shell_BaffleType = spinner.SelectedItemPosition; });
            var spBaffleOrientation = Code.Shared.CreateAndAddSpinnerRow(this, result_id, "Baffle Orientation", new List<string>()
                { "Horizontal", "Vertical" }, 0, (s, e, spinner) => { st.Shell_BaffleOrientation = spinner.SelectedItemPosition; });
            Code.Shared.CreateAndAddLabelBoxRow(this, result_id, "Tube Side Properties");
            var txtTubeDi = Code.Shared.CreateAndAddTextBoxRow(this, result_id, nf, "Internal Diameter (" + units.diameter + ")", 0.0, null);
            var txtTubeDe = Code.Shared.CreateAndAddTextBoxRow(this, result_id, nf, "External Diameter (" + units.diameter + ")", 0.0, null);
            var txtTubeLength = Code.Shared.CreateAndAddTextBoxRow(this, result_id, nf, "Length (" + units.distance + ")", 0.0, null);
            var txtTubeFouling = Code.Shared.CreateAndAddTextBoxRow(this, result_id, nf, "Fouling Factor (" + units.foulingfactor + ")", 0.0, null);
            var txtTubeRoughness = Code.Shared.CreateAndAddTextBoxRow(this, result_id, nf, "Roughness (" + units.diameter + ")", 0.0, null);
            var txtTubeConductivity = Code.Shared.CreateAndAddTextBoxRow(this, result_id, nf, "Thermal Conductivity (" + units.thermalConductivity + ")", 0.0, null);
            var txtTubePassesPerShell = Code.Shared.CreateAndAddTextBoxRow(this, result_id, nf, "Passes per Shell", 0.0, null);
            var txtTubesPerShell = Code.Shared.CreateAndAddTextBoxRow(this, result_id, nf, "Tubes per Shell", 0.0, null);
            var txtTubePitch = Code.Shared.CreateAndAddTextBoxRow(this, result_id, nf, "Tube Spacing (" + units.thickness + ")", 0.0, null);
            // The index order is what Tube_Layout holds: Triangle 0, Rotated Triangle 1, Square 2,
            // Rotated Square 3.
            var spTubeLayout = Code.Shared.CreateAndAddSpinnerRow(this, result_id, "Tube Layout", new List<string>()
                { "Triangle", "Rotated Triangle", "Square", "Rotated Square" }, 0, (s, e, spinner) => { st.Tube_Layout = spinner.SelectedItemPosition; });
            // Tube_Fluid is 0 when the hot fluid runs in the tubes and 1 when the cold fluid does.
            var spTubeFluid = Code.Shared.CreateAndAddSpinnerRow(this, result_id, "Fluid in Tubes", new List<string>()
                { "Hot", "Cold" }, 0, (s, e, spinner) => { st.Tube_Fluid = spinner.SelectedItemPosition; });

            // Baffle cut is a percentage of diameter and is shown without any unit conversion.
            txtBaffleCut.Text = st.Shell_BaffleCut.ToString(nf);
            txtBaffleSpacing.Text = UnitsConverter.ConvertFromSI(units.thickness, st.Shell_BaffleSpacing).ToString(nf);
            // Integer counts are formatted with plain ToString, not with the flowsheet number
            // format.
            txtShellPasses.Text = st.Shell_NumberOfPasses.ToString();
            txtTubesPerShell.Text = st.Tube_NumberPerShell.ToString();
            txtShellDi.Text = UnitsConverter.ConvertFromSI(units.diameter, st.Shell_Di).ToString(nf);
            txtShellFouling.Text = UnitsConverter.ConvertFromSI(units.foulingfactor, st.Shell_Fouling).ToString(nf);
            txtShellsInSeries.Text = st.Shell_NumberOfShellsInSeries.ToString();
            txtTubeDe.Text = UnitsConverter.ConvertFromSI(units.diameter, st.Tube_De).ToString(nf);
            txtTubeDi.Text = UnitsConverter.ConvertFromSI(units.diameter, st.Tube_Di).ToString(nf);
            txtTubeFouling.Text = UnitsConverter.ConvertFromSI(units.foulingfactor, st.Tube_Fouling).ToString(nf);
            txtTubeLength.Text = UnitsConverter.ConvertFromSI(units.distance, st.Tube_Length).ToString(nf);
            txtTubePassesPerShell.Text = st.Tube_PassesPerShell.ToString();
            txtTubePitch.Text = UnitsConverter.ConvertFromSI(units.thickness, st.Tube_Pitch).ToString(nf);
            txtTubeRoughness.Text = UnitsConverter.ConvertFromSI(units.diameter, st.Tube_Roughness).ToString(nf);
            txtTubeConductivity.Text = UnitsConverter.ConvertFromSI(units.thermalConductivity, st.Tube_ThermalConductivity).ToString(nf);
            // The spinner handlers are already attached, so if the selection event fires here it
            // stores back the same index that was just read.
            spBaffleOrientation.SetSelection(st.Shell_BaffleOrientation);
            spBaffleType.SetSelection(st.Shell_BaffleType);
            spTubeLayout.SetSelection(st.Tube_Layout);
            spTubeFluid.SetSelection(st.Tube_Fluid);

            // Handlers are attached after the fill above; attaching them earlier would make each
            // initial Text assignment store the formatted, possibly rounded, value back into the
            // model.
            txtBaffleCut.TextChanged += (sender, e) =>
            {
                // Text that IsValidDouble rejects, such as an empty box while the user is
                // retyping, leaves the stored value as it was.
                if (((EditText)sender).Text.IsValidDouble()) st.Shell_BaffleCut = ((EditText)sender).Text.ToDoubleFromCurrent();
            };
            txtBaffleSpacing.TextChanged += (sender, e) =>
            {
                // The typed value is in the display unit and is converted to SI before storing;
                // every unit-bearing field below follows the same pattern.
                if (((EditText)sender).Text.IsValidDouble()) st.Shell_BaffleSpacing = UnitsConverter.ConvertToSI(units.thickness, ((EditText)sender).Text.ToDoubleFromCurrent());
            };
            txtShellPasses.TextChanged += (sender, e) =>
            {
                // Counts are parsed as doubles and truncated by the int cast, so typing 2.7 stores
                // 2 and typing -1.5 stores -1.
                if (((EditText)sender).Text.IsValidDouble()) st.Shell_NumberOfPasses = (int)((EditText)sender).Text.ToDoubleFromCurrent();
            };
            txtTubesPerShell.TextChanged += (sender, e) =>
            {
                if (((EditText)sender).Text.IsValidDouble()) st.Tube_NumberPerShell = (int)((EditText)sender).Text.ToDoubleFromCurrent();
            };
            txtShellDi.TextChanged += (sender, e) =>
            {
                if (((EditText)sender).Text.IsValidDouble()) st.Shell_Di = UnitsConverter.ConvertToSI(units.diameter, ((EditText)sender).Text.ToDoubleFromCurrent());
            };
            txtShellFouling.TextChanged += (sender, e) =>
            {
                if (((EditText)sender).Text.IsValidDouble()) st.Shell_Fouling = UnitsConverter.ConvertToSI(units.foulingfactor, ((EditText)sender).Text.ToDoubleFromCurrent());
            };
            txtShellsInSeries.TextChanged += (sender, e) =>
            {
                // Shells in series is truncated the same way, so a fractional entry never reaches
                // the model.
                if (((EditText)sender).Text.IsValidDouble()) st.Shell_NumberOfShellsInSeries = (int)((EditText)sender).Text.ToDoubleFromCurrent();
            };
            txtTubeDe.TextChanged += (sender, e) =>
            {
                if (((EditText)sender).Text.IsValidDouble()) st.Tube_De = UnitsConverter.ConvertToSI(units.diameter, ((EditText)sender).Text.ToDoubleFromCurrent());
            };
            txtTubeDi.TextChanged += (sender, e) =>
            {
                if (((EditText)sender).Text.IsValidDouble()) st.Tube_Di = UnitsConverter.ConvertToSI(units.diameter, ((EditText)sender).Text.ToDoubleFromCurrent());
            };
            txtTubeFouling.TextChanged += (sender, e) =>
            {
                if (((EditText)sender).Text.IsValidDouble()) st.Tube_Fouling = UnitsConverter.ConvertToSI(units.foulingfactor, ((EditText)sender).Text.ToDoubleFromCurrent());
            };
            txtTubeLength.TextChanged += (sender, e) =>
            {
                if (((EditText)sender).Text.IsValidDouble()) st.Tube_Length = UnitsConverter.ConvertToSI(units.distance, ((EditText)sender).Text.ToDoubleFromCurrent());
            };
            txtTubePassesPerShell.TextChanged += (sender, e) =>
            {
                if (((EditText)sender).Text.IsValidDouble()) st.Tube_PassesPerShell = (int)((EditText)sender).Text.ToDoubleFromCurrent();
            };
            txtTubePitch.TextChanged += (sender, e) =>
            {
                if (((EditText)sender).Text.IsValidDouble()) st.Tube_Pitch = UnitsConverter.ConvertToSI(units.thickness, ((EditText)sender).Text.ToDoubleFromCurrent());
            };
            txtTubeRoughness.TextChanged += (sender, e) =>
            {
                // Roughness is shown and converted in the diameter unit, while tube pitch and
                // baffle spacing use the thickness unit.
                if (((EditText)sender).Text.IsValidDouble()) st.Tube_Roughness = UnitsConverter.ConvertToSI(units.diameter, ((EditText)sender).Text.ToDoubleFromCurrent());
            };
            txtTubeConductivity.TextChanged += (sender, e) =>
            {
                if (((EditText)sender).Text.IsValidDouble()) st.Tube_ThermalConductivity = UnitsConverter.ConvertToSI(units.thermalConductivity, ((EditText)sender).Text.ToDoubleFromCurrent());
            };
        }

    }
}
