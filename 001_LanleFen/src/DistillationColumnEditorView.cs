/*
 * Builds an Android form that edits one distillation column in place. Every row's callback writes
 * straight into the column's stages, stream assignments, specifications and solver settings, with
 * no separate save step. Initialize runs once at construction. It first reconciles the column's
 * material and energy stream tables with the connectors attached on the flowsheet, then builds
 * rows from those reconciled tables, and finally calls GetInitialEstimatesEditor to append the
 * initial-estimate tables. Quantities are shown in the flowsheet's selected unit system and
 * converted back to SI when edited. The stage count and per-stage pressures are edited in pop-up
 * dialogs opened from button rows.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using Android.App;
using Android.Content;
using Android.Widget;
using Android.Views;
using Android.Text;

using LanleFen.Code;
using PortableDTL.DTL.SimulationObjects.UnitOperations;
using PortableInterfaces;
using PortableSharedClasses.SystemsOfUnits;
using PortableInterfaces.Enums;
using PortableDTL.UnitOperations.Auxiliary.SepOps;
using PortableDTL;
using Android.Graphics;

namespace LanleFen
{
    /// <summary>
    /// A vertical form view bound to a single DistillationColumn. All of its rows are placed in one
    /// inner vertical layout and read or write the column directly.
    /// </summary>
    public class DistillationColumnEditorView : LinearLayout
    {
        /// <summary>
        /// The column being edited. Every callback captured in Initialize keeps using this
        /// reference for the life of the view.
        /// </summary>
        public DistillationColumn column;

        /// <summary>
        /// These three framework constructors leave column null, so Initialize returns at once and
        /// the view stays empty. Only the constructor that takes a column builds the form.
        /// </summary>
        public DistillationColumnEditorView(Context context) : base(context) => Initialize();

        public DistillationColumnEditorView(Context context, Android.Util.IAttributeSet attrs) : base(context, attrs) => Initialize();

        public DistillationColumnEditorView(Context context, Android.Util.IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle) => Initialize();

        /// <summary>
        /// column must be assigned before Initialize runs, because Initialize reads it first and
        /// builds nothing when it is null.
        /// </summary>
        public DistillationColumnEditorView(Context context, DistillationColumn obj) : base(context)
        {
            column = obj;
            Initialize();
        }

        void Initialize()
        {
            if (column == null) return;

            FocusableInTouchMode = true;
            // Fills the parent's width, sizes its height to content, and takes weight 1 inside a
            // weighted parent layout.
            LayoutParameters = new LayoutParams(WindowManagerLayoutParams.MatchParent, WindowManagerLayoutParams.WrapContent, 1.0f);

            // su and nf are read once here and captured by every callback below. The form keeps
            // using them for display and parsing for its whole lifetime.
            var su = column.GetFlowsheet().FlowsheetOptions.SelectedUnitSystem;
            var nf = column.GetFlowsheet().FlowsheetOptions.NumberFormat;

            LinearLayout linearLayoutH = new LinearLayout(Context);
            linearLayoutH.Orientation = Orientation.Vertical;
            // This fixed Id is passed, together with this view, to every row helper call in
            // Initialize. The stage dialog uses Id 1001 the same way for its own layout.
            linearLayoutH.Id = 1000;
            linearLayoutH.LayoutParameters = new LayoutParams(WindowManagerLayoutParams.MatchParent, WindowManagerLayoutParams.WrapContent, 1.0f);

            AddView(linearLayoutH);

            Shared.CreateAndAddLabelBoxRow(this, linearLayoutH.Id, "MAIN PROPERTIES");

            // Opens a dialog whose only content is a number picker that resizes the column's stage
            // list.
            Shared.CreateAndAddButtonRow(this, linearLayoutH.Id, "Define Number of Stages", (arg1, arg2, arg3) =>
            {
                var np = new NumberPicker(this.Context);
                np.SetBackgroundColor(Color.ParseColor("#ff353c51"));
                // The picker bounds the stage count to 3 through 100. It starts at the column's
                // current NumberOfStages.
                np.MinValue = 3;
                np.MaxValue = 100;
                np.Value = column.NumberOfStages;
                // This fires for each step the picker moves, so Stages is resized step by step and
                // immediately. The dialog has no confirm or cancel button, so there is nothing to
                // roll back.
                np.ValueChanged += (sender, e) =>
                {
                    var nstages = e.NewVal;
                    column.NumberOfStages = nstages;
                    var required = nstages;
                    var current = column.Stages.Count;
                    // diff is the number of stages to add (positive) or remove (negative). When
                    // the count is unchanged, the list is left alone.
                    var diff = required - current;
                    if (diff != 0)
                    {
                        if (diff < 0)
                        {
                            // Removes -diff stages starting at index required-1, which keeps the
                            // last stage at the end. Example: going from 10 stages to 8 gives diff
                            // -2 and RemoveRange(7, 2). That drops indexes 7 and 8, the former
                            // index 9 becomes index 7, and Count is 8.
                            column.Stages.RemoveRange(required - 1, -diff);
                        }
                        else if (diff > 0)
                        {
                            for (var i = 0; i < diff; i++)
                            {
                                // Each new stage is inserted just before the last one, so the last
                                // stage stays at the end. New stages start at 101325 Pa and
                                // efficiency 1.0, with a fresh Guid string as their ID.
                                column.Stages.Insert(column.Stages.Count - 1, new Stage(Guid.NewGuid().ToString()) { P = 101325, Efficiency = 1.0 });
                                // Names the stage just inserted after its zero-based index.
                                // Example: with 5 stages, the insert lands at index 4, Count
                                // becomes 6, and the name is "Stage 4".
                                column.Stages[column.Stages.Count - 2].Name = "Stage " + (column.Stages.Count - 2).ToString();
                            }
                        }
                    }
                };
                var editor = new AlertDialog.Builder(this.Context);
                editor.SetView(np);
                editor.Create().Show();
            });

            Shared.CreateAndAddButtonRow(this, linearLayoutH.Id, "Edit Stages", (arg1, arg2, arg3) =>
            {
                // Opens a scrollable dialog listing every stage with an editable name and
                // pressure. Edits go straight to the Stage objects as they are typed.
                var scrollv = new ScrollView(this.Context);
                scrollv.SetBackgroundColor(Color.ParseColor("#ff353c51"));
                var layout = new LinearLayout(this.Context);
                layout.Orientation = Orientation.Vertical;
                layout.Id = 1001;
                scrollv.AddView(layout, 0);
                // Collects the box returned for each stage row, in stage order. Interpolate
                // Pressures reads the first and last of these as pressures and rewrites the ones
                // in between.
                List<EditText> tlist = new List<EditText>();
                Shared.CreateAndAddLabelBoxRow(scrollv, layout.Id, "EDIT STAGES");
                Shared.CreateAndAddLabelBoxRow(scrollv, layout.Id, "Number / Name / Pressure");
                foreach (var stage in column.Stages)
                {
                    // The number shown is the stage's 1-based position, and the pressure is shown
                    // in the selected pressure unit. The first callback stores the name text. The
                    // second stores the pressure in SI only when the text parses, so invalid input
                    // leaves P unchanged.
                    tlist.Add(Shared.CreateAndAddDoubleTextBoxRow(scrollv, layout.Id, stage.Name, nf, (column.Stages.IndexOf(stage) + 1).ToString(),
                    UnitsConverter.ConvertFromSI(su.pressure, stage.P),
                    (arg1x, arg2x, arg3x) =>
                    {
                        stage.Name = arg3x.Text;
                    },
                    (arg1x, arg2x, arg3x) =>
                    {
                        if (Shared.IsValidDouble(arg3x.Text))
                        {
                            stage.P = UnitsConverter.ConvertToSI(su.pressure, Double.Parse(arg3x.Text));
                        }
                    }));
                }
                // Linearly interpolates the inner stages between the first and last box values,
                // working in display units. Example: 5 stages with ends of 100 and 200 give 125,
                // 150 and 175 for indexes 1 to 3. The end stages are not written here.
                Shared.CreateAndAddButtonRow(scrollv, layout.Id, "Interpolate Pressures", (arg1x, arg2x, arg3x) =>
                {
                    var p1 = tlist[0].Text.ToDoubleFromCurrent();
                    var p2 = tlist[tlist.Count - 1].Text.ToDoubleFromCurrent();
                    var nst = tlist.Count;
                    for (var i = 1; i < nst - 1; i++)
                    {
                        // Each inner value is formatted with nf and then parsed back before
                        // conversion to SI. The stored pressure therefore carries the same
                        // rounding as the displayed text.
                        tlist[i].Text = ((p1 + (p2 - p1) * i / (nst - 1))).ToString(nf);
                        column.Stages[i].P = UnitsConverter.ConvertToSI(su.pressure, Double.Parse(tlist[i].Text));
                    }
                });
                Shared.CreateAndAddDescriptionRow(scrollv, layout.Id, "Calculate inner pressures using end stage defined values.");
                var editor = new AlertDialog.Builder(this.Context);
                scrollv.VerticalScrollBarEnabled = true;
                scrollv.ScrollbarFadingEnabled = false;
                editor.SetView(scrollv);
                editor.Create().Show();
            });

            // Collects the names of the flowsheet objects attached to the column, grouped by
            // connector name. Feed and reboiler connectors are inputs, so their source object is
            // taken. Side, Distillate, Bottoms and Condenser connectors are outputs, so their
            // destination object is taken. These names serve as StreamID and dictionary key in the
            // stream tables, and as keys into the flowsheet's SimulationObjects.
            var feedstoappend = column.GraphicObject.InputConnectors.Where(x => x.IsAttached && x.ConnectorName.Contains("Feed")).Select(x2 => x2.AttachedConnector.AttachedFrom.Name).ToList();
            var sidedrawstoappend = column.GraphicObject.OutputConnectors.Where(x => x.IsAttached && x.ConnectorName.Contains("Side")).Select(x2 => x2.AttachedConnector.AttachedTo.Name).ToList();
            var distillatetoappend = column.GraphicObject.OutputConnectors.Where(x => x.IsAttached && x.ConnectorName.Contains("Distillate")).Select(x2 => x2.AttachedConnector.AttachedTo.Name).ToList();
            var bottomstoappend = column.GraphicObject.OutputConnectors.Where(x => x.IsAttached && x.ConnectorName.Contains("Bottoms")).Select(x2 => x2.AttachedConnector.AttachedTo.Name).ToList();
            var reboilerstoappend = column.GraphicObject.InputConnectors.Where(x => x.IsAttached && x.ConnectorName.Contains("Reboiler")).Select(x2 => x2.AttachedConnector.AttachedFrom.Name).ToList();
            var condenserstoappend = column.GraphicObject.OutputConnectors.Where(x => x.IsAttached && x.ConnectorName.Contains("Condenser")).Select(x2 => x2.AttachedConnector.AttachedTo.Name).ToList();

            // Adds a Feed entry for each attached feed that is not yet listed. Presence is tested
            // by StreamID across the values, so existing entries keep their stage assignment and
            // settings.
            foreach (var id in feedstoappend)
            {
                if (column.MaterialStreams.Values.Where(x => x.StreamID == id).Count() == 0)
                {
                    column.MaterialStreams.Add(id, new StreamInformation()
                    {
                        StreamID = id,
                        ID = id,
                        StreamType = StreamInformation.Type.Material,
                        StreamBehavior = StreamInformation.Behavior.Feed,
                    });
                }
            }

            // Same as for feeds, but entries are marked Sidedraw. This is the marker the side-draw
            // spec rows look for later.
            foreach (var id in sidedrawstoappend)
            {
                if (column.MaterialStreams.Values.Where(x => x.StreamID == id).Count() == 0)
                {
                    column.MaterialStreams.Add(id, new StreamInformation()
                    {
                        StreamID = id,
                        ID = id,
                        StreamType = StreamInformation.Type.Material,
                        StreamBehavior = StreamInformation.Behavior.Sidedraw,
                    });
                }
            }

            // Adds any missing distillate product entry, marked Distillate.
            foreach (var id in distillatetoappend)
            {
                if (column.MaterialStreams.Values.Where(x => x.StreamID == id).Count() == 0)
                {
                    column.MaterialStreams.Add(id, new StreamInformation()
                    {
                        StreamID = id,
                        ID = id,
                        StreamType = StreamInformation.Type.Material,
                        StreamBehavior = StreamInformation.Behavior.Distillate,
                    });
                }
            }

            // Adds any missing bottoms product entry, marked BottomsLiquid.
            foreach (var id in bottomstoappend)
            {
                if (column.MaterialStreams.Values.Where(x => x.StreamID == id).Count() == 0)
                {
                    column.MaterialStreams.Add(id, new StreamInformation()
                    {
                        StreamID = id,
                        ID = id,
                        StreamType = StreamInformation.Type.Material,
                        StreamBehavior = StreamInformation.Behavior.BottomsLiquid,
                    });
                }
            }

            // Entries are queued here and removed after the loop, because removing from the
            // dictionary while enumerating its Values would throw. An entry is dropped if its
            // stream is no longer on any material connector or no longer exists in the flowsheet.
            var matstoremove = new List<string>();
            foreach (var m in column.MaterialStreams.Values)
            {
                if (!feedstoappend.Contains(m.StreamID) && !sidedrawstoappend.Contains(m.StreamID) &&
                    !distillatetoappend.Contains(m.StreamID) && !bottomstoappend.Contains(m.StreamID))
                {
                    matstoremove.Add(m.ID);
                }
                if (!column.GetFlowsheet().SimulationObjects.ContainsKey(m.StreamID))
                {
                    matstoremove.Add(m.ID);
                }
            }
            // An entry can be queued by both tests above. The ContainsKey check makes the second
            // removal of the same id harmless.
            foreach (var id in matstoremove)
            {
                if (column.MaterialStreams.ContainsKey(id)) column.MaterialStreams.Remove(id);
            }

            // Energy entries reuse the Behavior enum to mark which end they belong to. A condenser
            // duty is stored as Distillate and a reboiler duty as BottomsLiquid, and the STREAMS
            // rows below label them by this marker.
            foreach (var id in condenserstoappend)
            {
                if (column.EnergyStreams.Values.Where(x => x.StreamID == id).Count() == 0)
                {
                    column.EnergyStreams.Add(id, new StreamInformation()
                    {
                        StreamID = id,
                        ID = id,
                        StreamType = StreamInformation.Type.Energy,
                        StreamBehavior = StreamInformation.Behavior.Distillate,
                    });
                }
            }

            foreach (var id in reboilerstoappend)
            {
                if (column.EnergyStreams.Values.Where(x => x.StreamID == id).Count() == 0)
                {
                    column.EnergyStreams.Add(id, new StreamInformation()
                    {
                        StreamID = id,
                        ID = id,
                        StreamType = StreamInformation.Type.Energy,
                        StreamBehavior = StreamInformation.Behavior.BottomsLiquid,
                    });
                }
            }

            // Prunes energy entries the same way as the material ones: they are queued during
            // enumeration and removed afterwards, tolerating ids queued twice.
            var energstoremove = new List<string>();

            foreach (var m in column.EnergyStreams.Values)
            {
                if (!reboilerstoappend.Contains(m.StreamID) && !condenserstoappend.Contains(m.StreamID))
                {
                    energstoremove.Add(m.ID);
                }
                if (!column.GetFlowsheet().SimulationObjects.ContainsKey(m.StreamID))
                {
                    energstoremove.Add(m.ID);
                }
            }
            foreach (var id in energstoremove)
            {
                if (column.EnergyStreams.ContainsKey(id)) column.EnergyStreams.Remove(id);
            }

            // Both lists get a blank first entry, so spinner position 0 means no stage and
            // position k maps to Stages[k-1]. Names are shown to the user while IDs are stored. An
            // AssociatedStage of "" therefore selects the blank row.
            var stages = column.Stages.Select<Stage, string>(x => x.Name).ToList();
            stages.Insert(0, "");

            var stageIDs = column.Stages.Select<Stage, string>(x => x.ID).ToList();
            stageIDs.Insert(0, "");

            Shared.CreateAndAddLabelBoxRow(this, linearLayoutH.Id, "STREAMS");
            // The SimulationObjects indexer in these rows relies on the pruning above. Every
            // remaining StreamID is known to exist in the flowsheet, otherwise the lookup would
            // throw. Each row is labelled with the object's tag.
            foreach (var si in column.MaterialStreams.Values)
            {
                if (si.StreamBehavior == StreamInformation.Behavior.Feed)
                {
                    Shared.CreateAndAddSpinnerRow(this, linearLayoutH.Id, "[FEED] " + column.GetFlowsheet().SimulationObjects[si.StreamID].GraphicObject.Tag,
                                                  stages, stageIDs.IndexOf(si.AssociatedStage), (arg1, arg2, arg3x) =>
                                                  {
                                                      // Stores the stage ID at the chosen position, or ""
                                                      // when the blank first entry is chosen.
                                                      si.AssociatedStage = stageIDs[arg2.Position];
                                                  });
                }
                else if (si.StreamBehavior == StreamInformation.Behavior.Sidedraw)
                {
                    Shared.CreateAndAddSpinnerRow(this, linearLayoutH.Id, "[SIDEDRAW] " + column.GetFlowsheet().SimulationObjects[si.StreamID].GraphicObject.Tag,
                                                  stages, stageIDs.IndexOf(si.AssociatedStage), (arg1, arg2, arg3x) =>
                                                  {
                                                      si.AssociatedStage = stageIDs[arg2.Position];
                                                  });
                }
                else if (si.StreamBehavior == StreamInformation.Behavior.Distillate)
                {
                    Shared.CreateAndAddSpinnerRow(this, linearLayoutH.Id, "[DISTILLATE] " + column.GetFlowsheet().SimulationObjects[si.StreamID].GraphicObject.Tag,
                                                  stages, stageIDs.IndexOf(si.AssociatedStage), (arg1, arg2, arg3x) =>
                                                  {
                                                      si.AssociatedStage = stageIDs[arg2.Position];
                                                  });
                }
                else if (si.StreamBehavior == StreamInformation.Behavior.BottomsLiquid)
                {
                    Shared.CreateAndAddSpinnerRow(this, linearLayoutH.Id, "[BOTTOMS] " + column.GetFlowsheet().SimulationObjects[si.StreamID].GraphicObject.Tag,
                                                  stages, stageIDs.IndexOf(si.AssociatedStage), (arg1, arg2, arg3x) =>
                                                  {
                                                      si.AssociatedStage = stageIDs[arg2.Position];
                                                  });
                }
            }
            // Condenser and reboiler duties are told apart only by the Behavior marker set during
            // reconciliation.
            foreach (var si in column.EnergyStreams.Values)
            {
                if (si.StreamBehavior == StreamInformation.Behavior.Distillate)
                {
                    Shared.CreateAndAddSpinnerRow(this, linearLayoutH.Id, "[COND. DUTY] " + column.GetFlowsheet().SimulationObjects[si.StreamID].GraphicObject.Tag,
                                                  stages, stageIDs.IndexOf(si.AssociatedStage), (arg1, arg2, arg3x) =>
                                                  {
                                                      si.AssociatedStage = stageIDs[arg2.Position];
                                                  });
                }
                else if (si.StreamBehavior == StreamInformation.Behavior.BottomsLiquid)
                {
                    Shared.CreateAndAddSpinnerRow(this, linearLayoutH.Id, "[REB. DUTY] " + column.GetFlowsheet().SimulationObjects[si.StreamID].GraphicObject.Tag,
                                                  stages, stageIDs.IndexOf(si.AssociatedStage), (arg1, arg2, arg3x) =>
                                                  {
                                                      si.AssociatedStage = stageIDs[arg2.Position];
                                                  });
                }
            }

            Shared.CreateAndAddLabelBoxRow(this, linearLayoutH.Id, "SIDE DRAW SPECS");
            // The callback treats position 0 as liquid and 1 as vapor, and the initial selection
            // is found by searching this array for "L" or "V". The resource array is therefore
            // expected to hold those two strings in that order.
            var ssps = Resources.GetStringArray(Resource.Array.sidestripperphases).ToList();
            foreach (var si in column.MaterialStreams.Values)
            {
                // Any phase other than L or V is shown as L.
                var phaseval = "L";
                switch (si.StreamPhase)
                {
                    case StreamInformation.Phase.L:
                        phaseval = "L";
                        break;
                    case StreamInformation.Phase.V:
                        phaseval = "V";
                        break;
                }
                // Only side draws get a phase and a flow row. Feeds and products are skipped here.
                if (si.StreamBehavior == StreamInformation.Behavior.Sidedraw)
                {
                    Shared.CreateAndAddSpinnerRow(this, linearLayoutH.Id, column.GetFlowsheet().SimulationObjects[si.StreamID].GraphicObject.Tag + " / Draw Phase", ssps, ssps.IndexOf(phaseval), (arg1, arg2, arg3x) =>
                    {
                        switch (arg2.Position)
                        {
                            case 0:
                                si.StreamPhase = StreamInformation.Phase.L;
                                break;
                            case 1:
                                si.StreamPhase = StreamInformation.Phase.V;
                                break;
                        }
                    });
                    // The draw rate is shown in the selected molar flow unit and stored in SI.
                    // Text that does not parse is ignored.
                    Shared.CreateAndAddTextBoxRow(this, linearLayoutH.Id, nf, column.GetFlowsheet().SimulationObjects[si.StreamID].GraphicObject.Tag + " / Molar Flow (" + su.molarflow + ")", UnitsConverter.ConvertFromSI(su.molarflow, si.FlowRate.Value), (arg1, arg2, arg3x) =>
                    {
                        if (Shared.IsValidDouble(arg3x.Text))
                        {
                            si.FlowRate.Value = UnitsConverter.ConvertToSI(su.molarflow, Double.Parse(arg3x.Text));
                        }
                    });
                }
            }

            // The blank first entry lets a spec have no component; it is stored as "".
            var compounds = column.GetFlowsheet().SelectedCompounds.Keys.ToList(); compounds.Insert(0, "");

            var specItems = Resources.GetStringArray(Resource.Array.specificationtypes);

            // Unit choices offered to both specs. They are the amount, mass flow, molar flow and
            // heat flow units of the selected system, followed by four fixed labels, with a blank
            // entry at position 0.
            var units = su.GetUnitSet(UnitOfMeasure.amount);
            units.AddRange(su.GetUnitSet(UnitOfMeasure.massflow));
            units.AddRange(su.GetUnitSet(UnitOfMeasure.molarflow));
            units.AddRange(su.GetUnitSet(UnitOfMeasure.heatflow));
            units.AddRange(new string[] { "% M/M", "% W/W", "M", "We" });
            units.Insert(0, "");

            // Maps each spec type to its position in the specificationtypes array. The spinner
            // callbacks below invert the same 0 to 8 mapping, so the resource order, this switch
            // and those switches must change together. A type not listed here leaves the index at
            // 0.
            int cspecidx = 0, rspecidx = 0;

            switch (column.Specs["C"].SType)
            {
                case ColumnSpec.SpecType.Component_Mass_Flow_Rate:
                    cspecidx = 0;
                    break;
                case ColumnSpec.SpecType.Component_Recovery:
                    cspecidx = 1;
                    break;
                case ColumnSpec.SpecType.Stream_Ratio:
                    cspecidx = 2;
                    break;
                case ColumnSpec.SpecType.Component_Fraction:
                    cspecidx = 3;
                    break;
                case ColumnSpec.SpecType.Heat_Duty:
                    cspecidx = 4;
                    break;
                case ColumnSpec.SpecType.Component_Molar_Flow_Rate:
                    cspecidx = 5;
                    break;
                case ColumnSpec.SpecType.Product_Molar_Flow_Rate:
                    cspecidx = 6;
                    break;
                case ColumnSpec.SpecType.Product_Mass_Flow_Rate:
                    cspecidx = 7;
                    break;
                case ColumnSpec.SpecType.Temperature:
                    cspecidx = 8;
                    break;
            }

            // Same mapping for the reboiler spec, which is stored under key "R".
            switch (column.Specs["R"].SType)
            {
                case ColumnSpec.SpecType.Component_Mass_Flow_Rate:
                    rspecidx = 0;
                    break;
                case ColumnSpec.SpecType.Component_Recovery:
                    rspecidx = 1;
                    break;
                case ColumnSpec.SpecType.Stream_Ratio:
                    rspecidx = 2;
                    break;
                case ColumnSpec.SpecType.Component_Fraction:
                    rspecidx = 3;
                    break;
                case ColumnSpec.SpecType.Heat_Duty:
                    rspecidx = 4;
                    break;
                case ColumnSpec.SpecType.Component_Molar_Flow_Rate:
                    rspecidx = 5;
                    break;
                case ColumnSpec.SpecType.Product_Molar_Flow_Rate:
                    rspecidx = 6;
                    break;
                case ColumnSpec.SpecType.Product_Mass_Flow_Rate:
                    rspecidx = 7;
                    break;
                case ColumnSpec.SpecType.Temperature:
                    rspecidx = 8;
                    break;
            }

            Shared.CreateAndAddLabelBoxRow(this, linearLayoutH.Id, "CONDENSER SPECIFICATION");

            // Writes the chosen type straight into the condenser spec, stored under key "C".
            Shared.CreateAndAddSpinnerRow(this, linearLayoutH.Id, "Specification", specItems, cspecidx, (arg1, arg2, arg3x) => {
                switch (arg2.Position)
                {
                    case 0:
                        column.Specs["C"].SType = ColumnSpec.SpecType.Component_Mass_Flow_Rate;
                        break;
                    case 1:
                        column.Specs["C"].SType = ColumnSpec.SpecType.Component_Recovery;
                        break;
                    case 2:
                        column.Specs["C"].SType = ColumnSpec.SpecType.Stream_Ratio;
                        break;
                    case 3:
                        column.Specs["C"].SType = ColumnSpec.SpecType.Component_Fraction;
                        break;
                    case 4:
                        column.Specs["C"].SType = ColumnSpec.SpecType.Heat_Duty;
                        break;
                    case 5:
                        column.Specs["C"].SType = ColumnSpec.SpecType.Component_Molar_Flow_Rate;
                        break;
                    case 6:
                        column.Specs["C"].SType = ColumnSpec.SpecType.Product_Molar_Flow_Rate;
                        break;
                    case 7:
                        column.Specs["C"].SType = ColumnSpec.SpecType.Product_Mass_Flow_Rate;
                        break;
                    case 8:
                        column.Specs["C"].SType = ColumnSpec.SpecType.Temperature;
                        break;
                }
            });
            // Selects the spec's current compound, falling back to position 0 (blank) when its
            // ComponentID is not among the selected compounds.
            int i = 0;
            if (compounds.Contains(column.Specs["C"].ComponentID))
            {
                i = compounds.IndexOf(column.Specs["C"].ComponentID);
            }
            Shared.CreateAndAddSpinnerRow(this, linearLayoutH.Id, "Compound", compounds, i, (arg1, arg2, arg3x) => {
                column.Specs["C"].ComponentID = compounds[arg3x.SelectedItemPosition];
            });
            // SpecValue is stored exactly as typed, with no unit conversion. Its unit is whatever
            // the separate Units spinner selects.
            Shared.CreateAndAddTextBoxRow(this, linearLayoutH.Id, nf, "Value", column.Specs["C"].SpecValue, (arg1, arg2, arg3x) => {
                if (Shared.IsValidDouble(arg3x.Text))
                {
                    column.Specs["C"].SpecValue = Double.Parse(arg3x.Text);
                }
            });
            // A stored SpecUnit that is not in this list gives index -1 here. Position 0 stores
            // "".
            Shared.CreateAndAddSpinnerRow(this, linearLayoutH.Id, "Units", units, units.IndexOf(column.Specs["C"].SpecUnit), (arg1, arg2, arg3x) => {
                column.Specs["C"].SpecUnit = units[arg2.Position];
            });

            Shared.CreateAndAddLabelBoxRow(this, linearLayoutH.Id, "REBOILER SPECIFICATION");

            // The reboiler spec rows mirror the condenser ones field for field, but write to
            // Specs["R"].
            Shared.CreateAndAddSpinnerRow(this, linearLayoutH.Id, "Specification", specItems, rspecidx, (arg1, arg2, arg3x) => {
                switch (arg2.Position)
                {
                    case 0:
                        column.Specs["R"].SType = ColumnSpec.SpecType.Component_Mass_Flow_Rate;
                        break;
                    case 1:
                        column.Specs["R"].SType = ColumnSpec.SpecType.Component_Recovery;
                        break;
                    case 2:
                        column.Specs["R"].SType = ColumnSpec.SpecType.Stream_Ratio;
                        break;
                    case 3:
                        column.Specs["R"].SType = ColumnSpec.SpecType.Component_Fraction;
                        break;
                    case 4:
                        column.Specs["R"].SType = ColumnSpec.SpecType.Heat_Duty;
                        break;
                    case 5:
                        column.Specs["R"].SType = ColumnSpec.SpecType.Component_Molar_Flow_Rate;
                        break;
                    case 6:
                        column.Specs["R"].SType = ColumnSpec.SpecType.Product_Molar_Flow_Rate;
                        break;
                    case 7:
                        column.Specs["R"].SType = ColumnSpec.SpecType.Product_Mass_Flow_Rate;
                        break;
                    case 8:
                        column.Specs["R"].SType = ColumnSpec.SpecType.Temperature;
                        break;
                }
            });
            int j = 0;
            if (compounds.Contains(column.Specs["R"].ComponentID))
            {
                j = compounds.IndexOf(column.Specs["R"].ComponentID);
            }
            Shared.CreateAndAddSpinnerRow(this, linearLayoutH.Id, "Compound", compounds, j, (arg1, arg2, arg3x) => {
                column.Specs["R"].ComponentID = compounds[arg3x.SelectedItemPosition];
            });
            Shared.CreateAndAddTextBoxRow(this, linearLayoutH.Id, nf, "Value", column.Specs["R"].SpecValue, (arg1, arg2, arg3x) => {
                if (Shared.IsValidDouble(arg3x.Text))
                {
                    column.Specs["R"].SpecValue = Double.Parse(arg3x.Text);
                }
            });
            Shared.CreateAndAddSpinnerRow(this, linearLayoutH.Id, "Units", units, units.IndexOf(column.Specs["R"].SpecUnit), (arg1, arg2, arg3x) => {
                column.Specs["R"].SpecUnit = units[arg2.Position];
            });

            Shared.CreateAndAddLabelBoxRow(this, linearLayoutH.Id, "COLUMN SOLVER SETTINGS");

            // The order of these labels must match the numeric values of SolvingScheme, because
            // the enum is cast to and from the spinner position.
            string[] strarray = new string[]
                {
                    "Ideal K first, then Rigorous",
                    "Ideal H first, then Rigorous",
                    "Ideal K+H first, then Rigorous",
                    "Direct Rigorous"
                };

            Shared.CreateAndAddSpinnerRow(this, linearLayoutH.Id, "Solving Scheme", strarray.ToList(), (int)column.SolverScheme, (arg1, arg2, arg3x) =>
            {
                column.SolverScheme = (DistillationColumn.SolvingScheme)arg3x.SelectedItemPosition;
            });
            // The count is entered as a double and truncated to int. For example, 50.7 becomes 50.
            Shared.CreateAndAddTextBoxRow(this, linearLayoutH.Id, "N0", "Maximum Number of Iterations", column.MaxIterations, (arg1, arg2, arg3x) => {
                if (Shared.IsValidDouble(arg3x.Text))
                {
                    column.MaxIterations = (int)Double.Parse(arg3x.Text);
                }
            });
            // Both tolerances are shown in G6 format and stored exactly as typed.
            Shared.CreateAndAddTextBoxRow(this, linearLayoutH.Id, "G6", "Internal Loop Tolerance", column.InternalLoopTolerance, (arg1, arg2, arg3x) => {
                if (Shared.IsValidDouble(arg3x.Text))
                {
                    column.InternalLoopTolerance = Double.Parse(arg3x.Text);
                }
            });
            Shared.CreateAndAddTextBoxRow(this, linearLayoutH.Id, "G6", "External Loop Tolerance", column.ExternalLoopTolerance, (arg1, arg2, arg3x) => {
                if (Shared.IsValidDouble(arg3x.Text))
                {
                    column.ExternalLoopTolerance = Double.Parse(arg3x.Text);
                }
            });

            // Appends the estimate tables to the same inner layout, after all the other rows.
            GetInitialEstimatesEditor(linearLayoutH.Id);
        }
        /// <summary>
        /// Appends three editable text tables: temperatures with liquid and vapor/liquid2 flows,
        /// liquid composition, and vapor/liquid2 composition. Each table is parsed back into
        /// column.InitialEstimates on every text change. Checkboxes set the column's Use…Estimates
        /// flags, and a button refreshes all the tables from the last solution. lID must be the Id
        /// of the layout the rows belong in.
        /// </summary>
        public void GetInitialEstimatesEditor(int lID)
        {
            var su = column.GetFlowsheet().FlowsheetOptions.SelectedUnitSystem;
            var nf = column.GetFlowsheet().FlowsheetOptions.NumberFormat;
            var nff = column.GetFlowsheet().FlowsheetOptions.FractionNumberFormat;
            Shared.CreateAndAddLabelBoxRow(this, lID, "INITIAL ESTIMATES");
            Shared.CreateAndAddDescriptionRow(this, lID, "This feature allows you to override the initial estimates for temperature, flow and composition profiles in order to facilitate convergence.\nSeparate the values with spaces, using the same order as in the header.");
            Shared.CreateAndAddDescriptionRow(this, lID, "");
            Shared.CreateAndAddDescriptionRow(this, lID, "Current Temmperature Units: " + su.temperature);
            Shared.CreateAndAddDescriptionRow(this, lID, "Current Molar Flow Units: " + su.molarflow);
            Shared.CreateAndAddDescriptionRow(this, lID, "Phase Composition (Liquid/Vapor/Liquid2) in Molar Fractions.");
            Shared.CreateAndAddCheckBoxRow(this, lID, "Override Temperature Estimates", column.UseTemperatureEstimates, (o, e, sender) =>
            {
                column.UseTemperatureEstimates = sender.Checked;
            });
            Shared.CreateAndAddCheckBoxRow(this, lID, "Override Liquid Flow Estimates", column.UseLiquidFlowEstimates, (o, e, sender) =>
            {
                column.UseLiquidFlowEstimates = sender.Checked;
            });
            Shared.CreateAndAddCheckBoxRow(this, lID, "Override Vapor/Liquid2 Estimates", column.UseVaporFlowEstimates, (o, e, sender) =>
            {
                column.UseVaporFlowEstimates = sender.Checked;
            });
            Shared.CreateAndAddCheckBoxRow(this, lID, "Override Composition Estimates", column.UseCompositionEstimates, (o, e, sender) =>
            {
                column.UseCompositionEstimates = sender.Checked;
            });
            Shared.CreateAndAddLabelBoxRow(this, lID, "Variables");
            // Estimates are rebuilt when empty so the tables have rows. NSTG and nc come from that
            // data, and nc needs at least one stage at LiqCompositions[0].
            if (column.InitialEstimates.StageTemps.Count == 0) column.RebuildEstimates();
            var NSTG = column.InitialEstimates.StageTemps.Count;
            // i and j are captured by all three TextChanged handlers and by the button, so they
            // are shared counters. Every loop sets them back to 0 before use, and they also supply
            // the position shown in error messages.
            var i = 0;
            var j = 0;
            var nc = column.InitialEstimates.LiqCompositions[0].Keys.Count;
            StringBuilder sb = new StringBuilder();
            var ie = column.InitialEstimates;
            sb.AppendLine("stage temp liqflow vapliq2flow");
            for (i = 0; i < NSTG; i++)
            {
                sb.AppendLine(String.Format("{0} {1} {2} {3}", i + 1, ie.StageTemps[i].Value.ConvertFromSI(su.temperature).ToString(nf), ie.LiqMolarFlows[i].Value.ConvertFromSI(su.molarflow).ToString(nf), ie.VapMolarFlows[i].Value.ConvertFromSI(su.molarflow).ToString(nf)));
            }
            EditText ta1 = Shared.CreateAndAddFullMultilineTextBoxRow(this, lID, sb.ToString(), null);
            ta1.SetLines(10);
            TextView tstatus1 = Shared.CreateAndAddDescriptionRow(this, lID,
            "Current text input is OK.");
            // Listen for edits
            ta1.TextChanged += (sender, e) =>
            {
                try
                {
                    string[] lines = ta1.Text.Split('\n');
                    i = 0;
                    foreach (string line in lines)
                    {
                        if (i > 0 && i <= NSTG)
                        {
                            string[] values = line.Trim().Split(' ', '\t');
                            column.InitialEstimates.StageTemps[i - 1].Value = UnitsConverter.ConvertToSI(su.temperature, Convert.ToDouble(values[1]));
                            column.InitialEstimates.LiqMolarFlows[i - 1].Value = UnitsConverter.ConvertToSI(su.molarflow, Convert.ToDouble(values[2]));
                            column.InitialEstimates.VapMolarFlows[i - 1].Value = UnitsConverter.ConvertToSI(su.molarflow, Convert.ToDouble(values[3]));
                        }
                        i++;
                    }
                    tstatus1.Text = "Current text input is OK.";
                }
                catch (Exception ex)
                {
                    tstatus1.Text = String.Format("Error in current input, line {0}: " + ex.Message, i + 1);
                }
            };

            Shared.CreateAndAddLabelBoxRow(this, lID, "Liquid Composition");
            // sb is reused for each table. The composition header is "stage" followed by the
            // component names, and each row is the 1-based stage number followed by its fractions
            // in nff format.
            sb.Clear();
            sb.Append("stage");
            foreach (var c in ie.LiqCompositions[0].Keys)
            {
                sb.Append(" " + c);
            }
            sb.Append("\n");
            for (i = 0; i < NSTG; ++i)
            {
                sb.Append((i + 1).ToString());
                foreach (var p in ie.LiqCompositions[i].Values)
                {
                    sb.Append(" " + p.Value.ToString(nff));
                }
                sb.Append("\n");
            }
            EditText ta2 = Shared.CreateAndAddFullMultilineTextBoxRow(this, lID, sb.ToString(), null);
            ta2.SetLines(10);
            TextView tstatus2 = Shared.CreateAndAddDescriptionRow(this, lID,
            "Current text input is OK.");
            // comps fixes the order used to map table columns back to dictionary keys. It comes
            // from the liquid keys, and both composition parsers use it.
            var comps = ie.LiqCompositions[0].Keys.ToArray();
            // Listen for edits
            ta2.TextChanged += (sender, e) =>
            {
                try
                {
                    // Uses the same line scheme as the first table. Each stage line supplies nc
                    // fractions in fields 1 to nc.
                    string[] lines = ta2.Text.Split('\n');
                    i = 0;
                    foreach (string line in lines)
                    {
                        if (i > 0 && i <= NSTG)
                        {
                            string[] values = line.Trim().Split(' ', '\t');
                            j = 0;
                            while (j < nc)
                            {
                                // Writes field j+1 into component comps[j]. Fractions are stored
                                // as typed, with no normalization.
                                column.InitialEstimates.LiqCompositions[i - 1][comps[j]].Value =
                                Convert.ToDouble(values[j + 1]);
                                j++;
                            }
                        }
                        i++;
                    }
                    tstatus2.Text = "Current text input is OK.";
                }
                catch (Exception ex)
                {
                    tstatus2.Text = String.Format("Error in current input, line {0}, column {1}: " + ex.Message, i + 1, j + 2);
                }
            };

            Shared.CreateAndAddLabelBoxRow(this, lID, "Vapor/Liquid2 Composition");
            sb.Clear();
            sb.Append("stage");
            foreach (var c in ie.VapCompositions[0].Keys)
            {
                sb.Append(" " + c);
            }
            sb.Append("\n");
            for (i = 0; i < NSTG; ++i)
            {
                sb.Append((i + 1).ToString());
                foreach (var p in ie.VapCompositions[i].Values)
                {
                    sb.Append(" " + p.Value.ToString(nff));
                }
                sb.Append("\n");
            }
            EditText ta3 = Shared.CreateAndAddFullMultilineTextBoxRow(this, lID, sb.ToString(), null);
            ta3.SetLines(10);
            TextView tstatus3 = Shared.CreateAndAddDescriptionRow(this, lID,
            "Current text input is OK.");
            // Listen for edits
            ta3.TextChanged += (sender, e) =>
            {
                try
                {
                    // Parses the vapor/liquid2 table the same way, writing VapCompositions.
                    // Columns are mapped through comps, which follows the liquid component order.
                    string[] lines = ta3.Text.Split('\n');
                    i = 0;
                    foreach (string line in lines)
                    {
                        if (i > 0 && i <= NSTG)
                        {
                            string[] values = line.Trim().Split(' ', '\t');
                            j = 0;
                            while (j < nc)
                            {
                                column.InitialEstimates.VapCompositions[i - 1][comps[j]].Value =
                                Convert.ToDouble(values[j + 1]);
                                j++;
                            }
                        }
                        i++;
                    }
                    tstatus3.Text = "Current text input is OK.";

                }
                catch (Exception ex)
                {
                    tstatus3.Text = String.Format("Error in current input, line {0}, column {1}: " + ex.Message, i + 1, j + 2);
                }
            };

            // Rebuilds the estimates, copies the last solution profiles Tf, Vf, Lf, xf and yf into
            // them, and rewrites all three tables. Any exception while copying or formatting is
            // reported as the column having no solution yet.
            Shared.CreateAndAddButtonRow(this, lID, "Update Estimates from Current Solution", (o, e, sender) =>
            {
                try
                {
                    column.RebuildEstimates();
                    i = 0;
                    for (i = 0; i < NSTG; i++)
                    {
                        // Profiles are indexed by stage. The loop runs over NSTG, the stage count
                        // fixed when the editor was built.
                        ie.StageTemps[i].Value = column.Tf[i];
                        ie.VapMolarFlows[i].Value = column.Vf[i];
                        ie.LiqMolarFlows[i].Value = column.Lf[i];
                        for (j = 0; j < nc; j++)
                        {
                            // xf and yf are read as [stage][component], with components in comps
                            // order.
                            ie.LiqCompositions[i][comps[j]].Value = column.xf.ToArray()[i][j];
                            ie.VapCompositions[i][comps[j]].Value = column.yf.ToArray()[i][j];
                        }
                    }
                    sb.Clear();
                    sb.AppendLine("stage temp liqflow vapliq2flow");
                    for (i = 0; i < NSTG; i++)
                    {
                        sb.AppendLine(String.Format("{0} {1} {2} {3}", i + 1, ie.StageTemps[i].Value.ConvertFromSI(su.temperature).ToString(nf), ie.LiqMolarFlows[i].Value.ConvertFromSI(su.molarflow).ToString(nf), ie.VapMolarFlows[i].Value.ConvertFromSI(su.molarflow).ToString(nf)));
                    }
                    // Assigning Text raises TextChanged, so each table is reparsed into the
                    // estimates straight away, rounding them to the displayed nf and nff
                    // precision. The handler resets the shared i, which is harmless here because
                    // each following loop starts i at 0 again.
                    ta1.Text = sb.ToString();

                    sb.Clear();
                    sb.Append("stage");
                    foreach (var c in ie.LiqCompositions[0].Keys)
                    {
                        sb.Append(" " + c);
                    }
                    sb.Append("\n");
                    for (i = 0; i < NSTG; ++i)
                    {
                        sb.Append((i + 1).ToString());
                        foreach (var p in ie.LiqCompositions[i].Values)
                        {
                            sb.Append(" " + p.Value.ToString(nff));
                        }
                        sb.Append("\n");
                    }
                    ta2.Text = sb.ToString();

                    sb.Clear();
                    sb.Append("stage");
                    foreach (var c in ie.VapCompositions[0].Keys)
                    {
                        sb.Append(" " + c);
                    }
                    sb.Append("\n");
                    for (i = 0; i < NSTG; ++i)
                    {
                        sb.Append((i + 1).ToString());
                        foreach (var p in ie.VapCompositions[i].Values)
                        {
                            sb.Append(" " + p.Value.ToString(nff));
                        }
                        sb.Append("\n");
                    }
                    ta3.Text = sb.ToString();
                }
                catch (Exception)
                {
                    // Reported through the flowsheet as a general error.
                    column.GetFlowsheet().ShowMessage("It seems that this column doesn't have a solution yet.", IFlowsheet.MessageType.GeneralError);
                }

            });

        }

    }
}
