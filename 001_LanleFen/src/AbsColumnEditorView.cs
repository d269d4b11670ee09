/*
 * Builds an Android editor form for an absorption column and writes each edit straight back to the
 * column object through control callbacks. The constructor that takes a column stores it and then
 * calls Initialize. Initialize reads the flowsheet's unit system and number format, then adds rows
 * for operation mode, stage count, stage names and pressures, stream-to-stage links, side draw
 * specs and solver settings, and ends by calling GetInitialEstimatesEditor. Before the stream rows
 * are drawn, Initialize brings the column's stream list in line with the connectors attached to
 * its graphic object. Values are shown converted from SI into the selected units, and parsed input
 * is converted back to SI before it is stored.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Util;
using Android.Views;
using Android.Widget;

using PortableDTL;
using PortableSharedClasses.SystemsOfUnits;

namespace LanleFen
{
	/// <summary>
	/// A vertical form hosted in a LinearLayout. Apart from the column reference it keeps no state
	/// of its own, because every row's callback writes directly to the column.
	/// </summary>
	public class AbsColumnEditorView : LinearLayout
	{

		/// <summary>
		/// The column being edited. It must be set before Initialize runs, otherwise Initialize
		/// returns at once and the view stays empty.
		/// </summary>
		public PortableDTL.DTL.SimulationObjects.UnitOperations.AbsorptionColumn column = null;

        public AbsColumnEditorView(Context context) :
            base(context)
        {
            // Here column is still null, so Initialize adds no rows.
            Initialize();
        }

        public AbsColumnEditorView(Context context, IAttributeSet attrs) :
            base(context, attrs)
        {
            Initialize();
        }

        public AbsColumnEditorView(Context context, IAttributeSet attrs, int defStyle) :
            base(context, attrs, defStyle)
        {
            Initialize();
        }

        public AbsColumnEditorView(Context context, PortableDTL.DTL.SimulationObjects.UnitOperations.AbsorptionColumn obj) : base(context)
        {
            // Assigned before Initialize is called, because Initialize returns early while column
            // is null.
            column = obj;
            Initialize();
        }

        void Initialize()
		{
            // The three framework constructors reach this line with no column, so they produce an
            // empty view.
            if (column == null) return;

			// The unit system and number format are read once here and captured by every callback
			// below, which use them to convert and format values.
			var su = column.GetFlowsheet().FlowsheetOptions.SelectedUnitSystem;
			var nf = column.GetFlowsheet().FlowsheetOptions.NumberFormat;

            FocusableInTouchMode = true;

			this.LayoutParameters = new LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.WrapContent, 1);

            var l = new LinearLayout(this.Context);
            l.Orientation = Orientation.Vertical;

            // Every row helper below is given this Id together with this view, so all rows go into
            // this one vertical container.
            l.Id = 1000;
			l.LayoutParameters = new LinearLayout.LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.WrapContent, 1);

			this.AddView(l);

			var modeitems = new string[] { "Gas-Liquid Absorber", "Liquid-Liquid Extractor" };
            var modesel = 0;
            // Any mode other than GasLiquid selects the second item, matching the two-entry
            // modeitems array.
            if (column.OperationMode == PortableDTL.DTL.SimulationObjects.UnitOperations.AbsorptionColumn.OpMode.GasLiquid) modesel = 0;
            else modesel = 1;

            Code.Shared.CreateAndAddLabelBoxRow(this, l.Id, "MAIN PROPERTIES");

            Code.Shared.CreateAndAddSpinnerRow(this, l.Id, "Operation Mode", modeitems, modesel,
                                       (arg1, arg2, arg3) =>
                                       {
                                           // Spinner position 0 maps back to GasLiquid and every
                                           // other position maps to LiquidLiquid, mirroring the
                                           // mapping used to pick the initial selection.
                                           if (arg2.Position == 0)
                                           {
                                               column.OperationMode = PortableDTL.DTL.SimulationObjects.UnitOperations.AbsorptionColumn.OpMode.GasLiquid;
                                           }
                                           else
                                           {
                                               column.OperationMode = PortableDTL.DTL.SimulationObjects.UnitOperations.AbsorptionColumn.OpMode.LiquidLiquid;
                                           }
                                       });

            Code.Shared.CreateAndAddButtonRow(this, l.Id, "Define Number of Stages", (arg1, arg2, arg3) =>
            {
                var numpck = new NumberPicker(Context);
                numpck.SetBackgroundColor(Android.Graphics.Color.ParseColor("#ff353c51"));
                // The picker limits the stage count to the range 3 to 100, so the resize code
                // below never handles fewer than 3 stages.
                numpck.MinValue = 3;
                numpck.MaxValue = 100;
                numpck.Value = column.NumberOfStages;
                // The handler runs on every change of the picker value, not when the dialog
                // closes, so NumberOfStages and the Stages list are updated step by step while the
                // user scrolls.
                numpck.ValueChanged += (sender, e) =>
                {
                    column.NumberOfStages = e.NewVal;

                    var nstages = e.NewVal;
                    var count = column.Stages.Count;
                    int changelength = nstages - count;

                    if (changelength != 0)
                    {
                        if (changelength < 0)
                        {
                            // Removes stages just before the last one, so the last stage is kept.
                            // For example, with 10 stages and a new value of 8, changelength is -2
                            // and RemoveRange(7, 2) drops indices 7 and 8, keeping the original
                            // index 9.
                            column.Stages.RemoveRange(nstages - 1, -changelength);
                        }
                        else if (changelength > 0)
                        {
                            for (int i = 0; i < changelength; i++)
                            {
                                // Each new stage goes in just before the last stage, with P =
                                // 101325 and Efficiency = 1. For example, with 10 stages it is
                                // inserted at index 9 and the old last stage moves to index 10.
                                column.Stages.Insert(column.Stages.Count - 1, new PortableDTL.UnitOperations.Auxiliary.SepOps.Stage(Guid.NewGuid().ToString()) { P = 101325, Efficiency = 1 });
                                // After the insert, the new stage sits at Count - 2 and is named
                                // from that index. In the 10-stage example the count becomes 11
                                // and the new stage is named "Stage 9".
                                column.Stages[column.Stages.Count - 2].Name = "Stage " + (column.Stages.Count - 2);
                            }
                        }
                    }
                };

                // The dialog has no buttons. The picker has already applied each change, so
                // closing the dialog does nothing further.
                var alertDiag = new AlertDialog.Builder(Context);
                alertDiag.SetView(numpck);
                alertDiag.Create().Show();

            });

            Code.Shared.CreateAndAddButtonRow(this, l.Id, "Edit Stages", (arg1, arg2, arg3) =>
            {
                var sv = new ScrollView(Context);
                sv.SetBackgroundColor(Android.Graphics.Color.ParseColor("#ff353c51"));
                var l2 = new LinearLayout(Context);
                l2.Orientation = Orientation.Vertical;
                l2.Id = 1001;
                sv.AddView(l2, 0);

                // Collects the pressure boxes in stage order, so that Interpolate Pressures can
                // read the first and last entries and overwrite the ones in between.
                List<EditText> tlist = new List<EditText>();

                Code.Shared.CreateAndAddLabelBoxRow(sv, l2.Id, "EDIT STAGES");
                Code.Shared.CreateAndAddLabelBoxRow(sv, l2.Id, "Number / Name / Pressure");
                foreach (PortableDTL.UnitOperations.Auxiliary.SepOps.Stage stage in column.Stages)
                {
                    // The number column shows the 1-based stage position. Name edits are written
                    // as typed, while a pressure is stored only when the text parses as a double
                    // and is first converted to SI from the display unit.
                    tlist.Add(Code.Shared.CreateAndAddDoubleTextBoxRow(sv, l2.Id, stage.Name, nf, (column.Stages.IndexOf(stage) + 1).ToString(),
                                  UnitsConverter.ConvertFromSI(su.pressure, stage.P), (arg1x, arg2x, arg3x) => stage.Name = arg3x.Text,
                                  (arg1x, arg2x, arg3x) =>
                                  {
                                      if (Code.Shared.IsValidDouble(arg3x.Text)) stage.P = UnitsConverter.ConvertToSI(su.pressure, Double.Parse(arg3x.Text));
                                  }
                              ));
                }

                Code.Shared.CreateAndAddButtonRow(sv, l2.Id, "Interpolate Pressures", (arg1x, arg2x, arg3x) =>
                {
                    // The endpoints are read as display-unit text. For example, with 5 stages, a
                    // start of 100 and an end of 140, stage i = 1 gets 100 + 40 * 1 / 4 = 110,
                    // then 120 and 130 follow. The first and last stages are not written here.
                    var start = tlist[0].Text.ToDoubleFromCurrent();
                    var end = tlist[tlist.Count - 1].Text.ToDoubleFromCurrent();
                    var num = tlist.Count;
                    for (var i = 1; i < num - 1; i++)
                    {
                        tlist[i].Text = (start + (end - start) * i / (num - 1)).ToString(nf);
                        // The pressure is parsed back from the formatted text, so the stored value
                        // carries the rounding applied by nf before it is converted to SI.
                        column.Stages[i].P = UnitsConverter.ConvertToSI(su.pressure, Double.Parse(tlist[i].Text));
                    }
                });

                var alertDiag = new AlertDialog.Builder(Context);
                sv.VerticalScrollBarEnabled = true;
                sv.ScrollbarFadingEnabled = false;
                alertDiag.SetView(sv);
                alertDiag.Create().Show();

            });

            Code.Shared.CreateAndAddLabelBoxRow(this, l.Id, "STREAMS");

			// Connectors are classified by substrings of their names, and each list holds the
			// names of the objects at the far end of the attached connectors. These names act as
			// stream IDs from here on.
			var feedstreams = this.column.GraphicObject.InputConnectors.Where(x => x.IsAttached && x.ConnectorName.Contains("Feed")).Select(x2 => x2.AttachedConnector.AttachedFrom.Name).ToList();
			var streamssidedraw = this.column.GraphicObject.OutputConnectors.Where(x => x.IsAttached && x.ConnectorName.Contains("Side")).Select(x2 => x2.AttachedConnector.AttachedTo.Name).ToList();
			var topproductstreams = this.column.GraphicObject.OutputConnectors.Where(x => x.IsAttached && x.ConnectorName.Contains("Top Product")).Select(x2 => x2.AttachedConnector.AttachedTo.Name).ToList();
			var bottomsproductstreams = this.column.GraphicObject.OutputConnectors.Where(x => x.IsAttached && x.ConnectorName.Contains("Bottoms")).Select(x2 => x2.AttachedConnector.AttachedTo.Name).ToList();

			foreach (var id in feedstreams)
			{
				// An entry is added only for an attached stream that has no StreamInformation yet,
				// keyed by its ID, so existing stage links and specs are kept.
				if (this.column.MaterialStreams.Values.Where(x => x.StreamID == id).Count() == 0)
					this.column.MaterialStreams.Add(id, new PortableDTL.UnitOperations.Auxiliary.SepOps.StreamInformation()
					{
                        StreamID = id,
						ID = id,
						StreamType = PortableDTL.UnitOperations.Auxiliary.SepOps.StreamInformation.Type.MaterialStream,
						StreamBehavior = PortableDTL.UnitOperations.Auxiliary.SepOps.StreamInformation.Behavior.Feed
                    });
			}
			foreach (var id in streamssidedraw)
			{
				if (this.column.MaterialStreams.Values.Where(x => x.StreamID == id).Count() == 0)
					this.column.MaterialStreams.Add(id, new PortableDTL.UnitOperations.Auxiliary.SepOps.StreamInformation()
					{
                        StreamID = id,
						ID = id,
						StreamType = PortableDTL.UnitOperations.Auxiliary.SepOps.StreamInformation.Type.MaterialStream,
						StreamBehavior = PortableDTL.UnitOperations.Auxiliary.SepOps.StreamInformation.Behavior.SideDraw
                    });
			}
			foreach (var id in topproductstreams)
			{
				if (this.column.MaterialStreams.Values.Where(x => x.StreamID == id).Count() == 0)
					this.column.MaterialStreams.Add(id, new PortableDTL.UnitOperations.Auxiliary.SepOps.StreamInformation()
					{
                        StreamID = id,
						ID = id,
						StreamType = PortableDTL.UnitOperations.Auxiliary.SepOps.StreamInformation.Type.MaterialStream,
						StreamBehavior = PortableDTL.UnitOperations.Auxiliary.SepOps.StreamInformation.Behavior.TopProduct
                    });
			}
			foreach (var id in bottomsproductstreams)
			{
				if (this.column.MaterialStreams.Values.Where(x => x.StreamID == id).Count() == 0)
					this.column.MaterialStreams.Add(id, new PortableDTL.UnitOperations.Auxiliary.SepOps.StreamInformation()
					{
                        StreamID = id,
						ID = id,
						StreamType = PortableDTL.UnitOperations.Auxiliary.SepOps.StreamInformation.Type.MaterialStream,
						StreamBehavior = PortableDTL.UnitOperations.Auxiliary.SepOps.StreamInformation.Behavior.BottomsProduct
                    });
			}

			// Entries are collected first and removed afterwards, so the loop below never changes
			// MaterialStreams while it is enumerating it.
			var lstoremove = new List<string>();

			foreach (var si in this.column.MaterialStreams.Values)
			{
				// Drops entries whose stream is no longer attached to any of the four connector
				// groups.
				if (!feedstreams.Contains(si.StreamID) && !streamssidedraw.Contains(si.StreamID) && !topproductstreams.Contains(si.StreamID) && !bottomsproductstreams.Contains(si.StreamID))
				{
					lstoremove.Add(si.ID);
				}
				// Also drops entries whose stream no longer exists in the flowsheet. An entry that
				// fails both tests is listed twice, which the ContainsKey check below handles.
				if (!column.GetFlowsheet().SimulationObjects.ContainsKey(si.StreamID)) lstoremove.Add(si.ID);
			}

			foreach (var id in lstoremove)
			{
				if (this.column.MaterialStreams.ContainsKey(id))
					this.column.MaterialStreams.Remove(id);
			}

			// A blank entry is put first in both lists, so spinner position p maps to stage p - 1
			// and position 0 maps to an empty stage ID.
			var stagenames = column.Stages.Select(x => x.Name).ToList();
			stagenames.Insert(0, "");

			var stageIDs = column.Stages.Select(x => x.ID).ToList();
			stageIDs.Insert(0, "");

			foreach (var si in this.column.MaterialStreams.Values)
			{
				if (si.StreamBehavior == PortableDTL.UnitOperations.Auxiliary.SepOps.StreamInformation.Behavior.Feed)
				{
					// The initial selection is the index of the stream's current AssociatedStage
					// ID in stageIDs, and a pick stores the ID at the same position. This relies
					// on the stage list being unchanged since these lists were built.
					Code.Shared.CreateAndAddSpinnerRow(this, l.Id, "[FEED] " + column.GetFlowsheet().SimulationObjects[si.StreamID].GraphicObject.Tag, stagenames, stageIDs.IndexOf(si.AssociatedStage), (arg1, arg2, arg3) =>
					{
						si.AssociatedStage = stageIDs[arg2.Position];
					});
				}
				else if (si.StreamBehavior == PortableDTL.UnitOperations.Auxiliary.SepOps.StreamInformation.Behavior.SideDraw)
				{
					Code.Shared.CreateAndAddSpinnerRow(this, l.Id, "[SIDEDRAW] " + column.GetFlowsheet().SimulationObjects[si.StreamID].GraphicObject.Tag, stagenames, stageIDs.IndexOf(si.AssociatedStage), (arg1, arg2, arg3) =>
					{
						si.AssociatedStage = stageIDs[arg2.Position];
					});
				}
				else if (si.StreamBehavior == PortableDTL.UnitOperations.Auxiliary.SepOps.StreamInformation.Behavior.TopProduct)
				{
					Code.Shared.CreateAndAddSpinnerRow(this, l.Id, "[TOP PRODUCT] " + column.GetFlowsheet().SimulationObjects[si.StreamID].GraphicObject.Tag, stagenames, stageIDs.IndexOf(si.AssociatedStage), (arg1, arg2, arg3) =>
					{
						si.AssociatedStage = stageIDs[arg2.Position];
					});
				}
				else if (si.StreamBehavior == PortableDTL.UnitOperations.Auxiliary.SepOps.StreamInformation.Behavior.BottomsProduct)
				{
					Code.Shared.CreateAndAddSpinnerRow(this, l.Id, "[BOTTOMS PRODUCT] " + column.GetFlowsheet().SimulationObjects[si.StreamID].GraphicObject.Tag, stagenames, stageIDs.IndexOf(si.AssociatedStage), (arg1, arg2, arg3) =>
					{
						si.AssociatedStage = stageIDs[arg2.Position];
					});

				}

			}

            Code.Shared.CreateAndAddLabelBoxRow(this, l.Id, "SIDE DRAW SPECS");

            // The phase items come from an app resource array. The draw phase spinner starts at
            // the index of the letter "L" or "V" in that array.
            var phaseitems = this.Resources.GetStringArray(Resource.Array.streamparams_phases).ToList();

			foreach (var si in this.column.MaterialStreams.Values)
			{
				// Any phase other than Liquid or Vapor is shown as "L".
				var phase = "L";
				switch (si.StreamPhase)
				{
                    case PortableDTL.UnitOperations.Auxiliary.SepOps.StreamInformation.Phase.Liquid:
						phase = "L";
						break;	
					case PortableDTL.UnitOperations.Auxiliary.SepOps.StreamInformation.Phase.Vapor:
						phase = "V";
						break;

				}
				// Only side draw streams get phase and flow rows. Feed and product streams have no
				// specs here.
				if (si.StreamBehavior == PortableDTL.UnitOperations.Auxiliary.SepOps.StreamInformation.Behavior.SideDraw)
				{
                    Code.Shared.CreateAndAddSpinnerRow(this, l.Id, column.GetFlowsheet().SimulationObjects[si.StreamID].GraphicObject.Tag + " / Draw Phase", phaseitems, phaseitems.IndexOf(phase), (arg1, arg2, arg3) =>
                    {
                        // Only positions 0 and 1 are handled. Any other position leaves the phase
                        // as it was.
                        switch (arg2.Position)
                        {
                            case 0:
                                si.StreamPhase = PortableDTL.UnitOperations.Auxiliary.SepOps.StreamInformation.Phase.Liquid;
                                break;
                            case 1:
                                si.StreamPhase = PortableDTL.UnitOperations.Auxiliary.SepOps.StreamInformation.Phase.Vapor;
                                break;
                        }
                    });

                    // The molar flow is shown in the selected molar flow unit and stored in SI
                    // only when the text is a valid double.
                    Code.Shared.CreateAndAddTextBoxRow(this, l.Id, nf, column.GetFlowsheet().SimulationObjects[si.StreamID].GraphicObject.Tag + " / Molar Flow (" + su.molarflow + ")", UnitsConverter.ConvertFromSI(su.molarflow, si.FlowRate.Value), (arg1, arg2, arg3) =>
                    {
                        if (Code.Shared.IsValidDouble(arg3.Text)) si.FlowRate.Value = UnitsConverter.ConvertToSI(su.molarflow, Double.Parse(arg3.Text));
					});

				}
			}
			
			Code.Shared.CreateAndAddLabelBoxRow(this, l.Id, "COLUMN SOLVER SETTINGS");

            string[] items = new string[] { "Ideal K first, then Rigorous", "Ideal H first, then Rigorous", "Ideal K+H first, then Rigorous", "Direct Rigorous" };

            // Spinner positions are treated as the integer values of the SolvingScheme enum, so
            // the order of the items must match the order of the enum.
            Code.Shared.CreateAndAddSpinnerRow(this, l.Id, "Solving Scheme", items.ToList(), (int)column.SolverScheme, (arg1, arg2, arg3) =>
            {
                column.SolverScheme = (PortableDTL.DTL.SimulationObjects.UnitOperations.Column.SolvingScheme)arg3.SelectedItemPosition;
            });

            Code.Shared.CreateAndAddTextBoxRow(this, l.Id, "N0", "Maximum Number of Iterations", column.MaxIterations, (arg1, arg2, arg3) =>
            {
                // The text is parsed as a double and then truncated, so entering "12.7" stores 12.
                if (Code.Shared.IsValidDouble(arg3.Text)) column.MaxIterations = (int)Double.Parse(arg3.Text);
            });

            Code.Shared.CreateAndAddTextBoxRow(this, l.Id, "G6", "Internal Loop Tolerance", column.InternalLoopTolerance, (arg1, arg2, arg3) =>
            {
                if (Code.Shared.IsValidDouble(arg3.Text)) column.InternalLoopTolerance = Double.Parse(arg3.Text);
            });

            Code.Shared.CreateAndAddTextBoxRow(this, l.Id, "G6", "External Loop Tolerance", column.ExternalLoopTolerance, (arg1, arg2, arg3) =>
            {
                if (Code.Shared.IsValidDouble(arg3.Text)) column.ExternalLoopTolerance = Double.Parse(arg3.Text);
            });

            Code.Shared.CreateAndAddTextBoxRow(this, l.Id, nf, string.Format("Maximum Temperature Change ({0})", su.deltaT), UnitsConverter.ConvertFromSI(su.deltaT, column.MaximumTemperatureStep), (arg1, arg2, arg3) =>
            {
                if (Code.Shared.IsValidDouble(arg3.Text)) column.MaximumTemperatureStep = UnitsConverter.ConvertToSI(su.deltaT, arg3.Text.ToDoubleFromCurrent());
            });

            // The estimates section is appended to the same container, below the solver settings.
            GetInitialEstimatesEditor(l.Id);

        }

		#region Helper Methods

		/// <summary>
		/// Adds the initial-estimate editor to the container with the given Id. It shows overrides
		/// as checkboxes and provides three editable space-separated tables: temperature and flows,
		/// liquid composition, and vapor/liquid2 composition. Each table parses itself back into
		/// column.InitialEstimates on every text change, and a button reloads all three tables from
		/// the column's last solution.
		/// </summary>
		public void GetInitialEstimatesEditor(int lID)
		{

			var su = column.GetFlowsheet().FlowsheetOptions.SelectedUnitSystem;

			var nf = column.GetFlowsheet().FlowsheetOptions.NumberFormat;
			var nff = column.GetFlowsheet().FlowsheetOptions.FractionNumberFormat;

            Code.Shared.CreateAndAddLabelBoxRow(this, lID, "INITIAL ESTIMATES");

            Code.Shared.CreateAndAddDescriptionRow(this, lID, "This feature allows you to override the initial estimates for temperature, flow and composition profiles in order to facilitate convergence.\nSeparate the values with spaces, using the same order as in the header.");

            Code.Shared.CreateAndAddDescriptionRow(this, lID, "");

            Code.Shared.CreateAndAddDescriptionRow(this, lID, "Current Temmperature Units: " + su.temperature);
            Code.Shared.CreateAndAddDescriptionRow(this, lID, "Current Molar Flow Units: " + su.molarflow);
            Code.Shared.CreateAndAddDescriptionRow(this, lID, "Phase Composition (Liquid/Vapor/Liquid2) in Molar Fractions.");

            Code.Shared.CreateAndAddCheckBoxRow(this, lID, "Override Temperature Estimates", column.UseTemperatureEstimates, (o, e, sender) =>
            {
                column.UseTemperatureEstimates = sender.Checked;
            });
            Code.Shared.CreateAndAddCheckBoxRow(this, lID, "Override Liquid Flow Estimates", column.UseLiquidFlowEstimates, (o, e, sender) =>
            {
                column.UseLiquidFlowEstimates = sender.Checked;
            });
            Code.Shared.CreateAndAddCheckBoxRow(this, lID, "Override Vapor/Liquid2 Estimates", column.UseVaporFlowEstimates, (o, e, sender) =>
            {
                column.UseVaporFlowEstimates = sender.Checked;
            });
            Code.Shared.CreateAndAddCheckBoxRow(this, lID, "Override Composition Estimates", column.UseCompositionEstimates, (o, e, sender) =>
            {
                column.UseCompositionEstimates = sender.Checked;
            });

            Code.Shared.CreateAndAddLabelBoxRow(this, lID, "Variables");

            // When the estimates are empty they are rebuilt, so that StageTemps and the
            // composition lists have one entry per stage before they are indexed below.
            if (column.InitialEstimates.StageTemps.Count == 0) column.RebuildEstimates();

            // N is the number of stages in the estimates and m is the number of compounds, taken
            // from the keys of the first stage's liquid composition.
            var N = column.InitialEstimates.StageTemps.Count;
            // The counters i and j are captured and shared by every handler below. After a failure
            // they still hold the position where parsing stopped, which the error messages report.
            var i = 0;
            var j = 0;
            var m = column.InitialEstimates.LiqCompositions[0].Keys.Count;
            var sb = new StringBuilder();
            var ie = column.InitialEstimates;

            // The first line is a header. Each following line holds the 1-based stage number, then
            // temperature, liquid flow and vapor flow in display units.
            sb.AppendLine("stage temp liqflow vapliq2flow");
            for (i = 0; i < N; i++)
                sb.AppendLine(string.Format("{0} {1} {2} {3}", i + 1, ie.StageTemps[i].Value.ConvertFromSI(su.temperature).ToString(nf), ie.LiqMolarFlows[i].Value.ConvertFromSI(su.molarflow).ToString(nf), ie.VapMolarFlows[i].Value.ConvertFromSI(su.molarflow).ToString(nf)));
            var ta1 = Code.Shared.CreateAndAddFullMultilineTextBoxRow(this, lID, sb.ToString());
            ta1.SetLines(10);
            var tstatus1 = Code.Shared.CreateAndAddDescriptionRow(this, lID, "Current text input is OK.");
            // The table is reparsed in full on every keystroke. Rows before a bad row have already
            // been written into the estimates when the exception is caught.
            ta1.TextChanged += (sender, e) =>
            {
                try
                {
                    var lines = ta1.Text.Split('\n');
                    i = 0;
                    foreach (var s in lines)
                    {
                        if (i > 0 && i <= N)
                        {
                            var row = s.Trim().Split(new[] { ' ', '\t' });
                            column.InitialEstimates.StageTemps[i - 1].Value = UnitsConverter.ConvertToSI(su.temperature, Convert.ToDouble(row[1]));
                            column.InitialEstimates.LiqMolarFlows[i - 1].Value = UnitsConverter.ConvertToSI(su.molarflow, Convert.ToDouble(row[2]));
                            column.InitialEstimates.VapMolarFlows[i - 1].Value = UnitsConverter.ConvertToSI(su.molarflow, Convert.ToDouble(row[3]));
                        }
                        i++;
                    }
                    tstatus1.Text = "Current text input is OK.";
                }
                catch (Exception ex)
                {
                    tstatus1.Text = string.Format("Error in current input, line {0}: " + ex.Message, i + 1);
                }
            };

            Code.Shared.CreateAndAddLabelBoxRow(this, lID, "Liquid Composition");
            sb.Clear();
            sb.Append("stage");
            foreach (var s in ie.LiqCompositions[0].Keys) sb.Append(" " + s);
            sb.Append("\n");
            for (i = 0; i < N; i++)
            {
                sb.Append((i + 1).ToString());
                foreach (var x in ie.LiqCompositions[i].Values)
                {
                    sb.Append(" " + x.Value.ToString(nff));
                }
                sb.Append("\n");
            }
            var ta2 = Code.Shared.CreateAndAddFullMultilineTextBoxRow(this, lID, sb.ToString());
            ta2.SetLines(10);
            var tstatus2 = Code.Shared.CreateAndAddDescriptionRow(this, lID, "Current text input is OK.");
            // The liquid composition keys fix the compound order for both composition tables. Each
            // row's values are read in this order.
            var comps = ie.LiqCompositions[0].Keys.ToArray();
            ta2.TextChanged += (sender, e) =>
            {
                try
                {
                    var lines = ta2.Text.Split('\n');
                    i = 0;
                    foreach (var s in lines)
                    {
                        if (i > 0 && i <= N)
                        {
                            j = 0;
                            var row = s.Trim().Split(new[] { ' ', '\t' });
                            while (j < m)
                            {
                                // Field j + 1 holds compound j, because field 0 is the stage
                                // number.
                                ie.LiqCompositions[i - 1][comps[j]].Value = Convert.ToDouble(row[j + 1]);
                                j++;
                            }
                        }
                        i++;
                    }
                    tstatus2.Text = "Current text input is OK.";
                }
                catch (Exception ex)
                {
                    // The column number is 1-based and counts the stage field. A bad value for the
                    // first compound, where j is 0, is reported as column 2.
                    tstatus2.Text = string.Format("Error in current input, line {0}, column {1}: " + ex.Message, i + 1, j + 2);
                }
            };
            Code.Shared.CreateAndAddLabelBoxRow(this, lID, "Vapor/Liquid2 Composition");
            sb.Clear();
            sb.Append("stage");
            foreach (var s in ie.VapCompositions[0].Keys) sb.Append(" " + s);
            sb.Append("\n");
            for (i = 0; i < N; i++)
            {
                sb.Append((i + 1).ToString());
                foreach (var x in ie.VapCompositions[i].Values)
                {
                    sb.Append(" " + x.Value.ToString(nff));
                }
                sb.Append("\n");
            }
            var ta3 = Code.Shared.CreateAndAddFullMultilineTextBoxRow(this, lID, sb.ToString());
            ta3.SetLines(10);
            var tstatus3 = Code.Shared.CreateAndAddDescriptionRow(this, lID, "Current text input is OK.");
            ta3.TextChanged += (sender, e) =>
            {
                try
                {
                    var lines = ta3.Text.Split('\n');
                    i = 0;
                    foreach (var s in lines)
                    {
                        if (i > 0 && i <= N)
                        {
                            j = 0;
                            var row = s.Trim().Split(new[] { ' ', '\t' });
                            while (j < m)
                            {
                                // The vapor table is also indexed with the compound keys taken
                                // from the liquid composition, and with the same m.
                                ie.VapCompositions[i - 1][comps[j]].Value = Convert.ToDouble(row[j + 1]);
                                j++;
                            }
                        }
                        i++;
                    }
                    tstatus3.Text = "Current text input is OK.";
                }
                catch (Exception ex)
                {
                    tstatus3.Text = string.Format("Error in current input, line {0}, column {1}: " + ex.Message, i + 1, j + 2);
                }
            };

            // Copies the column's latest solved profiles into the estimates and regenerates the
            // three tables from them.
            Code.Shared.CreateAndAddButtonRow(this, lID, "Update Estimates from Current Solution", (o, e, sender) =>
            {
                try
                {
                    // RebuildEstimates runs first, and the loops then overwrite each stage with
                    // the solution values for temperature, flows and compositions. The loops use
                    // the N and m captured when the editor was built.
                    column.RebuildEstimates();
                    for (i = 0; i < N; i++)
                    {
                        ie.StageTemps[i].Value = column.Tf[i];
                        ie.VapMolarFlows[i].Value = column.Vf[i];
                        ie.LiqMolarFlows[i].Value = column.Lf[i];
                        for (j = 0; j < m; j++)
                        {
                            // Composition arrays are indexed by stage and then by compound
                            // position, and they are matched to compounds through the comps order.
                            ie.LiqCompositions[i][comps[j]].Value = column.xf.ToArray()[i][j];
                            ie.VapCompositions[i][comps[j]].Value = column.yf.ToArray()[i][j];
                        }
                    }
                    sb.Clear();
                    sb.AppendLine("stage temp liqflow vapliq2flow");
                    for (i = 0; i < N; i++)
                        sb.AppendLine(string.Format("{0} {1} {2} {3}", i + 1, ie.StageTemps[i].Value.ConvertFromSI(su.temperature).ToString(nf), ie.LiqMolarFlows[i].Value.ConvertFromSI(su.molarflow).ToString(nf), ie.VapMolarFlows[i].Value.ConvertFromSI(su.molarflow).ToString(nf)));
                    // Setting Text raises the TextChanged handler, which parses the new table
                    // straight back into the estimates.
                    ta1.Text = sb.ToString();
                    sb.Clear();
                    sb.Append("stage");
                    foreach (var s in ie.LiqCompositions[0].Keys) sb.Append(" " + s);
                    sb.Append("\n");
                    for (i = 0; i < N; i++)
                    {
                        sb.Append((i + 1).ToString());
                        foreach (var x in ie.LiqCompositions[i].Values)
                        {
                            sb.Append(" " + x.Value.ToString(nff));
                        }
                        sb.Append("\n");
                    }
                    ta2.Text = sb.ToString();
                    sb.Clear();
                    sb.Append("stage");
                    foreach (var s in ie.VapCompositions[0].Keys) sb.Append(" " + s);
                    sb.Append("\n");
                    for (i = 0; i < N; i++)
                    {
                        sb.Append((i + 1).ToString());
                        foreach (var x in ie.VapCompositions[i].Values)
                        {
                            sb.Append(" " + x.Value.ToString(nff));
                        }
                        sb.Append("\n");
                    }
                    ta3.Text = sb.ToString();
                }
                catch (Exception)
                {
                    // Any failure while copying or formatting ends up here and is shown as a
                    // general flowsheet error. Values already copied before the failure stay in
                    // the estimates.
                    column.GetFlowsheet().ShowMessage("It seems that this column doesn't have a solution yet.", PortableInterfaces.IFlowsheet.MessageType.GeneralError);
                }
            });
        }

        #endregion

    }
}
