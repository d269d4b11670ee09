/*
 * Builds a scrollable form that edits a pipe segment's thermal settings, held in a
 * ThermalEditorDefinitions object, using the flowsheet's selected unit system and number format. A
 * shared helper creates each row from the current value plus a callback, and the callback writes
 * the edited value back into the same object at once. Numeric fields are shown in display units
 * and converted back to SI on entry. The velocity/deepness field is the exception and is stored as
 * typed. Spinner rows map list positions to model values, so the order of each string-array
 * resource must match the mappings coded here.
 */
using Android.App;
using Android.Content;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using Android.OS;
using System;
using Android.Util;
using PortableDTL.UnitOperations.Auxiliary.Pipe;
using PortableSharedClasses.SystemsOfUnits;
using PortableInterfaces;
using static LanleFen.Code.Shared;
using Android.Text;
using Android.Graphics.Drawables;

namespace LanleFen
{
    public class PipeThermalProfileView : LinearLayout
    {

        public ThermalEditorDefinitions profile;
        public IFlowsheet flowsheet;

        public PipeThermalProfileView(Context context) : base(context)
        {
            Initialize();
        }

        public PipeThermalProfileView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
            Initialize();
        }

        public PipeThermalProfileView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
        {
            Initialize();
        }

        public PipeThermalProfileView(Context context, IFlowsheet fs, ThermalEditorDefinitions prof) : base(context)
        {
            flowsheet = fs;
            profile = prof;

            Initialize();
        }

        void Initialize()
        {
            // Only the four-argument constructor sets profile. The framework constructors leave it
            // null and get an empty view. The flowsheet is dereferenced below, so it must be set
            // whenever profile is.
            if (profile == null) return;

            this.FocusableInTouchMode = true;

            this.Orientation = Android.Widget.Orientation.Vertical;
            this.SetBackgroundColor(Android.Graphics.Color.ParseColor("#ff353c51"));

            var scroller = new ScrollView(this.Context);
            scroller.VerticalScrollBarEnabled = true;
            scroller.ScrollbarFadingEnabled = false;

            var lview = new LinearLayout(this.Context);
            lview.Orientation = Android.Widget.Orientation.Vertical;
            lview.Id = 10000;

            scroller.AddView(lview);

            this.AddView(scroller);

            var su = flowsheet.FlowsheetOptions.SelectedUnitSystem;
            var nf = flowsheet.FlowsheetOptions.NumberFormat;

            CreateAndAddLabelBoxRow(this, lview.Id, "PIPE SEGMENT - THERMAL PROFILE EDITOR");

            CreateAndAddLabelBoxRow(this, lview.Id, "Definitions");

            // Turns the profile type into a spinner position: overall HTC is 0, adiabatic is 1,
            // and convective HTC with heat flow is 2. The selection handler below reverses this
            // same mapping, and any other type starts at position 0.
            var profiletypeidx = 0;
            switch (profile.TipoPerfil)
            {
                case ThermalEditorDefinitions.ThermalProfileType.ConstantOverallHTCAndTemperatureProfiles:
                    profiletypeidx = 0;
                    break;
                case ThermalEditorDefinitions.ThermalProfileType.ConstantConvectiveHTCAndHeatFlow:
                    profiletypeidx = 2;
                    break;
                case ThermalEditorDefinitions.ThermalProfileType.Adiabatic:
                    profiletypeidx = 1;
                    break;
            }

            CreateAndAddSpinnerRow(this, lview.Id, "Profile Type", this.Resources.GetStringArray(Resource.Array.pipeeditor_tprofiletype), profiletypeidx,
                (arg1, arg2, arg3) =>
                { switch (arg2.Position)
                    {
                        // Positions outside 0 to 2 leave TipoPerfil unchanged.
                        case 0:
                            profile.TipoPerfil = ThermalEditorDefinitions.ThermalProfileType.ConstantOverallHTCAndTemperatureProfiles;
                            break;
                        case 1:
                            profile.TipoPerfil = ThermalEditorDefinitions.ThermalProfileType.Adiabatic;
                            break;
                        case 2:
                            profile.TipoPerfil = ThermalEditorDefinitions.ThermalProfileType.ConstantConvectiveHTCAndHeatFlow;
                            break;
                    }
                });

            CreateAndAddLabelBoxRow(this, lview.Id, "Defined HTC Parameters");

            CreateAndAddTextBoxRow(this, lview.Id, nf, "Overall HTC (" + su.heat_transf_coeff + ")", UnitsConverter.ConvertFromSI(su.heat_transf_coeff, profile.CGTC_Definido),
                (arg1, arg2, arg3) =>
                {
                    // Text that fails IsValidDouble is ignored, so the profile keeps its previous
                    // value until the field holds a number. The same guard is used on every
                    // numeric row.
                    if (IsValidDouble(arg3.Text))
                    {
                        profile.CGTC_Definido = UnitsConverter.ConvertToSI(su.heat_transf_coeff, double.Parse(arg3.Text));
                    }
                });

            CreateAndAddTextBoxRow(this, lview.Id, nf, "Ambient Temperature (" + su.temperature + ")", UnitsConverter.ConvertFromSI(su.temperature, profile.Temp_amb_definir),
                (arg1, arg2, arg3) =>
                {
                    if (IsValidDouble(arg3.Text))
                    {
                        profile.Temp_amb_definir = UnitsConverter.ConvertToSI(su.temperature, double.Parse(arg3.Text));
                    }
                });

            // A gradient is a temperature difference per distance, so it uses the deltaT unit and
            // is divided by the size of one distance unit. For example, if ConvertFromSI turned 1
            // m into 0.001 km, an SI gradient of 0.03 would show as 0.03 / 0.001 = 30. On entry,
            // 30 is divided by ConvertToSI(distance, 1.0) = 1000, which gives 0.03 back.
            CreateAndAddTextBoxRow(this, lview.Id, nf, "Ambient Temperature Gradient (" + su.deltaT + "/" + su.distance + ")", UnitsConverter.ConvertFromSI(su.deltaT, profile.AmbientTemperatureGradient) / UnitsConverter.ConvertFromSI(su.distance, 1.0),
               (arg1, arg2, arg3) =>
               {
                   if (IsValidDouble(arg3.Text))
                   {
                       profile.AmbientTemperatureGradient = UnitsConverter.ConvertToSI(su.deltaT, double.Parse(arg3.Text)) / UnitsConverter.ConvertToSI(su.distance, 1.0);
                   }
               });

            CreateAndAddLabelBoxRow(this, lview.Id, "Defined Heat Exchange Parameters");

            CreateAndAddTextBoxRow(this, lview.Id, nf, "Heat Exchanged (" + su.heatflow + ")", UnitsConverter.ConvertFromSI(su.heatflow, profile.Calor_trocado),
                (arg1, arg2, arg3) =>
                {
                    if (IsValidDouble(arg3.Text))
                    {
                        profile.Calor_trocado = UnitsConverter.ConvertToSI(su.heatflow, double.Parse(arg3.Text));
                    }
                });

            CreateAndAddLabelBoxRow(this, lview.Id, "Calculated HTC Parameters");

            // This row edits Temp_amb_estimar, and the gradient row below edits
            // AmbientTemperatureGradient_EstimateHTC. These are separate from the values set under
            // Defined HTC Parameters, so the two groups can hold different ambient data.
            CreateAndAddTextBoxRow(this, lview.Id, nf, "Ambient Temperature (" + su.temperature + ")", UnitsConverter.ConvertFromSI(su.temperature, profile.Temp_amb_estimar),
                (arg1, arg2, arg3) =>
                {
                    if (IsValidDouble(arg3.Text))
                    {
                        profile.Temp_amb_estimar = UnitsConverter.ConvertToSI(su.temperature, double.Parse(arg3.Text));
                    }
                });

            CreateAndAddTextBoxRow(this, lview.Id, nf, "Ambient Temperature Gradient (" + su.deltaT + "/" + su.distance + ")", UnitsConverter.ConvertFromSI(su.deltaT, profile.AmbientTemperatureGradient_EstimateHTC) / UnitsConverter.ConvertFromSI(su.distance, 1.0),
               (arg1, arg2, arg3) =>
               {
                   if (IsValidDouble(arg3.Text))
                   {
                       profile.AmbientTemperatureGradient_EstimateHTC = UnitsConverter.ConvertToSI(su.deltaT, double.Parse(arg3.Text)) / UnitsConverter.ConvertToSI(su.distance, 1.0);
                   }
               });

            // Each check box writes its state into the matching flag as soon as it changes.
            CreateAndAddCheckBoxRow(this, lview.Id, "Include Pipe Walls", profile.Incluir_paredes,
               (arg1, arg2, arg3) =>
               {
                   profile.Incluir_paredes = arg2.IsChecked;
               });

            CreateAndAddCheckBoxRow(this, lview.Id, "Include Internal HTC", profile.Incluir_cti,
               (arg1, arg2, arg3) =>
               {
                   profile.Incluir_cti = arg2.IsChecked;
               });

            CreateAndAddCheckBoxRow(this, lview.Id, "Include Insulation", profile.Incluir_isolamento,
               (arg1, arg2, arg3) =>
               {
                   profile.Incluir_isolamento = arg2.IsChecked;
               });

            // profile.Material also serves as the initial selection, so it must be a valid index
            // into pipeeditor_isolmaterial.
            CreateAndAddSpinnerRow(this, lview.Id, "Insulation Material", this.Resources.GetStringArray(Resource.Array.pipeeditor_isolmaterial), profile.Material,
                (arg1, arg2, arg3) =>
                {
                    // The position is stored as the material index. For positions 0 to 6, a preset
                    // conductivity overwrites Condtermica, and other positions keep the current
                    // value. The conductivity box below is filled only once, when the form is
                    // built, so whichever of the spinner or that box changes last sets
                    // Condtermica.
                    profile.Material = arg2.Position;
                    switch (arg2.Position)
                    {
                        case 0:
                            profile.Condtermica = 0.7;
                            break;
                        case 1:
                            profile.Condtermica = 1;
                            break;
                        case 2:
                            profile.Condtermica = 0.018;
                            break;
                        case 3:
                            profile.Condtermica = 0.04;
                            break;
                        case 4:
                            profile.Condtermica = 0.035;
                            break;
                        case 5:
                            profile.Condtermica = 0.036;
                            break;
                        case 6:
                            profile.Condtermica = 0.08;
                            break;
                    }
                });

            CreateAndAddTextBoxRow(this, lview.Id, nf, "Insulation Thickness (" + su.thickness + ")", UnitsConverter.ConvertFromSI(su.thickness, profile.Espessura),
                   (arg1, arg2, arg3) =>
                   {
                       if (IsValidDouble(arg3.Text))
                       {
                           profile.Espessura = UnitsConverter.ConvertToSI(su.thickness, double.Parse(arg3.Text));
                       }
                   });

            CreateAndAddTextBoxRow(this, lview.Id, nf, "User-Def. Thermal Cond. (" + su.thermalConductivity + ")", UnitsConverter.ConvertFromSI(su.thermalConductivity, profile.Condtermica),
                  (arg1, arg2, arg3) =>
                  {
                      if (IsValidDouble(arg3.Text))
                      {
                          profile.Condtermica = UnitsConverter.ConvertToSI(su.thermalConductivity, double.Parse(arg3.Text));
                      }
                  });

            CreateAndAddCheckBoxRow(this, lview.Id, "Include External HTC", profile.Incluir_cte,
               (arg1, arg2, arg3) =>
               {
                   profile.Incluir_cte = arg2.IsChecked;
               });

            // profile.Meio is used directly as the initial selection and is stored back as the raw
            // position, so it must index into pipeeditor_extenv.
            CreateAndAddSpinnerRow(this, lview.Id, "External Environment", this.Resources.GetStringArray(Resource.Array.pipeeditor_extenv), profile.Meio,
                (arg1, arg2, arg3) =>
                {
                    profile.Meio = arg2.Position;
                });

            // The value is shown and stored as typed, with no unit-system conversion. It therefore
            // stays in the fixed units named in the label, whichever unit system is selected.
            CreateAndAddTextBoxRow(this, lview.Id, nf, "Velocity/Deepness (m/s | m)", profile.Velocidade,
                  (arg1, arg2, arg3) =>
                  {
                      if (IsValidDouble(arg3.Text))
                      {
                          profile.Velocidade = double.Parse(arg3.Text);
                      }
                  });

        }

    }
}
