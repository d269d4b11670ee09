/*
 * Edits and runs a one-variable sensitivity study on a flowsheet. Spinners and text fields write
 * straight into the flowsheet's SensitivityAnalysisCase, which is created if absent, so edits stay
 * with the flowsheet. A run solves the flowsheet and steps the independent variable from its lower
 * to its upper limit in SI units. It solves at each step and records every dependent variable,
 * then restores the original value and solves again. Results are stored in the case and shown on
 * the UI thread as a chart, a table and semicolon-separated text that can be saved, exported or
 * shared.
 */
using System;
using Android.Views;
using Android.Widget;
using Android.Content;
using Android.Util;
using System.Linq;
using System.Collections.Generic;
using PortableInterfaces.Enums;
using Android.Graphics;
using OxyPlot;
using AndroidX.AppCompat.App;
using Android.Text;
using System.Threading.Tasks;
using static LanleFen.Code.Shared;
using PortableSharedClasses.SystemsOfUnits;

namespace LanleFen
{
	public class SensAnalysisView : LinearLayout
	{

		/// <summary>
		/// Set only by the IFlowsheet constructor before Initialize runs; the other constructors
		/// leave it null and get an empty view.
		/// </summary>
		public Flowsheet flowsheet;
		/// <summary>
		/// The flowsheet's own case object, not a copy, so every handler below edits it directly.
		/// </summary>
		public PortableFlowsheetBase.Optimization.SensitivityAnalysisCase mycase;

		public SensAnalysisView (Context context) : base (context)
		{
			this.Initialize ();
		}

		public SensAnalysisView (Context context, IAttributeSet attrs) : base (context, attrs)
		{
			this.Initialize ();
		}

		public SensAnalysisView (Context context, IAttributeSet attrs, int defStyle) : base (context, attrs, defStyle)
		{
			this.Initialize ();
		}

		public SensAnalysisView (Context context, PortableInterfaces.IFlowsheet fs) : base (context)
		{
			this.flowsheet = (Flowsheet)fs;
			this.Initialize ();
		}

		void Initialize ()
		{
			if (flowsheet == null) return;
			FocusableInTouchMode = true;
			this.AddView (View.Inflate (this.Context, Resource.Layout.sensanalysis, null));
			if (flowsheet.SensitivityAnalysisCase == null) flowsheet.SensitivityAnalysisCase = new PortableFlowsheetBase.Optimization.SensitivityAnalysisCase ();
			mycase = flowsheet.SensitivityAnalysisCase;

			var su = flowsheet.FlowsheetOptions.SelectedUnitSystem;
			var nf = flowsheet.FlowsheetOptions.NumberFormat;

			var spinner = FindViewById<Spinner>(Resource.Id.spinner1);
			var spinner2 = FindViewById<Spinner>(Resource.Id.spinner2);

			// Object tags in flowsheet order with a blank entry at index 0 meaning no selection;
			// the dependent-variable rows share this list.
			var objlist = flowsheet.SimulationObjects.Values.Select ((PortableInterfaces.ISimulationObject x2) => x2.GraphicObject.Tag).ToList ();
			objlist.Insert (0, "");
			var objlistArrayAdapter = 
				new ArrayAdapter (Context, Android.Resource.Layout.SimpleSpinnerItem, objlist);
			spinner.Adapter = objlistArrayAdapter;
			var proplist = new List<string>();

			spinner.ItemSelected += (sender, e) => {
				// Position 0 is the blank entry, which clears the property spinner instead.
				if (e.Position > 0) {	
					mycase.iv1.objectID = flowsheet.GetFlowsheetSimulationObject(objlist[e.Position]).Name;
					mycase.iv1.objectTAG = objlist[e.Position];
					// The independent variable offers only WR properties, while dependent rows
					// list ALL; proplist keeps raw property IDs, shown translated, so a position
					// maps back to its ID.
					proplist = flowsheet.GetFlowsheetSimulationObject (objlist [e.Position]).GetProperties (PortableInterfaces.Enums.PropertyType.WR).ToList ();
					proplist.Insert (0, "");
					var arrayAdapter =
					new ArrayAdapter (Context, Android.Resource.Layout.SimpleSpinnerItem, proplist.Select((x) => flowsheet.GetTranslatedString(x)).ToList());
					spinner2.Adapter = arrayAdapter;
					spinner2.SetSelection(proplist.IndexOf(mycase.iv1.propID));
				} else {
					spinner2.Adapter = null;
				}

			};

			// Restores the saved object on reopen; the handler above, attached first, then
			// rebuilds the property list and selects the saved property.
			if (flowsheet.SimulationObjects.ContainsKey (mycase.iv1.objectID)) spinner.SetSelection(objlist.IndexOf (flowsheet.SimulationObjects [mycase.iv1.objectID].GraphicObject.Tag));

			var labelUnits = FindViewById<TextView> (Resource.Id.textViewPhase1);

			spinner2.ItemSelected += (sender, e) => {
				if (e.Position > 0) {	
					mycase.iv1.propID = proplist[e.Position];
					// The unit comes from the flowsheet's selected unit system, and the limits
					// typed below are read in that unit.
					mycase.iv1.unit = flowsheet.GetFlowsheetSimulationObject (objlist [spinner.SelectedItemPosition]).GetPropertyUnit (proplist [e.Position], su);
					labelUnits.Text = mycase.iv1.unit + ", with";
				}
			};

			var txtLowerLimit = (EditText)FindViewById (Resource.Id.iv1_entry1);
			var txtUpperLimit = (EditText)FindViewById (Resource.Id.iv1_entry2);
			var txtSteps = (EditText)FindViewById (Resource.Id.iv1_entry3);

			// Unset limits show as 0 in the flowsheet's number format.
			txtLowerLimit.Text = mycase.iv1.lowerlimit.GetValueOrDefault().ToString(nf);
			txtUpperLimit.Text = mycase.iv1.upperlimit.GetValueOrDefault().ToString(nf);
			txtSteps.Text = mycase.iv1.points.ToString();

			double dummy = 0.0;
			int dummyi = 0;

			// Text that doesn't parse, such as an empty or half-typed entry, leaves the stored
			// limit unchanged.
			txtLowerLimit.TextChanged += (sender2, e2) => {
				if (Double.TryParse(e2.Text.ToString(), out dummy)) {
					mycase.iv1.lowerlimit= Double.Parse(txtLowerLimit.Text);
				}
			};
			txtUpperLimit.TextChanged += (sender2, e2) => {
				if (Double.TryParse(e2.Text.ToString(), out dummy)) {
					mycase.iv1.upperlimit = Double.Parse(txtUpperLimit.Text);
				}
			};
			txtSteps.TextChanged += (sender2, e2) => {
				if (Int32.TryParse(e2.Text.ToString(), out dummyi)) {
					mycase.iv1.points = Int32.Parse(txtSteps.Text);
				}
			};
			
			((LinearLayout)FindViewById(Resource.Id.linearLayoutDepVars)).RemoveAllViews();

			foreach (var depvar in mycase.depvariables.Values) {
				AddDepVar (depvar, objlist);
			}

			FindViewById<ImageButton>(Resource.Id.imageButtonAddDepVar).Click += (sender2, e2) => {
				var newdepvar = new PortableFlowsheetBase.Optimization.SAVariable ();
				// A fresh GUID keys the new variable so the remove button in AddDepVar deletes
				// exactly this entry.
				newdepvar.id = Guid.NewGuid().ToString ();
				mycase.depvariables.Add (newdepvar.id, newdepvar);
				AddDepVar (newdepvar, objlist);
			};
			
			FindViewById<Button>(Resource.Id.btnRunAnalysis).Click += (sender2, e2) => {
				var results = new List<List<double>>();
				// Limits are converted from the chosen unit to SI because property values are set
				// and read in SI.
				var iv1ll = PortableSharedClasses.SystemsOfUnits.UnitsConverter.ConvertToSI (mycase.iv1.unit, mycase.iv1.lowerlimit.GetValueOrDefault ());
				var iv1ul = PortableSharedClasses.SystemsOfUnits.UnitsConverter.ConvertToSI (mycase.iv1.unit, mycase.iv1.upperlimit.GetValueOrDefault ());
				// Number of intervals, not points. For example, points 5, limits 300 and 400 gives
				// 300, 325, 350, 375, 400; one point gives 300 alone.
				var iv1np = mycase.iv1.points - 1;
				// The sweep's divisor, never 0.
				var iv1intervals = Math.Max (iv1np, 1);
				var iv1id = mycase.iv1.objectID;
				var iv1prop = mycase.iv1.propID;
				// The dependent variables as the run starts, so rows added or removed meanwhile
				// leave its columns alone.
				var depvars = mycase.depvariables.Values.ToList ();
				// Flowsheet messages stay suppressed across all the solves; the continuation turns
				// them back on whether or not the run failed.
				flowsheet.supressmessages = true;
				((MainActivity)Context).RunOnUiThread(() => {
					Toast.MakeText(Context,"Starting Sensitivity Analysis, please wait...", ToastLength.Short).Show ();
				});
				Task.Factory.StartNew(() => {
					((MainActivity)this.Context).SolveFlowsheet(true);	
					// The starting value, read after the first solve and put back in the finally
					// block even if a step throws.
					var iv1val0 = (double)(flowsheet.SimulationObjects [iv1id].GetPropertyValue (iv1prop));
					try {
					for(int i=0; i<=iv1np; i++){
						// For example, points 3 and limits 0 and 10 give two intervals and the
						// values 0, 5 and 10.
						var iv1val = iv1ll + i * (iv1ul - iv1ll) / iv1intervals;
						flowsheet.SimulationObjects [iv1id].SetPropertyValue (iv1prop, iv1val);		
						((MainActivity)this.Context).SolveFlowsheet(true);
						var dresults = new List<double>();
						// Column order follows depvars. The header, table and unit lookups use
						// it the same way.
						foreach (var dependentvariable in depvars) {
							dependentvariable.currentvalue = (double)(flowsheet.SimulationObjects [dependentvariable.objectID].GetPropertyValue (dependentvariable.propID));
							dresults.Add (dependentvariable.currentvalue);
						}
						results.Add (dresults);
					}
					// Assigned only after every step succeeds, so a failed run leaves the case's
					// earlier results in place.
					mycase.results = new List<double[]>();
					foreach(var res in results) mycase.results.Add (res.ToArray ());
					} finally {
					flowsheet.SimulationObjects [iv1id].SetPropertyValue (iv1prop, iv1val0);	//restore before continuing
					((MainActivity)this.Context).SolveFlowsheet(true);
					}
				}).ContinueWith ((t) => {
					// UI work in this continuation is marshalled through RunOnUiThread.
					flowsheet.supressmessages = false;
					if (t.Exception!= null){
						((MainActivity)Context).RunOnUiThread(()=>{
							Toast.MakeText(Context,"Error: " + t.Exception.Message, ToastLength.Long).Show ();
						});
					}
					else
					{
						((MainActivity)Context).RunOnUiThread(()=>{
							var str = new System.Text.StringBuilder();
							//header
							str.Append (mycase.iv1.objectTAG + " " + flowsheet.GetTranslatedString(mycase.iv1.propID) + " (" + mycase.iv1.unit + ")");
							foreach(var depvar in depvars){
								str.Append ("; " + flowsheet.SimulationObjects[depvar.objectID].GraphicObject.Tag + " " + flowsheet.GetTranslatedString(depvar.propID) + " (" + depvar.unit + ")");
							}
							str.Append (Environment.NewLine);
							// One row per step: column 0 is the independent value, recomputed with
							// the sweep formula and converted back to its unit, and the other
							// columns are dependent results converted to each variable's unit.
							var data = new double[iv1np + 1][];
							for(int i = 0; i < iv1np + 1; i++){
								data[i] = new double[mycase.results[i].Length + 1];
								data[i][0] = iv1ll +i*(iv1ul-iv1ll)/iv1intervals;
								data[i][0] = UnitsConverter.ConvertFromSI(mycase.iv1.unit, data[i][0]);
								str.Append (data[i][0].ToString(nf));

								for(int j = 0; j < mycase.results[i].Length; j++){
									// depvars[j] matches results column j because both come from
									// the same list.
									data[i][j+1] = UnitsConverter.ConvertFromSI (depvars[j].unit, mycase.results[i][j]);
									str.Append ("; " + data[i][j+1].ToString(nf));
								}
								str.Append (Environment.NewLine);
							}

							// The plot is built from the stored case, not from the table data
							// below.
							var plotmodel = flowsheet.FlowsheetSurface.CreateSensitivityAnalysisPlotModel ("Sensitivity Analysis Results", mycase);
							var dialog = new Android.App.Dialog (Context, Android.Resource.Style.ThemeNoTitleBar);
							var chart = new OxyPlot.Xamarin.Android.PlotView (dialog.Context);
							chart.Model = plotmodel;

							var width = (int)(Context.Resources.DisplayMetrics.WidthPixels * 0.95f);
							var height = (int)(Context.Resources.DisplayMetrics.HeightPixels * 0.95f);
							chart.SetMinimumHeight (height);
							chart.SetMinimumWidth (width);

							var ll = new LinearLayout (dialog.Context);
							var scrollview = new ScrollView (dialog.Context);
							var table = new TableLayout (dialog.Context);
							ll.SetVerticalGravity (GravityFlags.Center);
							scrollview.AddView (chart);
							ll.Orientation = Android.Widget.Orientation.Vertical;
							ll.AddView (scrollview);
							ll.AddView (table);

							DisplayTableFromDataPoints (data, mycase.iv1.unit, mycase.iv1.objectTAG + " " + flowsheet.GetTranslatedString(mycase.iv1.propID), "Result", table);

							// Leaves a margin of 20 dp across and 40 dp down; at density 2 on a
							// 1080-pixel-wide screen the width is 1080 - 40 = 1040 pixels.
							var dwidth = Context.Resources.DisplayMetrics.WidthPixels - (int)(Context.Resources.DisplayMetrics.Density * 20 + 0.5f);
							var dheight = Context.Resources.DisplayMetrics.HeightPixels - (int)(Context.Resources.DisplayMetrics.Density * 40 + 0.5f);

							// The legend shows only when the model has at least one series.
							chart.Model.IsLegendVisible = (chart.Model.Series.Count > 0);

							dialog.AddContentView (ll, new ViewGroup.LayoutParams (dwidth, dheight));

							dialog.Show ();

							// Buttons go below the table in the dialog's layout and act on the
							// text and chart built for this run.
							var savebutton = new Button (Context);
							savebutton.Text = "Save";
							savebutton.Click += (sender, e) => {
								SaveText(Context, str.ToString(), "Sensitivity_Analysis_Results.txt");
							};
							var exportbutton = new Button (Context);
							exportbutton.Text = "Export to PDF";
							exportbutton.Click += (sender, e) => {
								ExportChartToPDF(Context, chart, "Sensitivity_Analysis_Results.pdf");
							};
							var exportpngbutton = new Button (Context);
							exportpngbutton.Text = "Export to PNG";
							exportpngbutton.Click += (sender, e) => {
								ExportChartToPNG(Context, chart, "Sensitivity_Analysis_Results.png");
							};								
							var sharebutton = new Button (Context);
							sharebutton.Text = "Share";
							sharebutton.Click += (sender, e) => {
								ShareText(Context, str.ToString(), "Share Sensitivity Analysis Results");
							};
							ll.AddView (savebutton);
							ll.AddView (exportbutton);
							ll.AddView (exportpngbutton);
							ll.AddView (sharebutton);
						});
					}
				});
			};		

		}           

		/// <summary>
		/// Adds one editable row bound to the given SAVariable, the same way the top spinners are
		/// bound to iv1 but listing every property type; each row's closures keep their own
		/// proplist.
		/// </summary>
		void AddDepVar(PortableFlowsheetBase.Optimization.SAVariable depvar, List<string> objlist){
		
			var su = flowsheet.FlowsheetOptions.SelectedUnitSystem;
			var proplist = new List<string>();
						
			var myview = (LinearLayout)LayoutInflater.FromContext (Context).Inflate (Resource.Layout.variableitem, null);
			
			var spinobj = (Spinner)myview.FindViewById (Resource.Id.spinner1);
			var spinprop = (Spinner)myview.FindViewById (Resource.Id.spinner2);
			
			var objlistArrayAdapter = 
				new ArrayAdapter (Context, Android.Resource.Layout.SimpleSpinnerItem, objlist);
			spinobj.Adapter = objlistArrayAdapter;

			spinobj.ItemSelected += (sender2, e2) => {
				if (e2.Position > 0) {	
					depvar.objectID = flowsheet.GetFlowsheetSimulationObject(objlist[e2.Position]).Name;
					depvar.objectTAG = objlist[e2.Position];
					proplist = flowsheet.GetFlowsheetSimulationObject (objlist [e2.Position]).GetProperties (PortableInterfaces.Enums.PropertyType.ALL).ToList ();
					proplist.Insert (0, "");
					var arrayAdapter =
						new ArrayAdapter (Context, Android.Resource.Layout.SimpleSpinnerItem, proplist.Select((x) => flowsheet.GetTranslatedString(x)).ToList());
					spinprop.Adapter = arrayAdapter;
					spinprop.SetSelection(proplist.IndexOf(depvar.propID));
				} else {
					spinprop.Adapter = null;
				}
				
			};

			// Restores the saved object for a variable that already exists in the case.
			if (flowsheet.SimulationObjects.ContainsKey (depvar.objectID)) spinobj.SetSelection(objlist.IndexOf (flowsheet.SimulationObjects [depvar.objectID].GraphicObject.Tag));
			
			spinprop.ItemSelected += (sender2, e2) => {
				if (e2.Position > 0) {	
					depvar.propID = proplist[e2.Position];
					depvar.unit = flowsheet.GetFlowsheetSimulationObject(objlist[spinobj.SelectedItemPosition]).GetPropertyUnit (proplist [e2.Position], su);
				}
			};

			var ll = (LinearLayout)FindViewById (Resource.Id.linearLayoutDepVars);
			
			// Removes the variable from the case and its row from the list together; a run already
			// started keeps its own copy of the variables.
			myview.FindViewById<ImageButton>(Resource.Id.imageButtonRemoveDepVar).Click += (sender2, e2) => {
				mycase.depvariables.Remove(depvar.id);
				ll.RemoveView(myview);
			};
		
			ll.AddView (myview);
			
		}
		
	}
}
