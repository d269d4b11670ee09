/*
 * Builds an Android property editor for one flowsheet simulation object. The constructor that
 * receives the object stores it, then Initialize inflates the opv layout and appends rows to its
 * opv_editor_panel container through the Shared row helpers. Every object first gets rows for its
 * tag, property package and flash algorithm. A switch on the graphic object type then adds rows
 * for that unit operation, or adds a dedicated editor view for columns and the adjust block. Each
 * row is seeded from the object's current value, converted from SI into the flowsheet's selected
 * units, and its callback writes edits straight back to the object, converted to SI again, with no
 * separate save step.
 */
using System;
using System.Linq;
using System.Text;
using System.Collections.Generic;
using Android.App;
using Android.Content;
using Android.OS;
using Android.Util;
using Android.Views;
using Android.Widget;
using Android.Graphics;
using Android.Text;

using Java.IO;

using LanleFen.Code;

using PortableInterfaces;
using PortableSharedClasses.SystemsOfUnits;

using PortableDTL;
using PortableDTL.DTL.SimulationObjects.Streams;
using PortableDTL.DTL.SimulationObjects.UnitOperations;
using PortableDTL.Reactors;
using PortableDTL.UnitOperations;
using PortableDTL.UnitOperations.Auxiliary;

namespace LanleFen
{
    /// <summary>
    /// A vertical host for the editor rows. Its only state is SimObject; every row callback closes
    /// over that object, or a cast copy of the same reference, and changes it the moment the user
    /// edits, so closing the view discards nothing.
    /// </summary>
    public class InputPropertiesView : LinearLayout
    {

        /// <summary>
        /// The object being edited. Only the constructor that takes it assigns it before Initialize
        /// runs. With the other three constructors it is still null at that point, so Initialize
        /// returns at once and the view stays empty until something else fills it.
        /// </summary>
        public ISimulationObject SimObject = null;

        /// <summary>
        /// Standard Android view constructors, used when the view is inflated from XML or created
        /// from a bare context. Each calls Initialize, which builds nothing here because SimObject
        /// has not been set.
        /// </summary>
        public InputPropertiesView(Context context)
            : base(context)
        {
            this.Initialize();
        }

        public InputPropertiesView(Context context, IAttributeSet attrs)
            : base(context, attrs)
        {
            this.Initialize();
        }

        public InputPropertiesView(Context context, IAttributeSet attrs, int defStyle)
            : base(context, attrs, defStyle)
        {
            this.Initialize();
        }

        /// <summary>
        /// The constructor that builds the editor. It stores the object before calling Initialize,
        /// and that order matters: Initialize reads SimObject on its first line and returns
        /// immediately if it is null.
        /// </summary>
        public InputPropertiesView(Context context, ISimulationObject selectedobject)
            : base(context)
        {
            SimObject = selectedobject;
            this.Initialize();
        }

        /// <summary>
        /// Builds the whole editor in one pass, in order: inflate the layout, fill the title, add
        /// the general rows, then add the type-specific rows. A reactor case that finds no reaction
        /// sets returns from here early. Every row added before that point stays, including the
        /// OBJECT PROPERTIES label, but none of that reactor's own rows are added.
        /// </summary>
        private void Initialize()
        {
            if (SimObject == null) return;
            // Makes the layout itself focusable while the user is in touch mode, so it can take
            // focus alongside the text boxes it contains.
            FocusableInTouchMode = true;
            // The layout must be inflated and attached before any FindViewById call or row helper
            // runs, because opv_editor_tag and opv_editor_panel are looked up inside this inflated
            // tree. Every Shared call below passes this view and the panel id so that the helper
            // can find the container.
            AddView(Inflate(Context, Resource.Layout.opv, null));

            var txttitle = FindViewById<TextView>(Resource.Id.opv_editor_tag);
            // Keeps the layout's own label text and appends a colon, a space and the tag; for a
            // tag of MIX-1 the title ends in ": MIX-1". It is set once here and is not refreshed
            // when the Name row below changes the tag.
            txttitle.Text = txttitle.Text + ": " + SimObject.GraphicObject.Tag;

            // The unit system and number formats are read once, when the editor is built. Every
            // seed value below is formatted with nf, and each callback captures this same su
            // object to convert typed text back to SI with the unit names it holds.
            var su = SimObject.GetFlowsheet().FlowsheetOptions.SelectedUnitSystem;
            var nf = SimObject.GetFlowsheet().FlowsheetOptions.NumberFormat;
            var nff = SimObject.GetFlowsheet().FlowsheetOptions.FractionNumberFormat;

            //general properties: tag, pp, flash algorithm

            Shared.CreateAndAddLabelBoxRow(this, Resource.Id.opv_editor_panel, "OBJECT ID");

            // Writes the box text to the tag on every callback with no validation, so clearing the
            // box leaves the object with an empty tag.
            Shared.CreateAndAddStringEditorRow(this, Resource.Id.opv_editor_panel, "Name", SimObject.GraphicObject.Tag,
                (sen, e2, box) =>
                {
                    SimObject.GraphicObject.Tag = box.Text;
                });

            Shared.CreateAndAddLabelBoxRow(this, Resource.Id.opv_editor_panel, "PROPERTY PACKAGE");

            // Collects the package tags in the enumeration order of the flowsheet's package
            // collection. The same list supplies the spinner items and the lookup table in the
            // callback, so positions line up between the two by construction.
            var proppacks = SimObject.GetFlowsheet().PropertyPackages.Values.Select(x => x.Tag).ToList();

            // With no packages only a long toast is shown and no spinner row is added. The rest of
            // the editor is still built, including the flash algorithm row and the object rows.
            if (proppacks.Count == 0)
            {
                Toast.MakeText(Context, "Error: please add at least one Property Package before continuing.", ToastLength.Long).Show();
            }
            else
            {
                // The current package's tag gives the start position. IndexOf returns -1 when that
                // tag is not in the list; how the spinner treats -1 is up to the Shared helper.
                var currentTag = SimObject.PreferredPropertyPackage.Tag;
                Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Property Package", proppacks, proppacks.IndexOf(currentTag),
                    (sen, e2, spinner) =>
                    {
                        // Maps the chosen position back to a tag and picks the first package whose
                        // Tag equals it. If two packages share a tag, the first in enumeration
                        // order is always chosen, so the second can never be selected from here.
                        SimObject.PreferredPropertyPackage = SimObject.GetFlowsheet()
                        .PropertyPackages.Values.Where(x => x.Tag == proppacks[spinner.SelectedItemPosition]).FirstOrDefault();
                    });
            }

            // Reads the raw _fa field through the base class instead of the
            // PreferredFlashAlgorithm property, and maps it to a spinner position. A stored value
            // that matches no case below keeps position 0, the Default entry.
            var flashAlgorithmPosition = 0;
            switch (((PortableDTL.SimulationObjects_BaseClass)SimObject)._fa)
            {
                // An empty string and Default both show as position 0. Picking position 0 later
                // writes "Default", so an empty value is only replaced once the user makes a
                // selection.
                case "Default":
                case "":
                    flashAlgorithmPosition = 0;
                    break;
                case "VLE":
                    flashAlgorithmPosition = 1;
                    break;
                case "VLLE":
                    flashAlgorithmPosition = 2;
                    break;
                case "LLE":
                    flashAlgorithmPosition = 3;
                    break;
                // Three spellings share position 4. Example: a stored VLSE shows at position 4. If
                // the user then selects position 4, the callback writes SVLE, so the spelling is
                // normalised only when a selection is made, not when the editor merely opens.
                case "SVLE":
                case "VSLE":
                case "VLSE":
                    flashAlgorithmPosition = 4;
                    break;
                case "SVLLE":
                    flashAlgorithmPosition = 5;
                    break;
            }

            // The spinner labels come from the fapanel_fa string array. The order of that array
            // must match positions 0 to 5 in both this switch and the one above it. Reordering the
            // resource without both switches would store a different algorithm than the one the
            // user picked.
            Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Flash Algorithm", Resources.GetStringArray(Resource.Array.fapanel_fa),
                flashAlgorithmPosition, (sen, e2, spinner) =>
                {
                    // Writes through PreferredFlashAlgorithm rather than _fa. A position outside 0
                    // to 5 matches no case and leaves the setting unchanged.
                    switch (spinner.SelectedItemPosition)
                    {
                        case 0:
                            SimObject.PreferredFlashAlgorithm = "Default";
                            break;
                        case 1:
                            SimObject.PreferredFlashAlgorithm = "VLE";
                            break;
                        case 2:
                            SimObject.PreferredFlashAlgorithm = "VLLE";
                            break;
                        case 3:
                            SimObject.PreferredFlashAlgorithm = "LLE";
                            break;
                        case 4:
                            SimObject.PreferredFlashAlgorithm = "SVLE";
                            break;
                        case 5:
                            SimObject.PreferredFlashAlgorithm = "SVLLE";
                            break;
                    }
                });

            // Everything after this label depends on the object type. The general rows above are
            // already in place for every object that reaches this point.
            Shared.CreateAndAddLabelBoxRow(this, Resource.Id.opv_editor_panel, "OBJECT PROPERTIES");

            // Only types with a case below get their own rows. Streams, nodes, recycles,
            // decorative shapes and any type not listed fall through with just the general rows.
            // Each case casts SimObject to its concrete class, so a mismatch between ObjectType
            // and the runtime class makes the cast throw while the editor is being built.
            switch (SimObject.GraphicObject.ObjectType)
            {

                case PortableInterfaces.Enums.GraphicObjects.ObjectType.SolidsSeparator:

                    {
                        // The solids separator takes two efficiencies. Both are stored exactly as
                        // typed, with no unit conversion applied.
                        var obj = (SolidsSeparator)SimObject;
                        // This is the usual text-box pattern for the rest of the method. The seed
                        // is shown with format nf, and each edit's event text is tested as a
                        // numeric expression. Valid text turns the box white and is stored;
                        // invalid text turns it red and leaves the object's previous value
                        // untouched. While the text is red, the object keeps whatever value was
                        // last valid.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Solids Separation Efficiency", obj.SeparationEfficiency, (sen, e2, box) =>
                        {
                            
                            if (e2.Text.ToString().IsValidDoubleExpression())
                            {
                                box.SetTextColor(Color.White);
                                obj.SeparationEfficiency = e2.Text.ToString().ParseExpressionToDouble();                                
                            }
                            else
                            {
                                box.SetTextColor(Color.Red);
                            }
                        });

                        // Descriptions come from the object itself, looked up by property name.
                        // The key passed here has to be one that GetPropertyDescription
                        // recognises, and it is not always identical to the row label above it.
                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Solids Separation Efficiency"));

                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Liquids Separation Efficiency", obj.LiquidSeparationEfficiency, (sen, e2, box) =>
                        {

                            if (e2.Text.ToString().IsValidDoubleExpression())
                            {
                                box.SetTextColor(Color.White);
                                obj.LiquidSeparationEfficiency = e2.Text.ToString().ParseExpressionToDouble();
                            }
                            else
                            {
                                box.SetTextColor(Color.Red);
                            }
                        });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Liquids Separation Efficiency"));

                    }

                    break;

                case PortableInterfaces.Enums.GraphicObjects.ObjectType.EnergyStream:

                    {
                        // An energy stream has a single editable value, its heat flow.
                        var obj = (EnergyStream)SimObject;

                        // EnergyFlow is nullable, so GetValueOrDefault shows 0 when it has no
                        // value. The value is kept in SI and shown in the selected heat-flow unit.
                        // The callback converts typed text back to SI, so the object never holds
                        // display units, and a valid edit always gives EnergyFlow a value.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Heat Flow (" + su.heatflow + ")", UnitsConverter.ConvertFromSI(su.heatflow, obj.EnergyFlow.GetValueOrDefault()),
                        (sen, e2, box) =>
                        {
                            
                            if (e2.Text.ToString().IsValidDoubleExpression())
                            {
                                box.SetTextColor(Color.White);
                                obj.EnergyFlow = UnitsConverter.ConvertToSI(su.heatflow, e2.Text.ToString().ParseExpressionToDouble());
                            }
                            else
                            {
                                box.SetTextColor(Color.Red);
                            }
                        });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Heat Flow"));

                    }

                    break;

                // Inlet and outlet nodes get no rows of their own.
                case PortableInterfaces.Enums.GraphicObjects.ObjectType.NodeIn:
                case PortableInterfaces.Enums.GraphicObjects.ObjectType.NodeOut:
                    break;

                case PortableInterfaces.Enums.GraphicObjects.ObjectType.ExpanderCompressor:

                    {
                        // The compressor/expander editor. Its text boxes follow a quieter pattern
                        // than most other cases, described at the pressure change row.
                        var obj = (AdiabaticExpanderCompressor)SimObject;

                        // Maps CalcMode to positions in the ac_cm array: OutletPressure 0, DeltaP
                        // 1, DeltaT 2, PowerGenerated 3. The inverse switch in the callback must
                        // keep the same pairs, and a mode not listed shows at position 0.
                        var calcModePosition = 0;
                        switch (obj.CalcMode)
                        {
                            case AdiabaticExpanderCompressor.CalculationMode.OutletPressure:
                                calcModePosition = 0;
                                break;
                            case AdiabaticExpanderCompressor.CalculationMode.DeltaP:
                                calcModePosition = 1;
                                break;
                            case AdiabaticExpanderCompressor.CalculationMode.DeltaT:
                                calcModePosition = 2;
                                break;
                            case AdiabaticExpanderCompressor.CalculationMode.PowerGenerated:
                                calcModePosition = 3;
                                break;
                        }

                        Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Calculation Mode", Resources.GetStringArray(Resource.Array.ac_cm),
                            calcModePosition, (sen, e2, spinner) =>
                            {
                                // Positions outside 0 to 3 leave CalcMode unchanged. The mode
                                // alone is stored; none of the value rows below are hidden or
                                // recalculated here.
                                switch (spinner.SelectedItemPosition)
                                {
                                    case 0:
                                        obj.CalcMode = AdiabaticExpanderCompressor.CalculationMode.OutletPressure;
                                        break;
                                    case 1:
                                        obj.CalcMode = AdiabaticExpanderCompressor.CalculationMode.DeltaP;
                                        break;
                                    case 2:
                                        obj.CalcMode = AdiabaticExpanderCompressor.CalculationMode.DeltaT;
                                        break;
                                    case 3:
                                        obj.CalcMode = AdiabaticExpanderCompressor.CalculationMode.PowerGenerated;
                                        break;
                                }
                            });


                        // This case adds its descriptions with CreateAndAddDescriptionRow2 rather
                        // than CreateAndAddDescriptionRow, which most other cases use.
                        Shared.CreateAndAddDescriptionRow2(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Calculation Mode"));

                        // Adiabatic shows at 0 and Polytropic at 1; any other path value keeps 0.
                        var processPathPosition = 0;
                        switch (obj.ProcessPath)
                        {
                            case AdiabaticExpanderCompressor.ProcessPathType.Adiabatic:
                                processPathPosition = 0;
                                break;
                            case AdiabaticExpanderCompressor.ProcessPathType.Polytropic:
                                processPathPosition = 1;
                                break;
                        }

                        // The path spinner builds its labels inline, so positions 0 and 1 are
                        // fixed by this two-item array rather than by a resource.
                        Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Thermodynamic Path", new string[] { "Adiabatic", "Polytropic" },
                            processPathPosition, (sen, e2, spinner) =>
                            {
                                switch (spinner.SelectedItemPosition)
                                {
                                    case 0:
                                        obj.ProcessPath = AdiabaticExpanderCompressor.ProcessPathType.Adiabatic;
                                        break;
                                    case 1:
                                        obj.ProcessPath = AdiabaticExpanderCompressor.ProcessPathType.Polytropic;
                                        break;
                                }
                            });

                        Shared.CreateAndAddDescriptionRow2(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Thermodynamic Path"));


                        // The compressor text boxes read box.Text instead of the event text, and
                        // they give no colour feedback. Invalid text is silently ignored and the
                        // previous value stays in the object. The pressure change is converted
                        // with the deltaP unit, not the absolute pressure unit.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Pressure Change (+)/(-) (" + su.deltaP + ")", UnitsConverter.ConvertFromSI(su.deltaP, obj.DeltaP),
                        (sen, e2, box) =>
                        {
                            if (box.Text.IsValidDoubleExpression())
                            {
                                obj.DeltaP = UnitsConverter.ConvertToSI(su.deltaP, box.Text.ParseExpressionToDouble());
                            }
                        });

                        Shared.CreateAndAddDescriptionRow2(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Pressure Change (+)/(-)"));

                        // Outlet pressure is an absolute value, so it is converted with the
                        // pressure unit; DeltaP above used the pressure-difference unit.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Outlet Pressure (" + su.pressure + ")", UnitsConverter.ConvertFromSI(su.pressure, obj.OutletPressure),
                        (sen, e2, box) =>
                        {
                            if (box.Text.IsValidDoubleExpression())
                            {
                                obj.OutletPressure = UnitsConverter.ConvertToSI(su.pressure, box.Text.ParseExpressionToDouble());
                            }
                        });

                        Shared.CreateAndAddDescriptionRow2(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Outlet Pressure"));

                        // Power is stored in DeltaQ and converted with the heat-flow unit, the
                        // same unit used for energy streams.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Power (" + su.heatflow + ")", UnitsConverter.ConvertFromSI(su.heatflow, obj.DeltaQ),
                        (sen, e2, box) =>
                        {
                            if (box.Text.IsValidDoubleExpression())
                            {
                                obj.DeltaQ = UnitsConverter.ConvertToSI(su.heatflow, box.Text.ParseExpressionToDouble());
                            }
                        });

                        Shared.CreateAndAddDescriptionRow2(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Power Required/Generated"));

                        // Both efficiencies are percentages stored as typed; 75 means seventy-five
                        // percent, not 0.75.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Adiabatic Efficiency (%)", obj.AdiabaticEfficiency,
                        (sen, e2, box) =>
                        {
                            if (box.Text.IsValidDoubleExpression())
                            {
                                obj.AdiabaticEfficiency = box.Text.ParseExpressionToDouble();
                            }
                        });

                        Shared.CreateAndAddDescriptionRow2(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Adiabatic Efficiency (%)"));

                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Polytropic Efficiency (%)", obj.PolytropicEfficiency,
                        (sen, e2, box) =>
                        {
                            if (box.Text.IsValidDoubleExpression())
                            {
                                obj.PolytropicEfficiency = box.Text.ParseExpressionToDouble();
                            }
                        });

                        Shared.CreateAndAddDescriptionRow2(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Polytropic Efficiency (%)"));


                        // Heads are converted with the distance unit in both directions.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Adiabatic Head (" + su.distance + ")", UnitsConverter.ConvertFromSI(su.distance, obj.AdiabaticHead),
                        (sen, e2, box) =>
                        {
                            if (box.Text.IsValidDoubleExpression())
                            {
                                obj.AdiabaticHead = UnitsConverter.ConvertToSI(su.distance, box.Text.ParseExpressionToDouble());
                            }
                        });

                        // The description is fetched through obj here, which is the same instance
                        // as SimObject cast to its class, so the lookup gives the same result.
                        Shared.CreateAndAddDescriptionRow2(this, Resource.Id.opv_editor_panel, obj.GetPropertyDescription("Adiabatic Head"));


                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Polytropic Head (" + su.distance + ")", UnitsConverter.ConvertFromSI(su.distance, obj.PolytropicHead),
                        (sen, e2, box) =>
                        {
                            if (box.Text.IsValidDoubleExpression())
                            {
                                obj.PolytropicHead = UnitsConverter.ConvertToSI(su.distance, box.Text.ParseExpressionToDouble());
                            }
                        });

                        Shared.CreateAndAddDescriptionRow2(this, Resource.Id.opv_editor_panel, obj.GetPropertyDescription("Polytropic Head"));
                    }

                    break;

                // The cooler and the heater share one editor because both cast to HeaterCooler.
                // Their rows and mode list are identical.
                case PortableInterfaces.Enums.GraphicObjects.ObjectType.OT_Cooler:
                case PortableInterfaces.Enums.GraphicObjects.ObjectType.OT_Heater:

                    {
                        var obj = (HeaterCooler)SimObject;

                        // Maps the three modes to heatercooler_cm positions: OutletTemperature 0,
                        // DeltaP 1, HeatAdded 2.
                        var calcModePosition = 0;
                        switch (obj.CalcMode)
                        {
                            case HeaterCooler.CalculationMode.OutletTemperature:
                                calcModePosition = 0;
                                break;
                            case HeaterCooler.CalculationMode.DeltaP:
                                calcModePosition = 1;
                                break;
                            case HeaterCooler.CalculationMode.HeatAdded:
                                calcModePosition = 2;
                                break;
                        }

                        Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Calculation Mode", Resources.GetStringArray(Resource.Array.heatercooler_cm), calcModePosition,
                            (sen, e2, spinner) =>
                            {
                                // The reverse mapping of the switch above. The two must stay
                                // paired, or reopening the editor would show a different mode from
                                // the one stored.
                                switch (spinner.SelectedItemPosition)
                                {
                                    case 0:
                                        obj.CalcMode = HeaterCooler.CalculationMode.OutletTemperature;
                                        break;
                                    case 1:
                                        obj.CalcMode = HeaterCooler.CalculationMode.DeltaP;
                                        break;
                                    case 2:
                                        obj.CalcMode = HeaterCooler.CalculationMode.HeatAdded;
                                        break;
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Calculation Mode"));

                        // The pressure drop is stored in DeltaP in SI, converted with the
                        // difference unit rather than the absolute pressure unit.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Pressure Drop (" + su.deltaP + ")", UnitsConverter.ConvertFromSI(su.deltaP, obj.DeltaP),
                            (sen, e2, box) =>
                            {
                                
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.DeltaP = UnitsConverter.ConvertToSI(su.deltaP, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Pressure Drop"));

                        // The outlet temperature is an absolute temperature and uses the
                        // temperature unit, not deltaT.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Outlet Temperature (" + su.temperature + ")", UnitsConverter.ConvertFromSI(su.temperature, obj.OutletTemperature),
                            (sen, e2, box) =>
                            {
                                
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.OutletTemperature = UnitsConverter.ConvertToSI(su.temperature, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Outlet Temperature"));

                        // The label says positive adds heat and negative removes it. The typed
                        // value goes through the same heat-flow conversion as any other, and it is
                        // stored in DeltaQ.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Heat Added(+)/Removed(-) (" + su.heatflow + ")", UnitsConverter.ConvertFromSI(su.heatflow, obj.DeltaQ),
                            (sen, e2, box) =>
                            {
                                
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.DeltaQ = UnitsConverter.ConvertToSI(su.heatflow, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Heat Added(+)/Removed(-)"));

                        // Eficiencia holds the percent as typed, with no conversion.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Efficiency (%)", obj.Eficiencia,
                            (sen, e2, box) =>
                            {

                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.Eficiencia = e2.Text.ToString().ParseExpressionToDouble();
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Efficiency (%)"));


                        // The outlet vapour fraction is dimensionless and stored as typed; no
                        // range check is made here.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Outlet Vapor Fraction", obj.OutletVaporFraction,
                            (sen, e2, box) =>
                            {

                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.OutletVaporFraction = e2.Text.ToString().ParseExpressionToDouble();
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Outlet Vapor Fraction"));

                    }

                    break;

                case PortableInterfaces.Enums.GraphicObjects.ObjectType.OT_Pump:

                    {
                        // The pump editor, with four calculation modes and four values.
                        var obj = (Pump)SimObject;

                        // The pump modes follow the pump_cm order: Power 0, Delta_P 1, Efficiency
                        // 2, OutletPressure 3.
                        var calcModePosition = 0;
                        switch (obj.CalcMode)
                        {
                            case Pump.CalculationMode.Power:
                                calcModePosition = 0;
                                break;
                            case Pump.CalculationMode.Delta_P:
                                calcModePosition = 1;
                                break;
                            case Pump.CalculationMode.Efficiency:
                                calcModePosition = 2;
                                break;
                            case Pump.CalculationMode.OutletPressure:
                                calcModePosition = 3;
                                break;
                        }

                        Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Calculation Mode", Resources.GetStringArray(Resource.Array.pump_cm), calcModePosition,
                            (sen, e2, spinner) =>
                            {
                                // The inverse of the mapping above; a position outside 0 to 3
                                // leaves CalcMode as it was.
                                switch (spinner.SelectedItemPosition)
                                {
                                    case 0:
                                        obj.CalcMode = Pump.CalculationMode.Power;
                                        break;
                                    case 1:
                                        obj.CalcMode = Pump.CalculationMode.Delta_P;
                                        break;
                                    case 2:
                                        obj.CalcMode = Pump.CalculationMode.Efficiency;
                                        break;
                                    case 3:
                                        obj.CalcMode = Pump.CalculationMode.OutletPressure;
                                        break;
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Calculation Mode"));

                        // The pressure increase is stored in DeltaP and converted with the deltaP
                        // unit.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Pressure Increase (" + su.deltaP + ")", UnitsConverter.ConvertFromSI(su.deltaP, obj.DeltaP),
                            (sen, e2, box) =>
                            {
                              
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.DeltaP = UnitsConverter.ConvertToSI(su.deltaP, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Pressure Increase"));

                        // The pump keeps its outlet pressure in Pout, not in an OutletPressure
                        // property like the valve and the compressor.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Outlet Pressure (" + su.pressure + ")", UnitsConverter.ConvertFromSI(su.pressure, obj.Pout),
                            (sen, e2, box) =>
                            {
                               
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.Pout = UnitsConverter.ConvertToSI(su.pressure, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Outlet Pressure"));

                        // The pump efficiency is a percentage kept in Eficiencia, as typed.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Efficiency (%)", obj.Eficiencia,
                            (sen, e2, box) =>
                            {
                                
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.Eficiencia = e2.Text.ToString().ParseExpressionToDouble();
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Efficiency (%)"));

                        // Pump power goes to DeltaQ and is converted with the heat-flow unit.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Power (" + su.heatflow + ")", UnitsConverter.ConvertFromSI(su.heatflow, obj.DeltaQ),
                            (sen, e2, box) =>
                            {
                                
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.DeltaQ = UnitsConverter.ConvertToSI(su.heatflow, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Power"));

                    }

                    break;

                // These types get only the general rows.
                case PortableInterfaces.Enums.GraphicObjects.ObjectType.OT_Expander:
                case PortableInterfaces.Enums.GraphicObjects.ObjectType.OT_Recycle:
                case PortableInterfaces.Enums.GraphicObjects.ObjectType.OT_Reciclo:
                case PortableInterfaces.Enums.GraphicObjects.ObjectType.MaterialStream:
                    break;

                case PortableInterfaces.Enums.GraphicObjects.ObjectType.OT_Mixer:

                    {
                        // The mixer has a single setting, how its outlet pressure is derived from
                        // its inlets.
                        var obj = (Mixer)SimObject;

                        // The three pressure behaviours map to mixer_pressure_behavior positions:
                        // Minimum 0, Average 1, Maximum 2. An unmatched value shows at 0.
                        var pressureCalculationPosition = 0;
                        switch (obj.PressureCalculation)
                        {
                            case Mixer.PressureBehavior.Minimum:
                                pressureCalculationPosition = 0;
                                break;
                            case Mixer.PressureBehavior.Average:
                                pressureCalculationPosition = 1;
                                break;
                            case Mixer.PressureBehavior.Maximum:
                                pressureCalculationPosition = 2;
                                break;
                        }

                        Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Pressure Calculation Mode", Resources.GetStringArray(Resource.Array.mixer_pressure_behavior), pressureCalculationPosition,
                            (sen, e2, spinner) =>
                            {
                                switch (spinner.SelectedItemPosition)
                                {
                                    case 0:
                                        obj.PressureCalculation = Mixer.PressureBehavior.Minimum;
                                        break;
                                    case 1:
                                        obj.PressureCalculation = Mixer.PressureBehavior.Average;
                                        break;
                                    case 2:
                                        obj.PressureCalculation = Mixer.PressureBehavior.Maximum;
                                        break;
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Pressure Calculation Mode"));

                    }

                    break;

                case PortableInterfaces.Enums.GraphicObjects.ObjectType.OT_Valve:

                   {
                        // The valve editor: a mode, two pressure values, Kv, the opening
                        // relationship and the opening itself.
                        var obj = (Valve)SimObject;

                        // Positions follow the valve_cm array, not the order these cases are
                        // written in: OUTLET_PRESSURE is 0, DELTA_P is 1, Cv 2, Cg 3,
                        // OpeningPercent 4.
                        var calcModePosition = 0;
                        switch (obj.CalcMode)
                        {
                            case Valve.CalculationMode.DELTA_P:
                                calcModePosition = 1;
                                break;
                            case Valve.CalculationMode.OUTLET_PRESSURE:
                                calcModePosition = 0;
                                break;
                            case Valve.CalculationMode.Cv:
                                calcModePosition = 2;
                                break;
                            case Valve.CalculationMode.Cg:
                                calcModePosition = 3;
                                break;
                            case Valve.CalculationMode.OpeningPercent:
                                calcModePosition = 4;
                                break;
                        }

                        Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Calculation Mode", Resources.GetStringArray(Resource.Array.valve_cm), calcModePosition,
                            (sen, e2, spinner) =>
                            {
                                // The callback uses the same five pairs in position order; a
                                // position outside 0 to 4 leaves the mode unchanged.
                                switch (spinner.SelectedItemPosition)
                                {
                                    case 0:
                                        obj.CalcMode = Valve.CalculationMode.OUTLET_PRESSURE;
                                        break;
                                    case 1:
                                        obj.CalcMode = Valve.CalculationMode.DELTA_P;
                                        break;
                                    case 2:
                                        obj.CalcMode = Valve.CalculationMode.Cv;
                                        break;
                                    case 3:
                                        obj.CalcMode = Valve.CalculationMode.Cg;
                                        break;
                                    case 4:
                                        obj.CalcMode = Valve.CalculationMode.OpeningPercent;
                                        break;
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Calculation Mode"));


                        // The outlet pressure is converted with the pressure unit and the pressure
                        // drop below with deltaP. Both are always editable, whatever mode is
                        // selected.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Outlet Pressure (" + su.pressure + ")", UnitsConverter.ConvertFromSI(su.pressure, obj.OutletPressure),
                            (sen, e2, box) =>
                            {
                              
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.OutletPressure = UnitsConverter.ConvertToSI(su.pressure, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Outlet Pressure"));

                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Pressure Drop (" + su.deltaP + ")", UnitsConverter.ConvertFromSI(su.deltaP, obj.DeltaP),
                            (sen, e2, box) =>
                            {
                                
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.DeltaP = UnitsConverter.ConvertToSI(su.deltaP, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Pressure Drop"));

                        // Kv, the expression row and Opening have no description rows. Kv and
                        // Opening read box.Text and ignore invalid input without changing the text
                        // colour. Kv is stored as typed, with no unit conversion.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Kv(max)", obj.Kv,
                            (sen, e2, box) =>
                            {
                                if (box.Text.IsValidDoubleExpression())
                                {
                                    obj.Kv = box.Text.ParseExpressionToDouble();
                                }
                            });

                        // The flag takes the box's state after the change, read from box.Checked.
                        Shared.CreateAndAddCheckBoxRow(this, Resource.Id.opv_editor_panel, "Use Opening (%) versus Kv/Kvmax (%) relationship", obj.EnableOpeningKvRelationship,
                            (sen, e2, box) =>
                            {
                                obj.EnableOpeningKvRelationship = box.Checked;
                            });

                        // The Kv/Kvmax expression is stored as raw text with no parsing or
                        // validation here, so any text, including an empty one, is accepted.
                        Shared.CreateAndAddStringEditorRow(this, Resource.Id.opv_editor_panel, "Kv/Kvmax (%) = f(OP(%))", obj.PercentOpeningVersusPercentKvExpression,
                            (sen, e2, box) =>
                            {
                                obj.PercentOpeningVersusPercentKvExpression = box.Text;
                            });

                        // The opening is a percentage stored as typed.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Opening (%)", obj.OpeningPct,
                            (sen, e2, box) =>
                            {
                                if (box.Text.IsValidDoubleExpression())
                                {
                                    obj.OpeningPct = box.Text.ParseExpressionToDouble();
                                }
                            });

                    }
                    break;

                case PortableInterfaces.Enums.GraphicObjects.ObjectType.ShortcutColumn:

                    {
                        // The shortcut column editor: two key compounds, two key fractions, the
                        // reflux ratio, two pressures and the condenser type.
                        var obj = (ShortcutColumn)SimObject;

                        // Compound names with a blank entry inserted at the front. The list is one
                        // longer than the compound set, and the names sit at positions 1 onward. A
                        // key stored as an empty string finds position 0; a key not in the list
                        // gives IndexOf -1.
                        var comps = SimObject.GetFlowsheet().SelectedCompounds.Values.Select(x => x.Name).ToList();
                        comps.Insert(0, "");

                        Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Light Key Compound", comps, comps.IndexOf(obj.m_lightkey),
                            (sen, e2, spinner) =>
                            {
                                // Takes the position from the event arguments rather than from the
                                // spinner. Picking the blank entry stores an empty key, and both
                                // key spinners index the same comps list.
                                obj.m_lightkey = comps[e2.Position];
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Light Key Compound"));

                        Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Heavy Key Compound", comps, comps.IndexOf(obj.m_heavykey),
                            (sen, e2, spinner) =>
                            {
                                // The heavy key is set the same way as the light key; nothing here
                                // stops the two keys from naming the same compound.
                                obj.m_heavykey = comps[e2.Position];
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Heavy Key Compound"));

                        // The key mole fractions and the reflux ratio are dimensionless and stored
                        // as typed.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "LK Mole Fraction in Bottoms", obj.m_lightkeymolarfrac,
                            (sen, e2, box) =>
                            {

                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.m_lightkeymolarfrac = e2.Text.ToString().ParseExpressionToDouble();
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("LK Mole Fraction in Bottoms"));

                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "HK Mole Fraction in Distillate", obj.m_heavykeymolarfrac,
                            (sen, e2, box) =>
                            {

                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.m_heavykeymolarfrac = e2.Text.ToString().ParseExpressionToDouble();
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("HK Mole Fraction in Bottoms"));

                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Reflux Ratio", obj.m_refluxratio,
                            (sen, e2, box) =>
                            {

                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.m_refluxratio = e2.Text.ToString().ParseExpressionToDouble();
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Reflux Ratio"));

                        // The condenser and reboiler pressures use the pressure unit and are
                        // stored in SI in m_condenserpressure and m_boilerpressure.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Condenser Pressure (" + su.pressure + ")", UnitsConverter.ConvertFromSI(su.pressure, obj.m_condenserpressure),
                            (sen, e2, box) =>
                            {

                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.m_condenserpressure = UnitsConverter.ConvertToSI(su.pressure, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Condenser Pressure"));

                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Reboiler Pressure (" + su.pressure + ")", UnitsConverter.ConvertFromSI(su.pressure, obj.m_boilerpressure),
                            (sen, e2, box) =>
                            {

                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.m_boilerpressure = UnitsConverter.ConvertToSI(su.pressure, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Reboiler Pressure"));

                        // The condenser type maps to cond_type: TotalCond 0, PartialCond 1.
                        var ct = 0;
                        switch (obj.condtype)
                        {
                            case ShortcutColumn.CondenserType.TotalCond:
                                ct = 0;
                                break;
                            case ShortcutColumn.CondenserType.PartialCond:
                                ct = 1;
                                break;
                        }

                        Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Condenser Type", Resources.GetStringArray(Resource.Array.cond_type), ct,
                            (sen, e2, spinner) =>
                            {
                                switch (spinner.SelectedItemPosition)
                                {
                                    case 0:
                                        obj.condtype = ShortcutColumn.CondenserType.TotalCond;
                                        break;
                                    case 1:
                                        obj.condtype = ShortcutColumn.CondenserType.PartialCond;
                                        break;
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Condenser Type"));

                    }

                    break;

                case PortableInterfaces.Enums.GraphicObjects.ObjectType.RCT_Conversion:

                    {
                        // The conversion reactor: reaction set, operation mode, outlet temperature
                        // and pressure drop.
                        var obj = (Reactor_Conversion)SimObject;

                        // With no reaction sets the user gets a message and Initialize returns. No
                        // further rows are added for this reactor, while the general rows above
                        // remain. Because the switch is the last statement, nothing else is
                        // skipped.
                        if (SimObject.GetFlowsheet().ReactionSets.Count == 0)
                        {
                            SimObject.GetFlowsheet().ShowMessage("Please add at least one Reaction Set to continue using the Reactor.", PortableInterfaces.IFlowsheet.MessageType.GeneralError);
                            return;
                        }

                        // The spinner items are set names, taken in the enumeration order of the
                        // Values collection.
                        var rsets = SimObject.GetFlowsheet().ReactionSets.Values.Select(x => x.Name).ToList();

                        // Opening the editor repairs a missing or unknown ReactionSetID by
                        // assigning the first key, which changes the object even if the user edits
                        // nothing. The count check above guarantees at least one key, so
                        // FirstOrDefault here and First in the other reactors both return that
                        // key.
                        if (!SimObject.GetFlowsheet().ReactionSets.ContainsKey(obj.ReactionSetID)) obj.ReactionSetID = SimObject.GetFlowsheet().ReactionSets.Keys.FirstOrDefault();

                        // After the repair the lookup cannot miss. The name it returns gives the
                        // spinner its start position.
                        var reactionsetorig = SimObject.GetFlowsheet().ReactionSets[obj.ReactionSetID].Name;

                        Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Reaction Set", rsets, rsets.IndexOf(reactionsetorig), (sen, e2, spinner) =>
                        {
                            // Maps the selected name back to an ID by taking the first set with
                            // that name. With duplicate names the first in enumeration order
                            // always wins.
                            obj.ReactionSetID = SimObject.GetFlowsheet().ReactionSets.Values.Where((x) => x.Name == rsets[spinner.SelectedItemPosition]).FirstOrDefault().ID;
                        });

                        // Reactor operation modes map to reactor_cm: OutletTemperature 0,
                        // Isothermic 1, Adiabatic 2. The same mapping recurs in every reactor
                        // case, so a change to that array affects all of them.
                        var operationModePosition = 0;
                        switch (obj.ReactorOperationMode)
                        {
                            case OperationMode.OutletTemperature:
                                operationModePosition = 0;
                                break;
                            case OperationMode.Isothermic:
                                operationModePosition = 1;
                                break;
                            case OperationMode.Adiabatic:
                                operationModePosition = 2;
                                break;
                        }

                        Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Calculation Mode", Resources.GetStringArray(Resource.Array.reactor_cm), operationModePosition,
                            (sen, e2, spinner) =>
                            {
                                switch (spinner.SelectedItemPosition)
                                {
                                    case 0:
                                        obj.ReactorOperationMode = OperationMode.OutletTemperature;
                                        break;
                                    case 1:
                                        obj.ReactorOperationMode = OperationMode.Isothermic;
                                        break;
                                    case 2:
                                        obj.ReactorOperationMode = OperationMode.Adiabatic;
                                        break;
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Calculation Mode"));


                        // The outlet temperature is always shown and editable, whichever operation
                        // mode is selected.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Outlet Temperature (" + su.temperature + ")", UnitsConverter.ConvertFromSI(su.temperature, obj.OutletTemperature),
                            (sen, e2, box) =>
                            {
                               
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.OutletTemperature = UnitsConverter.ConvertToSI(su.temperature, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });


                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Outlet Temperature"));

                        // DeltaP is nullable here; GetValueOrDefault shows 0 when it is unset, and
                        // a valid edit always gives it a value.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Pressure Drop (" + su.deltaP + ")", UnitsConverter.ConvertFromSI(su.deltaP, obj.DeltaP.GetValueOrDefault()),
                            (sen, e2, box) =>
                            {
                                
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.DeltaP = UnitsConverter.ConvertToSI(su.deltaP, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });


                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Pressure Drop"));

                    }

                    break;

                case PortableInterfaces.Enums.GraphicObjects.ObjectType.RCT_Equilibrium:

                    {
                        // The equilibrium reactor adds convergence settings to the conversion
                        // reactor's rows.
                        var obj = (Reactor_Equilibrium)SimObject;

                        if (SimObject.GetFlowsheet().ReactionSets.Count == 0)
                        {
                            SimObject.GetFlowsheet().ShowMessage("Please add at least one Reaction Set to continue using the Reactor.", PortableInterfaces.IFlowsheet.MessageType.GeneralError);
                            return;
                        }

                        var rsets = SimObject.GetFlowsheet().ReactionSets.Values.Select(x => x.Name).ToList();

                        // Repairs a stale set ID with the first key. First cannot throw here,
                        // because the count check above returned when there were no sets.
                        if (!SimObject.GetFlowsheet().ReactionSets.ContainsKey(obj.ReactionSetID)) obj.ReactionSetID = SimObject.GetFlowsheet().ReactionSets.Keys.First();

                        var reactionsetorig = SimObject.GetFlowsheet().ReactionSets[obj.ReactionSetID].Name;

                        Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Reaction Set", rsets, rsets.IndexOf(reactionsetorig), (sen, e2, spinner) =>
                        {
                            // The same name-to-ID lookup as the conversion reactor, so duplicate
                            // set names resolve to the first match.
                            obj.ReactionSetID = SimObject.GetFlowsheet().ReactionSets.Values.Where((x) => x.Name == rsets[spinner.SelectedItemPosition]).FirstOrDefault().ID;
                        });

                        var operationModePosition = 0;
                        switch (obj.ReactorOperationMode)
                        {
                            case OperationMode.OutletTemperature:
                                operationModePosition = 0;
                                break;
                            case OperationMode.Isothermic:
                                operationModePosition = 1;
                                break;
                            case OperationMode.Adiabatic:
                                operationModePosition = 2;
                                break;
                        }

                        Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Calculation Mode", Resources.GetStringArray(Resource.Array.reactor_cm), operationModePosition,
                            (sen, e2, spinner) =>
                            {
                                switch (spinner.SelectedItemPosition)
                                {
                                    case 0:
                                        obj.ReactorOperationMode = OperationMode.OutletTemperature;
                                        break;
                                    case 1:
                                        obj.ReactorOperationMode = OperationMode.Isothermic;
                                        break;
                                    case 2:
                                        obj.ReactorOperationMode = OperationMode.Adiabatic;
                                        break;
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Calculation Mode"));


                        // The outlet temperature is converted with the temperature unit, like the
                        // other reactor cases.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Outlet Temperature (" + su.temperature + ")", UnitsConverter.ConvertFromSI(su.temperature, obj.OutletTemperature),
                            (sen, e2, box) =>
                            {
                               
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.OutletTemperature = UnitsConverter.ConvertToSI(su.temperature, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });


                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Outlet Temperature"));

                        // The nullable DeltaP is shown as 0 when it is unset.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Pressure Drop (" + su.deltaP + ")", UnitsConverter.ConvertFromSI(su.deltaP, obj.DeltaP.GetValueOrDefault()),
                            (sen, e2, box) =>
                            {
                               
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.DeltaP = UnitsConverter.ConvertToSI(su.deltaP, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });


                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Pressure Drop"));

                        Shared.CreateAndAddLabelBoxRow(this, Resource.Id.opv_editor_panel, "Convergence Parameters");
                        
                        // Stores box.Checked, the state after the change.
                        Shared.CreateAndAddCheckBoxRow(this, Resource.Id.opv_editor_panel, "Initialize Reaction Extents with Previous Values",
                            obj.UsePreviousReactionExtents, (sen, e, box) =>
                            {
                                obj.UsePreviousReactionExtents = box.Checked;
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, "This will use the reaction extents from a previous solution to initialize the next calculation.");


                        // The iteration limit is truncated toward zero when cast to int: 12.7
                        // stores 12, and -3.9 stores -3. The box keeps showing the typed text, not
                        // the truncated value.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Maximum Internal Iterations", obj.InternalLoopMaximumIterations,
                            (sen, e, box) =>
                            {
                               
                                if (box.Text.IsValidDouble())
                                {
                                    obj.InternalLoopMaximumIterations = (int)box.Text.ToDoubleFromCurrent();
                                }
                            });


                        // The external loop limit is parsed and truncated the same way as the
                        // internal one.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Maximum External Iterations", obj.ExternalLoopMaximumIterations,
                            (sen, e, box) =>
                            {
                               
                                if (box.Text.IsValidDouble())
                                {
                                    obj.ExternalLoopMaximumIterations = (int)box.Text.ToDoubleFromCurrent();
                                }
                            });


                        // The tolerances use G6 instead of nf, which shows up to six significant
                        // digits, so a value such as 1E-05 keeps its digits.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, "G6", "Maximum Error for Internal Convergence Loop", obj.InternalLoopTolerance,
                            (sen, e, box) =>
                            {
                                
                                if (box.Text.IsValidDouble())
                                {
                                    obj.InternalLoopTolerance = box.Text.ToDoubleFromCurrent();
                                }
                            });


                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, "G6", "Maximum Error for External Convergence Loop", obj.ExternalLoopTolerance,
                            (sen, e, box) =>
                            {
                               
                                if (box.Text.IsValidDouble())
                                {
                                    obj.ExternalLoopTolerance = box.Text.ToDoubleFromCurrent();
                                }
                            });

                    }

                    break;

                case PortableInterfaces.Enums.GraphicObjects.ObjectType.RCT_Gibbs:

                    {
                        // The Gibbs reactor has no reaction-set check, so its rows are always
                        // built. It adds text editors for elements, the element matrix and initial
                        // estimates.
                        var obj = (Reactor_Gibbs)SimObject;

                        // Uses the same mode-to-position mapping as the other reactors.
                        var operationModePosition = 0;
                        switch (obj.ReactorOperationMode)
                        {
                            case OperationMode.OutletTemperature:
                                operationModePosition = 0;
                                break;
                            case OperationMode.Isothermic:
                                operationModePosition = 1;
                                break;
                            case OperationMode.Adiabatic:
                                operationModePosition = 2;
                                break;
                        }

                        Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Calculation Mode", Resources.GetStringArray(Resource.Array.reactor_cm), operationModePosition,
                            (sen, e2, spinner) =>
                            {
                                switch (spinner.SelectedItemPosition)
                                {
                                    case 0:
                                        obj.ReactorOperationMode = OperationMode.OutletTemperature;
                                        break;
                                    case 1:
                                        obj.ReactorOperationMode = OperationMode.Isothermic;
                                        break;
                                    case 2:
                                        obj.ReactorOperationMode = OperationMode.Adiabatic;
                                        break;
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Calculation Mode"));


                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Outlet Temperature (" + su.temperature + ")", UnitsConverter.ConvertFromSI(su.temperature, obj.OutletTemperature),
                            (sen, e2, box) =>
                            {
                                
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.OutletTemperature = UnitsConverter.ConvertToSI(su.temperature, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });


                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Outlet Temperature"));


                        // Pressure drop, shown as 0 when the nullable value is unset.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Pressure Drop (" + su.deltaP + ")", UnitsConverter.ConvertFromSI(su.deltaP, obj.DeltaP.GetValueOrDefault()),
                            (sen, e2, box) =>
                            {
                               
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.DeltaP = UnitsConverter.ConvertToSI(su.deltaP, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });


                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Pressure Drop"));

                        // Builds a space-separated element list to seed the Elements box. For C,
                        // H, O the loop gives "C H O " and the trim leaves "C H O". An empty
                        // element list gives an empty string.
                        var elements = "";
                        for (var i = 0; i < obj.Elements.Count(); i++)
                        {
                            elements += obj.Elements[i] + " ";
                        }
                        elements = elements.TrimEnd(' ');

                        // One estimate per line, converted from SI to the molar-flow unit and
                        // formatted with nf. The trailing newline is trimmed, so for two estimates
                        // the text is "a\nb".
                        var estimates = "";
                        for (var i = 0; i < obj.InitialEstimates.Count(); i++)
                        {
                            estimates += UnitsConverter.ConvertFromSI(su.molarflow, obj.InitialEstimates[i]).ToString(nf) + "\n";
                        }
                        estimates = estimates.TrimEnd('\n');

                        // Builds the matrix text with one line per compound and one column per
                        // element, reading ElementMatrix[element, compound]. Example: compounds
                        // methane and water with elements C and H give "1 4\n0 2". An index error,
                        // raised when the matrix is smaller than the counts, is swallowed and that
                        // entry is skipped, so a line can hold fewer numbers.
                        var elementmatrix = "";
                        for (var i = 0; i < obj.ComponentIDs.Count; i++)
                        {
                            for (var j = 0; j < obj.Elements.Count(); j++)
                            {
                                try
                                {
                                    // G is the general numeric format in the current culture, so
                                    // whole numbers appear without decimals: 4.0 shows as 4.
                                    elementmatrix += obj.ElementMatrix[j, i].ToString("G") + " ";
                                }
                                catch (Exception ex)
                                {
                                }
                            }
                            // Removes the trailing space from the current line before its newline
                            // is added; the last newline is trimmed after the loop.
                            elementmatrix = elementmatrix.TrimEnd(' ');
                            elementmatrix += "\n";
                        }
                        elementmatrix = elementmatrix.TrimEnd('\n');

                        // The flowsheet's compound names drive both the pruning below and the
                        // checkbox rows.
                        var compoundNames = SimObject.GetFlowsheet().SelectedCompounds.Values.Select(x => x.Name).ToList();

                        Shared.CreateAndAddLabelBoxRow(this, Resource.Id.opv_editor_panel, "Reacting Compounds");

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, "If you add or remove compounds from the reacting compounds list, close and reopen the editor before setting the element list and element matrix.");

                        // Copies ComponentIDs to an array so that the loop below can remove
                        // entries from the list without breaking its own enumeration.
                        var rc = obj.ComponentIDs.ToArray();

                        var compstr = "";

                        // Each reactor compound is appended to compstr. Any compound no longer in
                        // the flowsheet is removed from ComponentIDs, so merely opening the editor
                        // drops stale compounds from the reactor.
                        foreach (var s in rc)
                        {
                            compstr += s + ", ";
                            if (!compoundNames.Contains(s)) obj.ComponentIDs.Remove(s);
                        }

                        // Example: IDs Water and Methane give "Water, Methane, ". Trimming spaces
                        // leaves "Water, Methane," and trimming commas leaves "Water, Methane".
                        // The result labels the compound order for the matrix and estimates boxes.
                        compstr = compstr.TrimEnd(' ');
                        compstr = compstr.TrimEnd(',');

                        foreach (var compoundName in compoundNames)
                        {
                            // The foreach variable compoundName is fresh on each iteration, so each
                            // callback acts on its own compound name.
                            Shared.CreateAndAddCheckBoxRow(this, Resource.Id.opv_editor_panel, compoundName, obj.ComponentIDs.Contains(compoundName),
                                (sen, e2, box) =>
                                {
                                    // Toggles membership instead of reading box.Checked, so it
                                    // relies on the box and the list starting in step. The initial
                                    // Checked value from Contains ensures that. Newly added
                                    // compounds go to the end of the list, which shifts the order
                                    // the matrix and estimates follow; the description above tells
                                    // the user to reopen the editor.
                                    if (obj.ComponentIDs.Contains(compoundName))
                                    {
                                        obj.ComponentIDs.Remove(compoundName);
                                    }
                                    else
                                    {
                                        obj.ComponentIDs.Add(compoundName);
                                    }
                                });
                        }

                        Shared.CreateAndAddLabelBoxRow(this, Resource.Id.opv_editor_panel, "Elements");

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, "Enter the list of elements, separated by spaces");

                        // The callback replaces Elements on each edit. Split on single spaces
                        // keeps empty entries, so "C  H" with two spaces gives C, an empty string
                        // and H. Any exception is swallowed and the previous list stays.
                        var elementsBox = Shared.CreateAndAddFullTextBoxRow(this, Resource.Id.opv_editor_panel, elements,
                            (sen, e2, box) =>
                            {
                               
                                try
                                {
                                    obj.Elements = box.Text.Trim().Split(' ');
                                }
                                catch (Exception ex)
                                {
                                }
                            });

                        // The hint, multi-line mode and two visible lines are set on the box the
                        // helper returns, after it has been added.
                        elementsBox.Hint = "Enter the list of elements, separated by spaces";
                        elementsBox.SetSingleLine(false);
                        elementsBox.SetLines(2);

                        Shared.CreateAndAddLabelBoxRow(this, Resource.Id.opv_editor_panel, "Element Matrix");

                        // compstr tells the user which line of the matrix belongs to which
                        // compound, in ComponentIDs order.
                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, "Element Matrix for compounds in the following order: " + compstr);

                        var matrixBox = Shared.CreateAndAddFullTextBoxRow(this, Resource.Id.opv_editor_panel, elementmatrix,
                            (sen, e2, box) =>
                            {
                                
                                try
                                {
                                    // Each edit assigns a new matrix sized elements by compounds
                                    // before parsing, so old values are discarded and any entry
                                    // the text does not reach stays 0. The sizes come from
                                    // Elements and ComponentIDs as they are at the time of the
                                    // edit.
                                    obj.ElementMatrix = new double[obj.Elements.Count(), obj.ComponentIDs.Count];
                                    // Each text line is one compound column c, and each valid
                                    // number on it fills the next element row r. Example: "1 4\n0
                                    // 2" gives [0,0]=1, [1,0]=4, [0,1]=0, [1,1]=2.
                                    var lines = box.Text.Split('\n');
                                    var c = 0;
                                    foreach (var line in lines)
                                    {
                                        var r = 0;
                                        foreach (var item in line.Split(' '))
                                        {
                                            // Tokens that are not valid numbers, such as the empty
                                            // strings left by double spaces, are skipped without
                                            // advancing r.
                                            if (Shared.IsValidDouble(item))
                                            {
                                                // double.Parse uses the current culture. A number
                                                // beyond the matrix bounds throws, and the catch
                                                // below leaves the partly filled new matrix in
                                                // place.
                                                obj.ElementMatrix[r, c] = double.Parse(item);
                                                r++;
                                            }
                                        }
                                        // Moves to the next compound even when a line held no
                                        // numbers, so a blank line leaves a zero column.
                                        c++;
                                    }
                                }
                                catch (Exception ex)
                                {
                                }
                            });

                        matrixBox.Hint = "Enter the matrix of element amounts, separated by spaces, one line for each compound";
                        matrixBox.SetSingleLine(false);
                        // The visible line count is the compound count after pruning, taken once
                        // when the editor is built.
                        matrixBox.SetLines(obj.ComponentIDs.Count);

                        Shared.CreateAndAddLabelBoxRow(this, Resource.Id.opv_editor_panel, "Initial Estimates");

                        // Estimates are entered in the molar-flow unit, one per compound, in the
                        // same compstr order as the matrix.
                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, "Initial estimates for the final compound amounts (in " + su.molarflow + ") in the following order: " + compstr);

                        var estimatesBox = Shared.CreateAndAddFullTextBoxRow(this, Resource.Id.opv_editor_panel, estimates,
                            (sen, e2, box) =>
                            {
                               
                                try
                                {
                                    // Replaces the estimates list on each edit. Each line that is
                                    // a valid number is converted from the molar-flow unit to SI
                                    // and appended; other lines are dropped, so the list can end
                                    // up shorter than the compound list.
                                    obj.InitialEstimates = new List<double>();
                                    var items = box.Text.Split('\n');
                                    foreach (var line in items)
                                    {
                                        if (Shared.IsValidDouble(line))
                                        {
                                            obj.InitialEstimates.Add(UnitsConverter.ConvertToSI(su.molarflow, line.ToDoubleFromCurrent()));
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // Unlike the element and matrix boxes, a parse failure here is
                                    // reported through a flowsheet error message rather than
                                    // ignored.
                                    SimObject.GetFlowsheet().ShowMessage("Error parsing initial estimates: " + ex.Message, PortableInterfaces.IFlowsheet.MessageType.GeneralError);
                                }
                            });
                        estimatesBox.SetSingleLine(false);
                        estimatesBox.SetLines(obj.ComponentIDs.Count);

                        Shared.CreateAndAddLabelBoxRow(this, Resource.Id.opv_editor_panel, "Convergence Parameters");

                        // The flag is set from box.Checked after the change.
                        Shared.CreateAndAddCheckBoxRow(this, Resource.Id.opv_editor_panel, "Initialize from Previous Solution", obj.InitializeFromPreviousSolution,
                            (sen, e2, box) =>
                            {
                                obj.InitializeFromPreviousSolution = box.Checked;
                            });


                        // Maximum iterations are truncated to int, as in the equilibrium reactor:
                        // 50.9 stores 50.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Maximum Iterations", obj.MaximumInternalIterations,
                            (sen, e2, box) =>
                            {
                               
                                if (box.Text.IsValidDouble())
                                {
                                    obj.MaximumInternalIterations = (int)box.Text.ToDoubleFromCurrent();
                                }
                            });


                        // The tolerance uses the G6 format and plain-number parsing.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, "G6", "Convergence Tolerance", obj.InternalTolerance,
                            (sen, e2, box) =>
                            {
                               
                                if (box.Text.IsValidDouble())
                                {
                                    obj.InternalTolerance = box.Text.ToDoubleFromCurrent();
                                }
                            });

                    }

                    break;

                case PortableInterfaces.Enums.GraphicObjects.ObjectType.RCT_CSTR:

                    {
                        // The CSTR adds reactor volume and catalyst amount to the conversion
                        // reactor's rows.
                        var obj = (Reactor_CSTR)SimObject;

                        // With no sets the message is shown and building stops, as in the other
                        // rate-based reactors.
                        if (SimObject.GetFlowsheet().ReactionSets.Count == 0)
                        {
                            SimObject.GetFlowsheet().ShowMessage("Please add at least one Reaction Set to continue using the Reactor.", PortableInterfaces.IFlowsheet.MessageType.GeneralError);
                            return;
                        }

                        var rsets = SimObject.GetFlowsheet().ReactionSets.Values.Select(x => x.Name).ToList();

                        // The stale-ID repair uses First, which is safe from an empty sequence
                        // only because of the count check just above.
                        if (!SimObject.GetFlowsheet().ReactionSets.ContainsKey(obj.ReactionSetID)) obj.ReactionSetID = SimObject.GetFlowsheet().ReactionSets.Keys.First();
                        var reactionsetorig = SimObject.GetFlowsheet().ReactionSets[obj.ReactionSetID].Name;

                        Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Reaction Set", rsets, rsets.IndexOf(reactionsetorig), (sen, e2, spinner) =>
                        {
                            // Maps the selected name back to an ID; duplicate names resolve to the
                            // first match.
                            obj.ReactionSetID = SimObject.GetFlowsheet().ReactionSets.Values.Where((x) => x.Name == rsets[spinner.SelectedItemPosition]).FirstOrDefault().ID;
                        });

                        var operationModePosition = 0;
                        switch (obj.ReactorOperationMode)
                        {
                            case OperationMode.OutletTemperature:
                                operationModePosition = 0;
                                break;
                            case OperationMode.Isothermic:
                                operationModePosition = 1;
                                break;
                            case OperationMode.Adiabatic:
                                operationModePosition = 2;
                                break;
                        }

                        Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Calculation Mode", Resources.GetStringArray(Resource.Array.reactor_cm), operationModePosition,
                            (sen, e2, spinner) =>
                            {
                                switch (spinner.SelectedItemPosition)
                                {
                                    case 0:
                                        obj.ReactorOperationMode = OperationMode.OutletTemperature;
                                        break;
                                    case 1:
                                        obj.ReactorOperationMode = OperationMode.Isothermic;
                                        break;
                                    case 2:
                                        obj.ReactorOperationMode = OperationMode.Adiabatic;
                                        break;
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Calculation Mode"));


                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Outlet Temperature (" + su.temperature + ")", UnitsConverter.ConvertFromSI(su.temperature, obj.OutletTemperature),
                            (sen, e2, box) =>
                            {
                                
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.OutletTemperature = UnitsConverter.ConvertToSI(su.temperature, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });


                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Outlet Temperature"));

                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Pressure Drop (" + su.deltaP + ")", UnitsConverter.ConvertFromSI(su.deltaP, obj.DeltaP.GetValueOrDefault()),
                            (sen, e2, box) =>
                            {
                                
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.DeltaP = UnitsConverter.ConvertToSI(su.deltaP, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });


                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Pressure Drop"));

                        // The volume uses the volume unit and the catalyst amount the mass unit;
                        // both are stored in SI.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Reactor Volume (" + su.volume + ")", UnitsConverter.ConvertFromSI(su.volume, obj.Volume),
                            (sen, e2, box) =>
                            {
                                
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.Volume = UnitsConverter.ConvertToSI(su.volume, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Reactor Volume"));

                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Catalyst Amount (" + su.mass + ")", UnitsConverter.ConvertFromSI(su.mass, obj.CatalystAmount),
                            (sen, e2, box) =>
                            {
                                
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.CatalystAmount = UnitsConverter.ConvertToSI(su.mass, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Catalyst Amount"));

                    }

                    break;

                case PortableInterfaces.Enums.GraphicObjects.ObjectType.RCT_PFR:

                    {
                        // The plug-flow reactor: unlike the other reactors, no pressure drop row
                        // is added, and it adds length and catalyst geometry instead.
                        var obj = (Reactor_PFR)SimObject;

                        if (SimObject.GetFlowsheet().ReactionSets.Count == 0)
                        {
                            SimObject.GetFlowsheet().ShowMessage("Please add at least one Reaction Set to continue using the Reactor.", PortableInterfaces.IFlowsheet.MessageType.GeneralError);
                            return;
                        }

                        var rsets = SimObject.GetFlowsheet().ReactionSets.Values.Select(x => x.Name).ToList();

                        // Repairs a stale ID with the first key; FirstOrDefault gives the same key
                        // as First because the set collection is known to be non-empty here.
                        if (!SimObject.GetFlowsheet().ReactionSets.ContainsKey(obj.ReactionSetID)) obj.ReactionSetID = SimObject.GetFlowsheet().ReactionSets.Keys.FirstOrDefault();
                        var reactionsetorig = SimObject.GetFlowsheet().ReactionSets[obj.ReactionSetID].Name;

                        Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Reaction Set", rsets, rsets.IndexOf(reactionsetorig), (sen, e2, spinner) =>
                        {
                            obj.ReactionSetID = SimObject.GetFlowsheet().ReactionSets.Values.Where((x) => x.Name == rsets[spinner.SelectedItemPosition]).FirstOrDefault().ID;
                        });

                        var operationModePosition = 0;
                        switch (obj.ReactorOperationMode)
                        {
                            case OperationMode.OutletTemperature:
                                operationModePosition = 0;
                                break;
                            case OperationMode.Isothermic:
                                operationModePosition = 1;
                                break;
                            case OperationMode.Adiabatic:
                                operationModePosition = 2;
                                break;
                        }

                        Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Calculation Mode", Resources.GetStringArray(Resource.Array.reactor_cm), operationModePosition,
                            (sen, e2, spinner) =>
                            {
                                switch (spinner.SelectedItemPosition)
                                {
                                    case 0:
                                        obj.ReactorOperationMode = OperationMode.OutletTemperature;
                                        break;
                                    case 1:
                                        obj.ReactorOperationMode = OperationMode.Isothermic;
                                        break;
                                    case 2:
                                        obj.ReactorOperationMode = OperationMode.Adiabatic;
                                        break;
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Calculation Mode"));

                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Outlet Temperature (" + su.temperature + ")", UnitsConverter.ConvertFromSI(su.temperature, obj.OutletTemperature),
                            (sen, e2, box) =>
                            {
                               
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.OutletTemperature = UnitsConverter.ConvertToSI(su.temperature, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });


                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Outlet Temperature"));


                        // The volume and length are independent boxes; nothing here derives one
                        // from the other.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Reactor Volume (" + su.volume + ")", UnitsConverter.ConvertFromSI(su.volume, obj.Volume),
                            (sen, e2, box) =>
                            {
                                
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.Volume = UnitsConverter.ConvertToSI(su.volume, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Reactor Volume"));

                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Reactor Length (" + su.distance + ")", UnitsConverter.ConvertFromSI(su.distance, obj.Length),
                            (sen, e2, box) =>
                            {
                                
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.Length = UnitsConverter.ConvertToSI(su.distance, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Reactor Length"));


                        // Catalyst loading is converted with the density unit; the particle
                        // diameter uses the diameter unit, which is separate from the distance
                        // unit used for length.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Catalyst Loading (" + su.density + ")", UnitsConverter.ConvertFromSI(su.density, obj.CatalystLoading),
                            (sen, e2, box) =>
                            {
                                
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.CatalystLoading = UnitsConverter.ConvertToSI(su.density, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Catalyst Loading"));

                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Catalyst Diameter (" + su.diameter + ")", UnitsConverter.ConvertFromSI(su.diameter, obj.CatalystParticleDiameter),
                            (sen, e2, box) =>
                            {
                                
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.CatalystParticleDiameter = UnitsConverter.ConvertToSI(su.diameter, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Catalyst Diameter"));


                        // The void fraction is stored as typed, with no range check.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Catalyst Void Fraction", obj.CatalystVoidFraction,
                            (sen, e2, box) =>
                            {
                               
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.CatalystVoidFraction = e2.Text.ToString().ParseExpressionToDouble();
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Catalyst Void Fraction"));

                    }

                    break;

                case PortableInterfaces.Enums.GraphicObjects.ObjectType.SeparatorCompoundSeparation:

                   {
                        // The compound separator: which stream the specs apply to, plus three rows
                        // per compound spec.
                        var obj = (ComponentSeparator)SimObject;

                        // The start position is SpecifiedStreamIndex itself, so the order of
                        // compsepstreamselection defines what each index means. The callback
                        // narrows the position to a byte.
                        Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Specified Stream", Resources.GetStringArray(Resource.Array.compsepstreamselection), obj.SpecifiedStreamIndex,
                            (sen, e2, spinner) =>
                            {
                                obj.SpecifiedStreamIndex = (byte)spinner.SelectedItemPosition;
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Specified Stream"));

                        Shared.CreateAndAddLabelBoxRow(this, Resource.Id.opv_editor_panel, "COMPOUND SEPARATION SPECS");

                        // Any flowsheet compound with no spec gets a default: Fraction type, value
                        // 0, unit "%". This is added to the object on open. Specs for compounds no
                        // longer in the flowsheet are kept and still shown.
                        foreach (var comp in SimObject.GetFlowsheet().SelectedCompounds.Values)
                        {
                            if (!obj.ComponentSepSpecs.ContainsKey(comp.Name))
                            {
                                obj.ComponentSepSpecs.Add(comp.Name, new ComponentSeparationSpec(comp.Name, PortableDTL.UnitOperations.Auxiliary.SeparationSpec.Fraction, 0, "%"));
                            }
                        }

                        // Adds three rows per spec: type, value and unit. Each lambda captures
                        // that iteration's cs, so edits change only that compound's spec object.
                        foreach (var cs in obj.ComponentSepSpecs.Values)
                        {

                            // Spec types map to compsepspectype: Fraction 0, MolarFlow 1, Percent
                            // 2, MassFlow 3.
                            var sepSpecPosition = 0;
                            switch (cs.SepSpec)
                            {
                                case PortableDTL.UnitOperations.Auxiliary.SeparationSpec.Fraction:
                                    sepSpecPosition = 0;
                                    break;
                                case PortableDTL.UnitOperations.Auxiliary.SeparationSpec.MolarFlow:
                                    sepSpecPosition = 1;
                                    break;
                                case PortableDTL.UnitOperations.Auxiliary.SeparationSpec.Percent:
                                    sepSpecPosition = 2;
                                    break;
                                case PortableDTL.UnitOperations.Auxiliary.SeparationSpec.MassFlow:
                                    sepSpecPosition = 3;
                                    break;
                            }

                            Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, cs.ComponentID + " Separation Spec Type", Resources.GetStringArray(Resource.Array.compsepspectype), sepSpecPosition,
                                (sen, e2, spinner) =>
                                {
                                    switch (spinner.SelectedItemPosition)
                                    {
                                        case 0:
                                            cs.SepSpec = PortableDTL.UnitOperations.Auxiliary.SeparationSpec.Fraction;
                                            break;
                                        case 1:
                                            cs.SepSpec = PortableDTL.UnitOperations.Auxiliary.SeparationSpec.MolarFlow;
                                            break;
                                        case 2:
                                            cs.SepSpec = PortableDTL.UnitOperations.Auxiliary.SeparationSpec.Percent;
                                            break;
                                        case 3:
                                            cs.SepSpec = PortableDTL.UnitOperations.Auxiliary.SeparationSpec.MassFlow;
                                            break;
                                    }
                                });

                            // The spec value is stored as typed with no conversion; its meaning
                            // depends on the type and unit chosen in the neighbouring rows.
                            Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, cs.ComponentID + " Separation Spec Value", cs.SpecValue,
                                (sen, e2, box) =>
                                {
                                   
                                    if (e2.Text.ToString().IsValidDoubleExpression())
                                    {
                                        box.SetTextColor(Color.White);
                                        cs.SpecValue = e2.Text.ToString().ParseExpressionToDouble();
                                    }
                                    else
                                    {
                                        box.SetTextColor(Color.Red);
                                    }
                                });

                            // The unit list is read once per spec. IndexOf gives -1 when SpecUnit
                            // is not one of its entries, and the callback stores the chosen string
                            // itself, not an index.
                            var units = Resources.GetStringArray(Resource.Array.compsepspecunits);

                            Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, cs.ComponentID + " Separation Spec Units", units, Array.IndexOf(units, cs.SpecUnit),
                            (sen, e2, spinner) =>
                            {
                                cs.SpecUnit = units[spinner.SelectedItemPosition];
                            });
                        }
                    }

                    break;

                case PortableInterfaces.Enums.GraphicObjects.ObjectType.SeparatorSectionSeparation:

                    break;

                case PortableInterfaces.Enums.GraphicObjects.ObjectType.OT_Splitter:

                    {
                        // The splitter: mode, three split ratios and two stream flow specs.
                        var obj = (Splitter)SimObject;

                        // Specification modes map to splitter_opmode: Ratio 0, MassFlowBasis 1,
                        // MolarFlowBasis 2.
                        var operationModePosition = 0;
                        switch (obj.OperationMode)
                        {
                            case Splitter.OpMode.Ratio:
                                operationModePosition = 0;
                                break;
                            case Splitter.OpMode.MassFlowBasis:
                                operationModePosition = 1;
                                break;
                            case Splitter.OpMode.MolarFlowBasis:
                                operationModePosition = 2;
                                break;
                        }

                        Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Specification", Resources.GetStringArray(Resource.Array.splitter_opmode), operationModePosition,
                            (sen, e2, spinner) =>
                            {
                                switch (spinner.SelectedItemPosition)
                                {
                                    case 0:
                                        obj.OperationMode = Splitter.OpMode.Ratio;
                                        break;
                                    case 1:
                                        obj.OperationMode = Splitter.OpMode.MassFlowBasis;
                                        break;
                                    case 2:
                                        obj.OperationMode = Splitter.OpMode.MolarFlowBasis;
                                        break;
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Specification"));


                        // Ratios is indexed 0 to 2 directly, so it needs at least three entries or
                        // building the editor throws. The ratios are stored as typed, with no
                        // check that they sum to 1.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Split Ratio Stream 1", obj.Ratios[0],
                            (sen, e2, box) =>
                            {
                               
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.Ratios[0] = e2.Text.ToString().ParseExpressionToDouble();
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Split Ratio Stream 1"));


                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Split Ratio Stream 2", obj.Ratios[1],
                            (sen, e2, box) =>
                            {
                                
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.Ratios[1] = e2.Text.ToString().ParseExpressionToDouble();
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Split Ratio Stream 2"));


                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Split Ratio Stream 3", obj.Ratios[2],
                            (sen, e2, box) =>
                            {
                                
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.Ratios[2] = e2.Text.ToString().ParseExpressionToDouble();
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Split Ratio Stream 3"));

                        
                        // The flow spec is shown in mass-flow units only in MassFlowBasis mode;
                        // Ratio and MolarFlowBasis both use molar-flow units. The label lists both
                        // units because it is built once and does not follow the mode.
                        var stream1FlowSpec = 0.0;
                        if (obj.OperationMode == Splitter.OpMode.MassFlowBasis)
                        {
                            stream1FlowSpec = UnitsConverter.ConvertFromSI(su.massflow, obj.StreamFlowSpec);
                        }
                        else
                        {
                            stream1FlowSpec = UnitsConverter.ConvertFromSI(su.molarflow, obj.StreamFlowSpec);
                        }

                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Stream 1 Mass/Mole Flow Spec (" + su.massflow + "|" + su.molarflow + ")", stream1FlowSpec,
                            (sen, e2, box) =>
                            {
                                
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    // The unit is chosen from OperationMode at edit time, while
                                    // the seed used the mode at build time. After switching the
                                    // mode, the shown number stays in the old unit, but the next
                                    // edit is converted with the new one.
                                    if (obj.OperationMode == Splitter.OpMode.MassFlowBasis)
                                    {
                                        obj.StreamFlowSpec = UnitsConverter.ConvertToSI(su.massflow, e2.Text.ToString().ParseExpressionToDouble());
                                    }
                                    else
                                    {
                                        obj.StreamFlowSpec = UnitsConverter.ConvertToSI(su.molarflow, e2.Text.ToString().ParseExpressionToDouble());
                                    }
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Stream 1 Mass/Mole Flow Spec"));

                        // Stream 2 follows the same unit rule as stream 1, based on the mode at
                        // build time for display and at edit time for storage.
                        var stream2FlowSpec = 0.0;
                        if (obj.OperationMode == Splitter.OpMode.MassFlowBasis)
                        {
                            stream2FlowSpec = UnitsConverter.ConvertFromSI(su.massflow, obj.Stream2FlowSpec);
                        }
                        else
                        {
                            stream2FlowSpec = UnitsConverter.ConvertFromSI(su.molarflow, obj.Stream2FlowSpec);
                        }

                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Stream 2 Mass/Mole Flow Spec (" + su.massflow + "|" + su.molarflow + ")", stream2FlowSpec,
                            (sen, e2, box) =>
                            {
                                
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    if (obj.OperationMode == Splitter.OpMode.MassFlowBasis)
                                    {
                                        obj.Stream2FlowSpec = UnitsConverter.ConvertToSI(su.massflow, e2.Text.ToString().ParseExpressionToDouble());
                                    }
                                    else
                                    {
                                        obj.Stream2FlowSpec = UnitsConverter.ConvertToSI(su.molarflow, e2.Text.ToString().ParseExpressionToDouble());
                                    }
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Stream 2 Mass/Mole Flow Spec"));

                    }

                    break;

                case PortableInterfaces.Enums.GraphicObjects.ObjectType.Pipe:

                   {
                        // The pipe editor: mode, outlet conditions, tolerances, the Joule-Thomson
                        // flag and two profile dialogs.
                        var obj = (Pipe)SimObject;

                        // Pipe modes map to pipe_cm: Isothermic 0, Calculate_DELTAP 1,
                        // Calculate_OUTLETP 2.
                        var specificationPosition = 0;
                        switch (obj.Specification)
                        {
                            case Pipe.specmode.Isothermic:
                                specificationPosition = 0;
                                break;
                            case Pipe.specmode.Calculate_DELTAP:
                                specificationPosition = 1;
                                break;
                            case Pipe.specmode.Calculate_OUTLETP:
                                specificationPosition = 2;
                                break;
                        }

                        Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Calculation Mode", Resources.GetStringArray(Resource.Array.pipe_cm), specificationPosition,
                            (sen, e2, spinner) =>
                            {
                                switch (spinner.SelectedItemPosition)
                                {
                                    case 0:
                                        obj.Specification = Pipe.specmode.Isothermic;
                                        break;
                                    case 1:
                                        obj.Specification = Pipe.specmode.Calculate_DELTAP;
                                        break;
                                    case 2:
                                        obj.Specification = Pipe.specmode.Calculate_OUTLETP;
                                        break;
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Calculation Mode"));


                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Outlet Pressure (" + su.pressure + ")", UnitsConverter.ConvertFromSI(su.pressure, obj.OutletPressure),
                            (sen, e2, box) =>
                            {
                               
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.OutletPressure = UnitsConverter.ConvertToSI(su.pressure, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Outlet Pressure"));


                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Outlet Temperature (" + su.temperature + ")", UnitsConverter.ConvertFromSI(su.temperature, obj.OutletTemperature),
                            (sen, e2, box) =>
                            {
                              
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.OutletTemperature = UnitsConverter.ConvertToSI(su.temperature, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Outlet Temperature"));


                        // The tolerances are converted with the difference units deltaP and
                        // deltaT, not the absolute pressure and temperature units, so offset-based
                        // temperature scales convert correctly.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Pressure Convergence Tolerance (" + su.deltaP + ")", UnitsConverter.ConvertFromSI(su.deltaP, obj.TolP),
                            (sen, e2, box) =>
                            {
                               
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.TolP = UnitsConverter.ConvertToSI(su.deltaP, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Pressure Convergence Tolerance"));


                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Temperature Convergence Tolerance (" + su.deltaT + ")", UnitsConverter.ConvertFromSI(su.deltaT, obj.TolT),
                            (sen, e2, box) =>
                            {
                                
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.TolT = UnitsConverter.ConvertToSI(su.deltaT, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Temperature Convergence Tolerance"));

                        Shared.CreateAndAddCheckBoxRow(this, Resource.Id.opv_editor_panel, "Include Joule-Thomson Effect", obj.IncludeJTEffect,
                            (sen, e2, box) =>
                            {
                                // Reads IsChecked from the event arguments instead of box.Checked.
                                obj.IncludeJTEffect = e2.IsChecked;
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Include Joule-Thomson Effect"));

                        // Opens a dialog whose content is a hydraulic profile editor built over
                        // obj.Profile. The layout params make it fill the dialog width. A new
                        // dialog and editor are created on each click.
                        Shared.CreateAndAddButtonRow(this, Resource.Id.opv_editor_panel, "Edit Hydraulic Profile",
                            (sen, e2, button) =>
                            {
                                AlertDialog.Builder builder = new AlertDialog.Builder(this.Context);
                                var editor = new PipeHydraulicProfileView(this.Context, SimObject.GetFlowsheet(), obj.Profile);
                                var lp = new LinearLayout.LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.WrapContent);
                                editor.LayoutParameters = lp;
                                builder.SetView(editor);
                                builder.Create().Show();
                            });

                        // The same dialog pattern as the hydraulic profile, built over
                        // obj.ThermalProfile.
                        Shared.CreateAndAddButtonRow(this, Resource.Id.opv_editor_panel, "Edit Thermal Profile",
                            (sen, e2, button) =>
                            {
                                AlertDialog.Builder builder = new AlertDialog.Builder(this.Context);
                                var editor = new PipeThermalProfileView(this.Context, SimObject.GetFlowsheet(), obj.ThermalProfile);
                                var lp = new LinearLayout.LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.WrapContent);
                                editor.LayoutParameters = lp;
                                builder.SetView(editor);
                                builder.Create().Show();
                            });

                    }

                    break;

                case PortableInterfaces.Enums.GraphicObjects.ObjectType.OT_Vessel:

                   {
                        // The vessel editor. The override flags and their values are separate
                        // rows, and the value boxes stay editable whether or not the matching
                        // override is ticked.
                        var obj = (Separator)SimObject;

                        Shared.CreateAndAddCheckBoxRow(this, Resource.Id.opv_editor_panel, "Override Separation Pressure", obj.OverrideP,
                            (sen, e2, box) =>
                            {
                                // Takes IsChecked from the event arguments, as the temperature
                                // flag below also does.
                                obj.OverrideP = e2.IsChecked;
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Override Separation Pressure"));


                        // The separation pressure uses the pressure unit and is stored in
                        // FlashPressure in SI.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Separation Pressure (" + su.pressure + ")", UnitsConverter.ConvertFromSI(su.pressure, obj.FlashPressure),
                            (sen, e2, box) =>
                            {
                                
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.FlashPressure = UnitsConverter.ConvertToSI(su.pressure, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Separation Pressure"));

                        Shared.CreateAndAddCheckBoxRow(this, Resource.Id.opv_editor_panel, "Override Separation Temperature", obj.OverrideT,
                            (sen, e2, box) =>
                            {
                                obj.OverrideT = e2.IsChecked;
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Override Separation Temperature"));


                        // The separation temperature uses the temperature unit and is stored in
                        // FlashTemperature.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Separation Temperature (" + su.temperature + ")", UnitsConverter.ConvertFromSI(su.temperature, obj.FlashTemperature),
                            (sen, e2, box) =>
                            {
                              
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.FlashTemperature = UnitsConverter.ConvertToSI(su.temperature, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Separation Temperature"));


                    }

                    break;

                case PortableInterfaces.Enums.GraphicObjects.ObjectType.DistillationColumn:

                   {
                        // Columns get a dedicated editor view appended to the panel below the
                        // general rows. This class adds no rows of its own for them.
                        var obj = (PortableDTL.DTL.SimulationObjects.UnitOperations.DistillationColumn)SimObject;
                        var editor = new DistillationColumnEditorView(Context, obj);
                        FindViewById<LinearLayout>(Resource.Id.opv_editor_panel).AddView(editor);
                    }

                    break;

                case PortableInterfaces.Enums.GraphicObjects.ObjectType.AbsorptionColumn:

                   {
                        var obj = (PortableDTL.DTL.SimulationObjects.UnitOperations.AbsorptionColumn)SimObject;
                        // The absorption column uses its own editor view, added the same way.
                        var editor = new AbsColumnEditorView(Context, obj);
                        FindViewById<LinearLayout>(Resource.Id.opv_editor_panel).AddView(editor);
                    }

                    break;

                case PortableInterfaces.Enums.GraphicObjects.ObjectType.OT_Ajuste:
                    {
                        // The adjust block is edited entirely through AdjustEditorView.
                        var obj = (Adjust)SimObject;
                        var editor = new AdjustEditorView(Context, obj);
                        FindViewById<LinearLayout>(Resource.Id.opv_editor_panel).AddView(editor);
                    }

                    break;

                // Decorative and plugin objects get only the general rows.
                case PortableInterfaces.Enums.GraphicObjects.ObjectType.GO_Table:
                case PortableInterfaces.Enums.GraphicObjects.ObjectType.GO_Text:
                case PortableInterfaces.Enums.GraphicObjects.ObjectType.GO_Image:
                case PortableInterfaces.Enums.GraphicObjects.ObjectType.GO_Rectangle:
                case PortableInterfaces.Enums.GraphicObjects.ObjectType.GO_Ellipse:
                case PortableInterfaces.Enums.GraphicObjects.ObjectType.GO_Shape:
                case PortableInterfaces.Enums.GraphicObjects.ObjectType.GO_Plugin:
                    break;

                case PortableInterfaces.Enums.GraphicObjects.ObjectType.HeatExchanger:
                
                    {
                    // The heat exchanger editor: mode, help text, shell-and-tube dialog, flow
                    // direction, and the values used by the various modes.
                    var obj = (HeatExchanger)SimObject;

                    // Nine modes map to heatex_cm positions 0 to 8, in the order of these cases;
                    // an unmatched mode shows at 0.
                    var calcModePosition = 0;
                    switch (obj.CalculationMode)
                    {
                        case HeatExchanger.HeatExchangerCalcMode.HotOutletTemperature:
                            calcModePosition = 0;
                            break;
                        case HeatExchanger.HeatExchangerCalcMode.ColdOutletTemperature:
                            calcModePosition = 1;
                            break;
                        case HeatExchanger.HeatExchangerCalcMode.OutletTemperatures:
                            calcModePosition = 2;
                            break;
                        case HeatExchanger.HeatExchangerCalcMode.OutletTemperaturesUA:
                            calcModePosition = 3;
                            break;
                        case HeatExchanger.HeatExchangerCalcMode.Area:
                            calcModePosition = 4;
                            break;
                        case HeatExchanger.HeatExchangerCalcMode.ShellandTubeRating:
                            calcModePosition = 5;
                            break;
                        case HeatExchanger.HeatExchangerCalcMode.ShellandTubeDesign:
                            calcModePosition = 6;
                            break;
                        case HeatExchanger.HeatExchangerCalcMode.PinchPoint:
                            calcModePosition = 7;
                            break;
                        case HeatExchanger.HeatExchangerCalcMode.CalcAreaOnly:
                            calcModePosition = 8;
                            break;
                    }

                    Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Calculation Mode", Resources.GetStringArray(Resource.Array.heatex_cm), calcModePosition,
                        (sen, e2, spinner) =>
                        {
                            // The inverse mapping; it must keep the same nine pairs as the switch
                            // above.
                            switch (spinner.SelectedItemPosition)
                            {
                                case 0:
                                    obj.CalculationMode = HeatExchanger.HeatExchangerCalcMode.HotOutletTemperature;
                                    break;
                                case 1:
                                    obj.CalculationMode = HeatExchanger.HeatExchangerCalcMode.ColdOutletTemperature;
                                    break;
                                case 2:
                                    obj.CalculationMode = HeatExchanger.HeatExchangerCalcMode.OutletTemperatures;
                                    break;
                                case 3:
                                    obj.CalculationMode = HeatExchanger.HeatExchangerCalcMode.OutletTemperaturesUA;
                                    break;
                                case 4:
                                    obj.CalculationMode = HeatExchanger.HeatExchangerCalcMode.Area;
                                    break;
                                case 5:
                                    obj.CalculationMode = HeatExchanger.HeatExchangerCalcMode.ShellandTubeRating;
                                    break;
                                case 6:
                                    obj.CalculationMode = HeatExchanger.HeatExchangerCalcMode.ShellandTubeDesign;
                                    break;
                                case 7:
                                    obj.CalculationMode = HeatExchanger.HeatExchangerCalcMode.PinchPoint;
                                    break;
                                case 8:
                                    obj.CalculationMode = HeatExchanger.HeatExchangerCalcMode.CalcAreaOnly;
                                    break;
                            }
                        });

                    // Fixed help text listing the inputs each mode needs, shown as one description
                    // row. It does not change with the selected mode.
                    var sb = new StringBuilder();
                    sb.AppendLine("Required input parameters for each calculation mode:");
                    sb.AppendLine();
                    sb.AppendLine("Hot Fluid Outlet Temperature: Cold Fluid Outlet Temperature, Overall HTC and Area");
                    sb.AppendLine("Cold Fluid Outlet Temperature: Hot Fluid Outlet Temperature, Overall HTC and Area");
                    sb.AppendLine("Outlet Temperatures: Area and Heat Exchanged");
                    sb.AppendLine("Outlet Temperatures (UA): Overall HTC and Area");
                    sb.AppendLine("Area: Overall HTC and Outlet Temperature for one of the fluids");
                    sb.AppendLine("Shell and Tube (Rating): Exchanger Geometry (input on separate window)");
                    sb.AppendLine("Shell and Tube (Design): Outlet Temperatures and Exchanger Geometry (input on separate tab)");
                    sb.AppendLine("Pinch Point: Overall HTC and MITA");
                    sb.AppendLine("*Pressure drop is required for both fluids except for Shell and Tube Rating mode.");

                    Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, sb.ToString());

                    // Opens ShellAndTubeEditorView for SimObject in a dialog. Unlike the pipe
                    // dialogs, no layout params are set on the editor.
                    Shared.CreateAndAddButtonRow(this, Resource.Id.opv_editor_panel, "Edit Shell and Tube Properties",
                        (sen, e2, button) =>
                        {
                            AlertDialog.Builder builder = new AlertDialog.Builder(this.Context);
                            var editor = new ShellAndTubeEditorView(this.Context, SimObject);
                            builder.SetView(editor);
                            builder.Create().Show();
                        });

                        // Flow direction positions follow the flowdir array: Parallelflow 0,
                        // Counterflow 1. The default position 0 is therefore parallel.
                        var dir = 0;
                        switch (obj.FlowDir)
                        {
                            case HeatExchanger.FlowDirection.Counterflow:
                                dir = 1;
                                break;
                            case HeatExchanger.FlowDirection.Parallelflow:
                                dir = 0;
                                break;
                        }

                        Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Flow Direction", Resources.GetStringArray(Resource.Array.flowdir), dir,
                            (sen, e2, spinner) =>
                            {
                                switch (spinner.SelectedItemPosition)
                                {
                                    case 0:
                                        obj.FlowDir = HeatExchanger.FlowDirection.Parallelflow;
                                        break;
                                    case 1:
                                        obj.FlowDir = HeatExchanger.FlowDirection.Counterflow;
                                        break;
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Flow Direction"));

                        // The defined temperature maps to stemp: Cold 0, Hot 1.
                        var sft = 0;
                        switch (obj.DefinedTemperature)
                        {
                            case HeatExchanger.SpecifiedTemperature.Cold:
                                sft = 0;
                                break;
                            case HeatExchanger.SpecifiedTemperature.Hot:
                                sft = 1;
                                break;
                        }

                        Shared.CreateAndAddSpinnerRow(this, Resource.Id.opv_editor_panel, "Defined Temperature (for Calc Area Mode)", Resources.GetStringArray(Resource.Array.stemp), sft,
                            (sen, e2, spinner) =>
                            {
                                switch (spinner.SelectedItemPosition)
                                {
                                    case 0:
                                        obj.DefinedTemperature = HeatExchanger.SpecifiedTemperature.Cold;
                                        break;
                                    case 1:
                                        obj.DefinedTemperature = HeatExchanger.SpecifiedTemperature.Hot;
                                        break;
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Defined Temperature (for Calc Area Mode)"));

                        // Both pressure drops use the deltaP unit and are stored in SI on their
                        // own side.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Pressure Drop (Hot Fluid) (" + su.deltaP + ")", UnitsConverter.ConvertFromSI(su.deltaP, obj.HotSidePressureDrop),
                            (sen, e2, box) =>
                            {
                               
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.HotSidePressureDrop = UnitsConverter.ConvertToSI(su.deltaP, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Pressure Drop (Hot Fluid)"));


                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Pressure Drop (Cold Fluid) (" + su.deltaP + ")", UnitsConverter.ConvertFromSI(su.deltaP, obj.ColdSidePressureDrop),
                            (sen, e2, box) =>
                            {
                               
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.ColdSidePressureDrop = UnitsConverter.ConvertToSI(su.deltaP, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Pressure Drop (Cold Fluid)"));


                        // The cold outlet is listed before the hot outlet. Both are always
                        // editable, and the mode decides which of them the solver uses.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Outlet Temperature (Cold Fluid) (" + su.temperature + ")", UnitsConverter.ConvertFromSI(su.temperature, obj.ColdSideOutletTemperature),
                            (sen, e2, box) =>
                            {
                              
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.ColdSideOutletTemperature = UnitsConverter.ConvertToSI(su.temperature, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Outlet Temperature (Cold Fluid)"));


                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Outlet Temperature (Hot Fluid) (" + su.temperature + ")", UnitsConverter.ConvertFromSI(su.temperature, obj.HotSideOutletTemperature),
                            (sen, e2, box) =>
                            {
                              
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.HotSideOutletTemperature = UnitsConverter.ConvertToSI(su.temperature, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Outlet Temperature (Hot Fluid)"));


                        // The overall coefficient uses the heat-transfer-coefficient unit.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Overall HTC (" + su.heat_transf_coeff + ")", UnitsConverter.ConvertFromSI(su.heat_transf_coeff, obj.OverallCoefficient),
                            (sen, e2, box) =>
                            {
                                
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.OverallCoefficient = UnitsConverter.ConvertToSI(su.heat_transf_coeff, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Overall HTC"));


                        // The area uses the area unit; Q below uses the heat-flow unit.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Heat Exchange Area (" + su.area + ")", UnitsConverter.ConvertFromSI(su.area, obj.Area),
                            (sen, e2, box) =>
                            {
                               
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.Area = UnitsConverter.ConvertToSI(su.area, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Heat Exchange Area"));


                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Heat Exchanged (" + su.heatflow + ")", UnitsConverter.ConvertFromSI(su.heatflow, obj.Q),
                            (sen, e2, box) =>
                            {
                                
                                if (e2.Text.ToString().IsValidDoubleExpression())
                                {
                                    box.SetTextColor(Color.White);
                                    obj.Q = UnitsConverter.ConvertToSI(su.heatflow, e2.Text.ToString().ParseExpressionToDouble());
                                }
                                else
                                {
                                    box.SetTextColor(Color.Red);
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Heat Exchanged"));


                        // MITA is converted with deltaT because it is a temperature difference.
                        // This row and the efficiency row read box.Text and ignore invalid input
                        // without changing the colour.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Minimum Temperature Difference (" + su.deltaT + ")", UnitsConverter.ConvertFromSI(su.deltaT, obj.MITA),
                            (sen, e2, box) =>
                            {
                                if (box.Text.IsValidDoubleExpression())
                                {
                                    obj.MITA = UnitsConverter.ConvertToSI(su.deltaT, box.Text.ParseExpressionToDouble());
                                }
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("MITA"));

                        // The heat transfer efficiency is a percentage stored as typed.
                        Shared.CreateAndAddTextBoxRow(this, Resource.Id.opv_editor_panel, nf, "Heat Transfer Efficiency (%)", obj.ThermalEfficiency,
                            (sen, e2, box) =>
                            {
                                if (box.Text.IsValidDoubleExpression())
                                {
                                    obj.ThermalEfficiency = box.Text.ParseExpressionToDouble();
                                }
                            });

                        // The flag is set from box.Checked after the change.
                        Shared.CreateAndAddCheckBoxRow(this, Resource.Id.opv_editor_panel, "Ignore LMTD Error", obj.IgnoreLMTDError,
                            (sen, e2, box) =>
                            {
                                obj.IgnoreLMTDError = box.Checked;
                            });

                        Shared.CreateAndAddDescriptionRow(this, Resource.Id.opv_editor_panel, SimObject.GetPropertyDescription("Ignore LMTD Error"));

                    }
                    break;

                // Any type not listed adds nothing beyond the general rows.
                default:
                    break;


            }

        }

    }

}
