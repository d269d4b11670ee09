/*
 * Builds an Android editor panel for one material stream of a flowsheet and writes the user's
 * edits straight back into that stream object. Initialization inflates a dialog layout, then adds
 * rows through the Shared helpers for name, property package, flash algorithm, state
 * specification, flow specification and per-compound composition. Each property row's callback
 * assigns to the stream as soon as valid text is entered, converting from the flowsheet's selected
 * unit system to SI. Composition boxes are read only when the Normalize or Save button is pressed,
 * and the composition basis spinner decides whether they hold mole fractions, mass fractions,
 * molar flows or mass flows. When the stream's first inlet is fed by a non-recycle object, the
 * specification rows are skipped, a notice is shown and the linearLayout2 section is hidden.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Util;
using Android.Views;
using Android.Widget;
using Android.Text;

using PortableDTL.DTL.SimulationObjects.Streams;
using Android.Graphics;
using LanleFen.Code;
using PortableInterfaces;
using PortableDTL;
using PortableSharedClasses;

namespace LanleFen
{
    /// <summary>
    /// Extends LinearLayout so the editor can be placed directly in a view hierarchy; all content
    /// is added as children of this view in Initialize.
    /// </summary>
    public class InputPropertiesMaterialStreamView: LinearLayout
    {
        /// <summary>
        /// The stream being edited. Property and flow callbacks write to it immediately, while
        /// composition is written only by Save. It is set only by the ISimulationObject
        /// constructor, before Initialize runs.
        /// </summary>
        public MaterialStream MatStream;

        /// <summary>
        /// The framework constructors leave MatStream null, so Initialize returns at once and the
        /// view stays empty.
        /// </summary>
        public InputPropertiesMaterialStreamView(Android.Content.Context context) : base(context)
        {
            this.Initialize();
        }

        public InputPropertiesMaterialStreamView(Android.Content.Context context, IAttributeSet attrs) : base(context, attrs)
        {
            this.Initialize();
        }

        public InputPropertiesMaterialStreamView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
        {
            this.Initialize();
        }

        /// <summary>
        /// Casts the selected object to MaterialStream before Initialize, which depends on it; any
        /// other ISimulationObject type fails the cast with an InvalidCastException.
        /// </summary>
        public InputPropertiesMaterialStreamView(Context context, ISimulationObject selectedobject) : base(context)
        {
            MatStream = (MaterialStream)selectedobject;

            this.Initialize();
        }

        private void Initialize()
        {
            // Guard for the framework constructors: without a stream there is nothing to bind, and
            // every later step dereferences MatStream.
            if (MatStream == null) return;

            this.FocusableInTouchMode = true;
    
            // The inflated dialog layout supplies layoutEditor, layoutComposition and the buttons
            // and spinner looked up later, so it must be added before any FindViewById call.
            this.AddView(View.Inflate(this.Context, Resource.Layout.inputdialog, null));

            // Font size in sp comes from the private "prefs.txt" preferences under key fontsize2,
            // defaulting to "14"; the stored string must parse as a float, or float.Parse throws.
            float fontsize = float.Parse(this.Context.GetSharedPreferences("prefs.txt", Android.Content.FileCreationMode.Private).GetString("fontsize2", "14"));

            var txtDisplayMode = this.FindViewById<TextView>(Resource.Id.textView4);
            // Both header texts use the preference font size and white text; the stream name
            // header is also bold.
            txtDisplayMode.SetTextSize(Android.Util.ComplexUnitType.Sp, fontsize);
            txtDisplayMode.SetTextColor(Color.White);

            var txtStreamName = this.FindViewById<TextView>(Resource.Id.textView2);
            txtStreamName.SetTextSize(Android.Util.ComplexUnitType.Sp, fontsize);
            txtStreamName.SetTextColor(Color.White);
            txtStreamName.SetTypeface(null, Android.Graphics.TypefaceStyle.Bold);

            var lblStreamName = this.FindViewById<TextView>(Resource.Id.lblStreamName);
            // Appends the stream's tag to whatever text the label already has, separated by ": ".
            lblStreamName.Text += ": " + MatStream.GraphicObject.Tag;

            // The unit system and the two number formats are captured by the callbacks below: nf
            // formats the property and flow boxes, nff the composition boxes.
            var su = MatStream.GetFlowsheet().FlowsheetOptions.SelectedUnitSystem;
            var nf = MatStream.GetFlowsheet().FlowsheetOptions.NumberFormat;
            var nff = MatStream.GetFlowsheet().FlowsheetOptions.FractionNumberFormat;

            Shared.CreateAndAddLabelBoxRow(this, Resource.Id.layoutEditor, "STREAM ID");

            // Renaming writes the box text straight to the graphic object's Tag; no uniqueness
            // check is done here.
            Shared.CreateAndAddStringEditorRow(this, Resource.Id.layoutEditor, "Name", MatStream.GraphicObject.Tag, (arg1, arg2, arg3) => { MatStream.GraphicObject.Tag = arg3.Text; });

            Shared.CreateAndAddLabelBoxRow(this, Resource.Id.layoutEditor, "PROPERTY PACKAGE");

            // Tags of all flowsheet property packages, in PropertyPackages.Values order; this list
            // is both the spinner's content and the map from a selected position back to a tag.
            var proppacks = MatStream.GetFlowsheet().PropertyPackages.Values.Select(x => x.Tag).ToList();
            // With no packages the user only gets a toast and no package row is added; the rest of
            // the editor is still built.
            if (proppacks.Count == 0)
            {
                Toast.MakeText(this.Context, "Error: please add at least one Property Package before continuing.", ToastLength.Long).Show();
            }
            else
            {
                var proppack = MatStream.PreferredPropertyPackage.Tag;
                // IndexOf gives the initial selection, and a preferred package whose tag is absent
                // from the list yields -1. On selection the first package whose tag equals the
                // chosen one is assigned, so if two packages share a tag the earlier one in
                // PropertyPackages.Values wins.
                Shared.CreateAndAddSpinnerRow(this, Resource.Id.layoutEditor, "Property Package", proppacks, proppacks.IndexOf(proppack),
                                                  (arg1, arg2, arg3) => { MatStream.PreferredPropertyPackage = MatStream.GetFlowsheet().PropertyPackages.Values.Where(x => x.Tag == proppacks[arg3.SelectedItemPosition]).FirstOrDefault(); });
            }

            // Maps the stored algorithm string to a spinner position; a string not listed in the
            // switch shows as position 0.
            int flashidx = 0;

            switch (MatStream._fa)
            {
                case "Default":
                // An empty string is shown the same as "Default".
                case "":
                    flashidx = 0;
                    break;
                case "VLE":
                    flashidx = 1;
                    break;
                case "VLLE":
                    flashidx = 2;
                    break;
                case "LLE":
                    flashidx = 3;
                    break;
                // SVLE, VSLE and VLSE all share position 4, and choosing position 4 always stores
                // "SVLE".
                case "SVLE":
                case "VSLE":
                case "VLSE":
                    flashidx = 4;
                    break;
                case "SVLLE":
                    flashidx = 5;
                    break;
            }

            // Positions must stay in step with the flashalgorithms string array and with the
            // mapping above. The callback stores one canonical string per position; a position
            // above 5 leaves the stored value unchanged.
            Shared.CreateAndAddSpinnerRow(this, Resource.Id.layoutEditor, "Flash Algorithm", Resources.GetStringArray(Resource.Array.flashalgorithms), flashidx,
                                              (arg1, arg2, arg3) => {
                switch (arg3.SelectedItemPosition)
                {
                    case 0:
                        MatStream.PreferredFlashAlgorithm = "Default";
                        break;
                    case 1:
                        MatStream.PreferredFlashAlgorithm = "VLE";
                        break;
                    case 2:
                        MatStream.PreferredFlashAlgorithm = "VLLE";
                        break;
                    case 3:
                        MatStream.PreferredFlashAlgorithm = "LLE";
                        break;
                    case 4:
                        MatStream.PreferredFlashAlgorithm = "SVLE";
                        break;
                    case 5:
                        MatStream.PreferredFlashAlgorithm = "SVLLE";
                        break;
                }
            });

            Shared.CreateAndAddLabelBoxRow(this, Resource.Id.layoutEditor, "STATE SPECIFICATION");

            // Short alias captured by the many callbacks below; value is only scratch output for
            // the TryParse checks in the button handlers.
            var ms = MatStream;
            double value;

            // Only streams whose graphic object reports the MaterialStream type get the
            // specification and composition editors.
            if (ms.GraphicObject.ObjectType == PortableInterfaces.Enums.GraphicObjects.ObjectType.MaterialStream)
            {
                // SpecType-to-position mapping; an unlisted spec value shows as position 0. The
                // same order must be kept in the flashspecs string array and in the inverse switch
                // inside the spinner callback.
                int flashspecidx = 0;

                switch (ms.SpecType)
                {
                    case PortableInterfaces.Enums.StreamSpec.Pressure_and_Temperature:
                        flashspecidx = 0;
                        break;
                    case PortableInterfaces.Enums.StreamSpec.Pressure_and_Enthalpy:
                        flashspecidx = 1;
                        break;
                    case PortableInterfaces.Enums.StreamSpec.Pressure_and_Entropy:
                        flashspecidx = 2;
                        break;
                    case PortableInterfaces.Enums.StreamSpec.Temperature_and_VaporFraction:
                        flashspecidx = 3;
                        break;
                    case PortableInterfaces.Enums.StreamSpec.Pressure_and_VaporFraction:
                        flashspecidx = 4;
                        break;
                }

                // When the first inlet connector is attached to anything other than a recycle, the
                // state is not editable here: a notice row is added and linearLayout2 is hidden.
                // Unattached and recycle-fed streams get the full editor.
                if (ms.GraphicObject.InputConnectors[0].IsAttached && ms.GraphicObject.InputConnectors[0].AttachedConnector.AttachedFrom.ObjectType != PortableInterfaces.Enums.GraphicObjects.ObjectType.OT_Recycle)
                {
                    Shared.CreateAndAddDescriptionRow(this, Resource.Id.layoutEditor, "This Material Stream is connected to another object through its inlet port and cannot be edited.");
                    this.FindViewById<LinearLayout>(Resource.Id.linearLayout2).Visibility = ViewStates.Gone;
                }
                else
                {
                    Shared.CreateAndAddSpinnerRow(this, Resource.Id.layoutEditor, "Flash Specification", Resources.GetStringArray(Resource.Array.flashspecs), flashspecidx,
                                                  (arg1, arg2, arg3) =>
                                                  {
                                                      switch (arg3.SelectedItemPosition)
                                                      {
                                                          case 0:
                                                              ms.SpecType = PortableInterfaces.Enums.StreamSpec.Pressure_and_Temperature;
                                                              break;
                                                          case 1:
                                                              ms.SpecType = PortableInterfaces.Enums.StreamSpec.Pressure_and_Enthalpy;
                                                              break;
                                                          case 2:
                                                              ms.SpecType = PortableInterfaces.Enums.StreamSpec.Pressure_and_Entropy;
                                                              break;
                                                          case 3:
                                                              ms.SpecType = PortableInterfaces.Enums.StreamSpec.Temperature_and_VaporFraction;
                                                              break;
                                                          case 4:
                                                              ms.SpecType = PortableInterfaces.Enums.StreamSpec.Pressure_and_VaporFraction;
                                                              break;
                                                      }
                                                  });

                    // Each description row shows the stream's own help text for the property,
                    // looked up by the same label string used for the editor row above it.
                    Shared.CreateAndAddDescriptionRow(this, Resource.Id.layoutEditor, ms.GetPropertyDescription("Flash Specification"));

                    // Each property box shows the stored SI value converted to the display unit,
                    // with an unset value shown as 0. Its callback accepts any valid double
                    // expression, turns the third argument white and stores the value converted
                    // back to SI; invalid text turns it red and leaves the stream unchanged.
                    // Pressure, enthalpy and entropy repeat this pattern.
                    Shared.CreateAndAddTextBoxRow(this, Resource.Id.layoutEditor, nf, "Temperature (" + su.temperature + ")",
                                                      SystemsOfUnits.UnitsConverter.ConvertFromSI(su.temperature, ms.Phases[0].Properties.temperature.GetValueOrDefault()),
                                                      (arg1, arg2, arg3) => {
                                                          if (arg2.Text.ToString().IsValidDoubleExpression())
                                                          {
                                                              arg3.SetTextColor(Color.White);
                                                              ms.Phases[0].Properties.temperature = SystemsOfUnits.UnitsConverter.ConvertToSI(su.temperature, arg2.Text.ToString().ParseExpressionToDouble());
                                                          }
                                                          else
                                                          {
                                                              arg3.SetTextColor(Color.Red);
                                                          }
                                                      });
                    Shared.CreateAndAddDescriptionRow(this, Resource.Id.layoutEditor, ms.GetPropertyDescription("Temperature"));
                    Shared.CreateAndAddTextBoxRow(this, Resource.Id.layoutEditor, nf, "Pressure (" + su.pressure + ")",
                                                      SystemsOfUnits.UnitsConverter.ConvertFromSI(su.pressure, ms.Phases[0].Properties.pressure.GetValueOrDefault()),
                                                      (arg1, arg2, arg3) => {
                                                          if (arg2.Text.ToString().IsValidDoubleExpression())
                                                          {
                                                              arg3.SetTextColor(Color.White);
                                                              ms.Phases[0].Properties.pressure = SystemsOfUnits.UnitsConverter.ConvertToSI(su.pressure, arg2.Text.ToString().ParseExpressionToDouble());
                                                          }
                                                          else
                                                          {
                                                              arg3.SetTextColor(Color.Red);
                                                          }
                                                      });
                    Shared.CreateAndAddDescriptionRow(this, Resource.Id.layoutEditor, ms.GetPropertyDescription("Pressure"));
                    Shared.CreateAndAddTextBoxRow(this, Resource.Id.layoutEditor, nf, "Specific Enthalpy (" + su.enthalpy + ")",
                                                      SystemsOfUnits.UnitsConverter.ConvertFromSI(su.enthalpy, ms.Phases[0].Properties.enthalpy.GetValueOrDefault()),
                                                      (arg1, arg2, arg3) => {
                                                          if (arg2.Text.ToString().IsValidDoubleExpression())
                                                          {
                                                              arg3.SetTextColor(Color.White);
                                                              ms.Phases[0].Properties.enthalpy = SystemsOfUnits.UnitsConverter.ConvertToSI(su.enthalpy, arg2.Text.ToString().ParseExpressionToDouble());
                                                          }
                                                          else
                                                          {
                                                              arg3.SetTextColor(Color.Red);
                                                          }
                                                      });
                    Shared.CreateAndAddDescriptionRow(this, Resource.Id.layoutEditor, ms.GetPropertyDescription("Specific Enthalpy"));
                    Shared.CreateAndAddTextBoxRow(this, Resource.Id.layoutEditor, nf, "Specific Entropy (" + su.entropy + ")",
                                                      SystemsOfUnits.UnitsConverter.ConvertFromSI(su.entropy, ms.Phases[0].Properties.entropy.GetValueOrDefault()),
                                                      (arg1, arg2, arg3) => {
                                                          if (arg2.Text.ToString().IsValidDoubleExpression())
                                                          {
                                                              arg3.SetTextColor(Color.White);
                                                              ms.Phases[0].Properties.entropy = SystemsOfUnits.UnitsConverter.ConvertToSI(su.entropy, arg2.Text.ToString().ParseExpressionToDouble());
                                                          }
                                                          else
                                                          {
                                                              arg3.SetTextColor(Color.Red);
                                                          }
                                                      });
                    Shared.CreateAndAddDescriptionRow(this, Resource.Id.layoutEditor, ms.GetPropertyDescription("Specific Entropy"));
                    // Unlike the rows above, this value is dimensionless, so it is read from and
                    // written to Phases[2] with no unit conversion.
                    Shared.CreateAndAddTextBoxRow(this, Resource.Id.layoutEditor, nf, "Vapor Phase Mole Fraction (spec)",
                                                      ms.Phases[2].Properties.molarfraction.GetValueOrDefault(),
                                                      (arg1, arg2, arg3) => {
                                                          if (arg2.Text.ToString().IsValidDoubleExpression())
                                                          {
                                                              arg3.SetTextColor(Color.White);
                                                              ms.Phases[2].Properties.molarfraction = arg2.Text.ToString().ParseExpressionToDouble();
                                                          }
                                                          else
                                                          {
                                                              arg3.SetTextColor(Color.Red);
                                                          }
                                                      });
                    Shared.CreateAndAddDescriptionRow(this, Resource.Id.layoutEditor, ms.GetPropertyDescription("Vapor Phase Mole Fraction (spec)"));

                    Shared.CreateAndAddLabelBoxRow(this, Resource.Id.layoutEditor, "FLOW SPECIFICATION");

                    // The returned box is kept so that Save with the mass-flow basis can display
                    // the recomputed total mass flow.
                    EditText txtW = Shared.CreateAndAddTextBoxRow(this, Resource.Id.layoutEditor, nf, "Mass Flow (" + su.massflow + ")",
                                                      SystemsOfUnits.UnitsConverter.ConvertFromSI(su.massflow, ms.Phases[0].Properties.massflow.GetValueOrDefault()),
                                                      (arg1, arg2, arg3) => {
                                                          if (arg2.Text.ToString().IsValidDoubleExpression())
                                                          {
                                                              // Setting one flow clears the other two, so the
                                                              // stream holds only the most recently entered flow
                                                              // as its flow specification; the molar and
                                                              // volumetric rows follow the same rule.
                                                              arg3.SetTextColor(Color.White);
                                                              ms.Phases[0].Properties.volumetric_flow = null;
                                                              ms.Phases[0].Properties.molarflow = null;
                                                              ms.Phases[0].Properties.massflow = SystemsOfUnits.UnitsConverter.ConvertToSI(su.massflow, arg2.Text.ToString().ParseExpressionToDouble());
                                                          }
                                                          else
                                                          {
                                                              arg3.SetTextColor(Color.Red);
                                                          }
                                                      });
                    Shared.CreateAndAddDescriptionRow(this, Resource.Id.layoutEditor, ms.GetPropertyDescription("Mass Flow"));
                    // Kept for the molar-flow basis on Save, which refreshes it with the summed
                    // molar flow.
                    EditText txtQ = Shared.CreateAndAddTextBoxRow(this, Resource.Id.layoutEditor, nf, "Molar Flow (" + su.molarflow + ")",
                                                      SystemsOfUnits.UnitsConverter.ConvertFromSI(su.molarflow, ms.Phases[0].Properties.molarflow.GetValueOrDefault()),
                                                      (arg1, arg2, arg3) => {
                                                          if (arg2.Text.ToString().IsValidDoubleExpression())
                                                          {
                                                              arg3.SetTextColor(Color.White);
                                                              ms.Phases[0].Properties.massflow = null;
                                                              ms.Phases[0].Properties.volumetric_flow = null;
                                                              ms.Phases[0].Properties.molarflow = SystemsOfUnits.UnitsConverter.ConvertToSI(su.molarflow, arg2.Text.ToString().ParseExpressionToDouble());
                                                          }
                                                          else
                                                          {
                                                              arg3.SetTextColor(Color.Red);
                                                          }
                                                      });

                    Shared.CreateAndAddDescriptionRow(this, Resource.Id.layoutEditor, ms.GetPropertyDescription("Molar Flow"));
                    Shared.CreateAndAddTextBoxRow(this, Resource.Id.layoutEditor, nf, "Volumetric Flow (" + su.volumetricFlow + ")",
                                                      SystemsOfUnits.UnitsConverter.ConvertFromSI(su.volumetricFlow, ms.Phases[0].Properties.volumetric_flow.GetValueOrDefault()),
                                                      (arg1, arg2, arg3) => {
                                                          if (arg2.Text.ToString().IsValidDoubleExpression())
                                                          {
                                                              arg3.SetTextColor(Color.White);
                                                              ms.Phases[0].Properties.massflow = null;
                                                              ms.Phases[0].Properties.molarflow = null;
                                                              ms.Phases[0].Properties.volumetric_flow = SystemsOfUnits.UnitsConverter.ConvertToSI(su.volumetricFlow, arg2.Text.ToString().ParseExpressionToDouble());
                                                          }
                                                          else
                                                          {
                                                              arg3.SetTextColor(Color.Red);
                                                          }
                                                      });
                    Shared.CreateAndAddDescriptionRow(this, Resource.Id.layoutEditor, ms.GetPropertyDescription("Volumetric Flow"));

                    // Composition basis selector: by the switches in ItemSelected and Save,
                    // position 0 means mole fractions, 1 mass fractions, 2 molar flows and 3 mass
                    // flows. Its entries come from the compositionbasis_array resource, whose
                    // order must match.
                    var spinner1 = this.FindViewById<Spinner>(Resource.Id.spinner3);
                    var adapter1 = ArrayAdapter.CreateFromResource(this.Context, Resource.Array.compositionbasis_array,
                            Android.Resource.Layout.SimpleSpinnerItem);
                    adapter1.SetDropDownViewResource(Android.Resource.Layout.SimpleSpinnerDropDownItem);
                    spinner1.Adapter = adapter1;

                    // One box per compound in Phases[0], tagged with the compound key so the
                    // handlers can look the compound up again. The row callback does nothing; box
                    // text is read only by Normalize and Save.
                    List<EditText> tblist = new List<EditText>();

                    foreach (var comp in ms.Phases[0].Compounds)
                    {
                        // Boxes start with mole fractions, which matches spinner position 0.
                        var tb = Shared.CreateAndAddTextBoxRow(this, Resource.Id.layoutComposition, nf, comp.Key, comp.Value.MoleFraction.GetValueOrDefault(), (arg1, arg2, arg3) => { });
                        tb.Tag = comp.Key;
                        tblist.Add(tb);
                    }

                    // Rewrites every box whenever the basis changes, so unsaved typing is replaced
                    // by the stored composition on the new basis. Flow bases multiply each
                    // fraction by the display-unit total: a mole fraction of 0.25 with a molar
                    // flow shown as 40 gives 10.
                    spinner1.ItemSelected += (sender, e) =>
                    {
                        // Flows are read when the basis is selected, so the boxes reflect the
                        // stream's current stored flows, in display units as Save reads them.
                        double displayq, displayw;
                        displayw = SystemsOfUnits.UnitsConverter.ConvertFromSI(su.massflow, ms.Phases[0].Properties.massflow.GetValueOrDefault());
                        displayq = SystemsOfUnits.UnitsConverter.ConvertFromSI(su.molarflow, ms.Phases[0].Properties.molarflow.GetValueOrDefault());

                        int idx = spinner1.SelectedItemPosition;

                        switch (idx)
                        {
                            case 0:
                                foreach (var tb in tblist)
                                {
                                    // Fraction bases show the stored value directly, formatted
                                    // with nff.
                                    tb.Text = ms.Phases[0].Compounds[(string)tb.Tag].MoleFraction.GetValueOrDefault().ToString(nff);
                                }
                                break;
                            case 1:
                                foreach (var tb in tblist)
                                {
                                    tb.Text = ms.Phases[0].Compounds[(string)tb.Tag].MassFraction.GetValueOrDefault().ToString(nff);
                                }
                                break;
                            case 2:
                                foreach (var tb in tblist)
                                {
                                    tb.Text = (ms.Phases[0].Compounds[(string)tb.Tag].MoleFraction.GetValueOrDefault() * displayq).ToString(nff);
                                }
                                break;
                            case 3:
                                foreach (var tb in tblist)
                                {
                                    tb.Text = (ms.Phases[0].Compounds[(string)tb.Tag].MassFraction.GetValueOrDefault() * displayw).ToString(nff);
                                }
                                break;
                        }

                    };

                    // Shared by the Normalize and Save handlers through closure capture; each
                    // handler resets it before summing.
                    double total = 0.0;

                    var btnNormalize = this.FindViewById<Button>(Resource.Id.btnNormalize);

                    // Two passes: the first sums every box that parses and marks the others red
                    // with a toast, the second divides each parseable box by that sum. Boxes 1 and
                    // 3 give a total of 4 and become 0.25 and 0.75; boxes that failed to parse
                    // keep their text and add nothing to the total.
                    btnNormalize.Click += (sender, e) =>
                    {
                        total = 0.0;
                        foreach (var tb in tblist)
                        {
                            if (Double.TryParse(tb.Text, out value))
                            {
                                tb.SetTextColor(Color.White);
                                try { total += Double.Parse(tb.Text); }
                                catch (Exception ex)
                                {
                                    tb.SetTextColor(Color.Red);
                                    Toast.MakeText(this.Context, "Error parsing '" + tb.Text + "' for " + tb.Tag + ", not a valid number. Please input a valid number and try again.", ToastLength.Short).Show();
                                }
                            }
                            else
                            {
                                tb.SetTextColor(Color.Red);
                                Toast.MakeText(this.Context, "Error parsing '" + tb.Text + "' for " + tb.Tag + ", not a valid number. Please input a valid number and try again.", ToastLength.Short).Show();
                            }
                        }
                        foreach (var tb in tblist)
                        {
                            if (Double.TryParse(tb.Text.ToString(), out value))
                            {
                                try { tb.Text = (Double.Parse(tb.Text) / total).ToString(nff); }
                                catch (Exception ex)
                                {
                                    tb.SetTextColor(Color.Red);
                                    Toast.MakeText(this.Context, "Error parsing '" + tb.Text + "' for " + tb.Tag + ", not a valid number. Please input a valid number and try again.", ToastLength.Short).Show();
                                }
                            }
                        }
                    };

                    // Clears every composition box to 0 in the fraction format; the stream itself
                    // is unchanged until Save.
                    this.FindViewById<Button>(Resource.Id.btnResetAll).Click += (sender, e) =>
                    {
                        foreach (var tb in tblist)
                        {
                            tb.Text = 0.0f.ToString(nff);
                        }
                    };

                    // Interprets the boxes according to the selected basis and writes the
                    // compositions into Phases[0]. For the flow bases it also writes both stream
                    // flows. Fraction bases normalize the boxes first, while flow bases divide by
                    // their own sum, so entered flows need not add up to anything in particular.
                    this.FindViewById<Button>(Resource.Id.btnSaveClose).Click += (sender, e) =>
                    {
                        // mw, ms_ and mtotal are reused with a different meaning in each case, as
                        // the sums below show.
                        double mw = 0.0, ms_ = 0.0, mtotal = 0;
                        total = 0.0;
                        int idx = spinner1.SelectedItemPosition;

                        switch (idx)
                        {
                            case 0:
                                // Normalizing first makes the stored mole fractions sum to 1
                                // before the mass fractions are derived from them.
                                btnNormalize.CallOnClick();
                                foreach (var tb in tblist)
                                {
                                    if (Double.TryParse(tb.Text.ToString(), out value))
                                    {
                                        try { MatStream.Phases[0].Compounds[(string)tb.Tag].MoleFraction = Double.Parse(tb.Text); }
                                        catch (Exception ex)
                                        {
                                            tb.SetTextColor(Color.Red);
                                            Toast.MakeText(this.Context, "Error parsing '" + tb.Text + "' for " + tb.Tag + ", not a valid number. Please input a valid number and try again.", ToastLength.Short).Show();
                                        }
                                    }
                                    else
                                    {
                                        // A box that does not parse leaves its compound's previous
                                        // mole fraction in place, and that value still enters the
                                        // mass-fraction conversion below.
                                        Toast.MakeText(this.Context, "Error parsing '" + tb.Text + "' for " + tb.Tag + ", not a valid number. Please input a valid number and try again.", ToastLength.Short).Show();
                                    }
                                }
                                // Mass fractions are x·MW divided by the mixture molar weight. For
                                // mole fractions 0.5 and 0.5 with molar weights 18 and 44, mtotal
                                // is 9 + 22 = 31 and the mass fractions are 9/31 ≈ 0.290 and 22/31
                                // ≈ 0.710.
                                foreach (ICompound subs in MatStream.Phases[0].Compounds.Values)
                                {
                                    mtotal += subs.MoleFraction.GetValueOrDefault() * subs.ConstantProperties.Molar_Weight;
                                }
                                foreach (ICompound subs in MatStream.Phases[0].Compounds.Values)
                                {
                                    subs.MassFraction = subs.MoleFraction.GetValueOrDefault() * subs.ConstantProperties.Molar_Weight / mtotal;
                                }
                                break;
                            case 1:
                                // Normalizing first makes the stored mass fractions sum to 1
                                // before the mole fractions are derived from them.
                                btnNormalize.CallOnClick();
                                foreach (var tb in tblist)
                                {
                                    if (Double.TryParse(tb.Text.ToString(), out value))
                                    {
                                        try { MatStream.Phases[0].Compounds[(string)tb.Tag].MassFraction = Double.Parse(tb.Text.ToString()); }
                                        catch (Exception ex)
                                        {
                                            tb.SetTextColor(Color.Red);
                                            Toast.MakeText(this.Context, "Error parsing '" + tb.Text + "' for " + tb.Tag + ", not a valid number. Please input a valid number and try again.", ToastLength.Short).Show();
                                        }
                                    }
                                    else
                                    {
                                        Toast.MakeText(this.Context, "Error parsing '" + tb.Text + "' for " + tb.Tag + ", not a valid number. Please input a valid number and try again.", ToastLength.Short).Show();
                                    }
                                }
                                // The inverse conversion sums w/MW and gives each compound its
                                // share. Mass fractions 0.5 and 0.5 with molar weights 18 and 44
                                // give 0.02778 + 0.01136 = 0.03914, so the mole fractions are
                                // about 0.710 and 0.290.
                                foreach (ICompound sub in MatStream.Phases[0].Compounds.Values)
                                {
                                    ms_ += sub.MassFraction.GetValueOrDefault() / sub.ConstantProperties.Molar_Weight;
                                }
                                foreach (ICompound sub in MatStream.Phases[0].Compounds.Values)
                                {
                                    sub.MoleFraction = sub.MassFraction.GetValueOrDefault() / sub.ConstantProperties.Molar_Weight / ms_;
                                }
                                break;
                            case 2:
                                // Here the boxes hold per-compound molar flows in display units,
                                // and their sum is the total molar flow.
                                total = 0;
                                foreach (var tb in tblist)
                                {
                                    if (Double.TryParse(tb.Text.ToString(), out value))
                                    {
                                        try { total += Double.Parse(tb.Text.ToString()); }
                                        catch (Exception ex)
                                        {
                                            tb.SetTextColor(Color.Red);
                                            Toast.MakeText(this.Context, "Error parsing '" + tb.Text + "' for " + tb.Tag + ", not a valid number. Please input a valid number and try again.", ToastLength.Short).Show();
                                        }
                                    }
                                    else
                                    {
                                        Toast.MakeText(this.Context, "Error parsing '" + tb.Text + "' for " + tb.Tag + ", not a valid number. Please input a valid number and try again.", ToastLength.Short).Show();
                                    }
                                }
                                // The display-unit total is converted to SI once. The fractions
                                // below divide by the unconverted total, and the unit scale
                                // cancels in those ratios.
                                mw = SystemsOfUnits.UnitsConverter.ConvertToSI(su.molarflow, total);
                                foreach (var tb in tblist)
                                {
                                    // Each mole fraction is the box's share of the total; for
                                    // example, boxes 2 and 2 give 0.5 and 0.5.
                                    try { MatStream.Phases[0].Compounds[(string)tb.Tag].MoleFraction = Double.Parse(tb.Text.ToString()) / total; }
                                    catch (Exception ex)
                                    {
                                        tb.SetTextColor(Color.Red);
                                        Toast.MakeText(this.Context, "Error parsing '" + tb.Text + "' for " + tb.Tag + ", not a valid number. Please input a valid number and try again.", ToastLength.Short).Show();
                                    }
                                }
                                // Mass fractions are then derived from the mole fractions exactly
                                // as in the mole-fraction case.
                                foreach (ICompound subs in MatStream.Phases[0].Compounds.Values)
                                {
                                    mtotal += subs.MoleFraction.GetValueOrDefault() * subs.ConstantProperties.Molar_Weight;
                                }
                                ms_ = 0;
                                foreach (ICompound subs in MatStream.Phases[0].Compounds.Values)
                                {
                                    subs.MassFraction = subs.MoleFraction.GetValueOrDefault() * subs.ConstantProperties.Molar_Weight / mtotal;
                                    // Mass flow accumulates x·MW/1000 times the SI molar flow.
                                    // With an SI molar flow of 4 and the 0.5/0.5 mixture of molar
                                    // weights 18 and 44, this gives 0.036 + 0.088 = 0.124.
                                    ms_ += subs.MoleFraction.GetValueOrDefault() * subs.ConstantProperties.Molar_Weight / 1000 * mw;
                                }
                                // Both totals are stored so the molar and mass flows agree, and
                                // the molar flow box is refreshed with the new total, converted
                                // back to display units and formatted with nf.
                                MatStream.Phases[0].Properties.molarflow = mw;
                                MatStream.Phases[0].Properties.massflow = ms_;
                                txtQ.Text = SystemsOfUnits.UnitsConverter.ConvertFromSI(su.molarflow, mw).ToString(nf);
                                break;
                            case 3:
                                // Here the boxes hold per-compound mass flows in display units,
                                // and their sum is the total mass flow.
                                total = 0;
                                foreach (EditText tb in tblist)
                                {
                                    if (Double.TryParse(tb.Text.ToString(), out value))
                                    {
                                        try { total += Double.Parse(tb.Text.ToString()); }
                                        catch (Exception ex)
                                        {
                                            tb.SetTextColor(Color.Red);
                                            Toast.MakeText(this.Context, "Error parsing '" + tb.Text + "' for " + tb.Tag + ", not a valid number. Please input a valid number and try again.", ToastLength.Short).Show();
                                        }
                                    }
                                    else
                                    {
                                        Toast.MakeText(this.Context, "Error parsing '" + tb.Text + "' for " + tb.Tag + ", not a valid number. Please input a valid number and try again.", ToastLength.Short).Show();
                                    }
                                }
                                // The summed mass flow is converted to SI for storage, and each
                                // mass fraction is the box's share of the display-unit sum.
                                ms_ = SystemsOfUnits.UnitsConverter.ConvertToSI(su.massflow, total);
                                foreach (var tb in tblist)
                                {
                                    try { MatStream.Phases[0].Compounds[(string)tb.Tag].MassFraction = Double.Parse(tb.Text.ToString()) / total; }
                                    catch (Exception ex)
                                    {
                                        tb.SetTextColor(Color.Red);
                                        Toast.MakeText(this.Context, "Error parsing '" + tb.Text + "' for " + tb.Tag + ", not a valid number. Please input a valid number and try again.", ToastLength.Short).Show();
                                    }
                                }
                                // In this case mtotal is the sum of w/MW, which turns the mass
                                // fractions into mole fractions as in the mass-fraction case.
                                foreach (ICompound subs in MatStream.Phases[0].Compounds.Values)
                                {
                                    mtotal += subs.MassFraction.GetValueOrDefault() / subs.ConstantProperties.Molar_Weight;
                                }
                                mw = 0;
                                foreach (ICompound subs in MatStream.Phases[0].Compounds.Values)
                                {
                                    subs.MoleFraction = subs.MassFraction.GetValueOrDefault() / subs.ConstantProperties.Molar_Weight / mtotal;
                                    // Molar flow accumulates w·ms_/MW·1000. With an SI mass flow
                                    // of 1 and mass fractions 0.5 and 0.5 for molar weights 18 and
                                    // 44, this gives about 27.78 + 11.36 = 39.14.
                                    mw += subs.MassFraction.GetValueOrDefault() * ms_ / subs.ConstantProperties.Molar_Weight * 1000;
                                }
                                // Both totals are stored, and the mass flow box is refreshed with
                                // the SI total converted back to display units.
                                MatStream.Phases[0].Properties.molarflow = mw;
                                MatStream.Phases[0].Properties.massflow = ms_;
                                txtW.Text = SystemsOfUnits.UnitsConverter.ConvertFromSI(su.massflow, ms_).ToString(nf);
                                break;
                        }

                    };
                }

            }
        }
    }
}
