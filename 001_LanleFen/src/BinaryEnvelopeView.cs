/*
 * Builds an Android view where the user picks two flowsheet compounds, an envelope type, a
 * temperature, a pressure and phase-equilibrium options, then computes and plots a binary phase
 * envelope. Initialize inflates the layout and adds every input row. The settings dialog writes
 * four local flags, and the build handler reads them later through the same closures. The build
 * handler assembles a two-compound material stream from the first property package and runs the
 * shared Calculation on a background task. It then posts the plot and text output back on the UI
 * thread, and two more handlers export the current plot as PDF or PNG.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Android.Animation;
using Android.App;
using Android.Content;
using Android.Graphics;
using Android.OS;
using Android.Text;
using Android.Text.Style;
using Android.Util;
using Android.Views;
using Android.Views.Animations;
using Android.Widget;
using PortableInterfaces;
using PortableSharedClasses.SystemsOfUnits;
using LanleFen.Code;
using Newtonsoft.Json;
using Unit = PortableInterfaces.IUnitsOfMeasure;

namespace LanleFen
{
    public class BinaryEnvelopeView : LinearLayout
    {
        /// <summary>
        /// Source of compounds, property packages and unit and number-format options. Only the
        /// IFlowsheet constructor sets it before Initialize runs, so the other constructors produce
        /// an empty layout.
        /// </summary>
        public IFlowsheet flowsheet;
        public BinaryEnvelopeView(Context context) : base(context)
        {
            Initialize();
        }

        public BinaryEnvelopeView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
            Initialize();
        }

        public BinaryEnvelopeView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
        {
            Initialize();
        }

        public BinaryEnvelopeView(Context context, IFlowsheet fs) : base(context)
        {
            flowsheet = fs;
            Initialize();
        }

        void Initialize()
        {
            // Without a flowsheet nothing is inflated or wired, so the view stays empty.
            if (flowsheet == null) return;
            FocusableInTouchMode = true;
            AddView(View.Inflate(this.Context, Resource.Layout.content_binary_envelope, null));

            // This unit system labels the text boxes and converts their values both ways: from SI
            // for display here, and back to SI in the build handler.
            Unit su = flowsheet.FlowsheetOptions.SelectedUnitSystem;
            string nf = flowsheet.FlowsheetOptions.NumberFormat;

            // The build handler looks compounds up in SelectedCompounds by these names, so each
            // compound's Name must equal its dictionary key.
            var complist = flowsheet.SelectedCompounds.Values.Select(x2 => x2.Name).ToList();
            // A "touch to select..." entry at position 0 (as in the envelope types array) keeps
            // spinner positions aligned with complist, which is later indexed by
            // SelectedItemPosition to get the compound name, and is refused by the build guard.
            complist.Insert(0, Shared.SpinnerHint);

            // Both compound spinners share complist and start at position 0, the hint. Their
            // selection callbacks do nothing because the selection is only read when building.
            var spinnerComp1 = Shared.CreateAndAddSpinnerRow(
                this, Resource.Id.linearLayout1, "Compound 1", complist, 0,
                (arg1, arg2, arg3) => { });

            var spinnerComp2 = Shared.CreateAndAddSpinnerRow(
                this, Resource.Id.linearLayout1, "Compound 2", complist, 0,
                (arg1, arg2, arg3) => { });

            // In the build switch, positions 1 to 4 of this spinner map to calculation types,
            // while position 0 is the hint.
            var spinnerPE = Shared.CreateAndAddSpinnerRow(this,
                Resource.Id.linearLayout1, "Envelope Type",
                Resources.GetStringArray(Resource.Array.binary_envelope_types),
                0, (arg1, arg2, arg3) => { });

            // Stored as a string that defaults to "8" and is later parsed with float.Parse for the
            // results text size.
            var fontsize = Context.GetSharedPreferences("prefs.txt", FileCreationMode.Private).GetString("fontsize1", "8");

            // The text boxes start at the SI defaults 298.15 K and 101325 Pa converted into the
            // selected units, e.g. 25 in a Celsius system. Their change callbacks are empty
            // because the values are read at build time.
            var tval = Shared.CreateAndAddTextBoxRow(
                this, Resource.Id.linearLayout1, nf,
                "Temperature (" + su.temperature + ")",
                UnitsConverter.ConvertFromSI(su.temperature, 298.15f), (a1, a2, a3) => { });

            var pval = Shared.CreateAndAddTextBoxRow(
                this, Resource.Id.linearLayout1, nf,
                "Pressure (" + su.pressure + ")",
                UnitsConverter.ConvertFromSI(su.pressure, 101325), (a1, a2, a3) => { });


            // These flags are locals captured by both the settings dialog and the build handler,
            // so checkbox changes persist between dialog openings and reach the next build. Only
            // VLE starts on.
            bool vle = true, lle = false, sle = false, critical = false;

            Shared.CreateAndAddButtonRow(
                this, Resource.Id.linearLayout1, "Envelope Settings", (arg1, arg2, arg3) =>
                {
                    // The dialog is rebuilt on every tap, with each checkbox initialised from the
                    // current flag value.
                    var sv = new ScrollView(this.Context);

                    // The rows below are added using ll.Id as their parent id, so the layout is
                    // given a random one.
                    var ll = new LinearLayout(this.Context)
                    {
                        Orientation = Orientation.Vertical,
                        Id = new Random().Next()
                    };

                    Shared.CreateAndAddCheckBoxRow(ll, ll.Id, "VLE", vle, (arg1a, arg2a, arg3a) => { vle = arg3a.Checked; });
                    Shared.CreateAndAddDescriptionRow(ll, ll.Id, "VLE calculation works on all diagram types.");
                    Shared.CreateAndAddCheckBoxRow(ll, ll.Id, "LLE", lle, (arg1a, arg2a, arg3a) => { lle = arg3a.Checked; });
                    Shared.CreateAndAddDescriptionRow(ll, ll.Id, "LLE calculation works on T-x/y and P-x/y diagrams if the first added Property Package is associated with a Flash Algorithm which supports Liquid-Liquid equilibria.");
                    Shared.CreateAndAddCheckBoxRow(ll, ll.Id, "SLE", sle, (arg1a, arg2a, arg3a) => { sle = arg3a.Checked; });
                    Shared.CreateAndAddDescriptionRow(ll, ll.Id, "SLE calculation works on T-x/y diagrams only.");
                    Shared.CreateAndAddCheckBoxRow(ll, ll.Id, "Critical Line", critical, (arg1a, arg2a, arg3a) => { critical = arg3a.Checked; });
                    Shared.CreateAndAddDescriptionRow(ll, ll.Id, "Critical Line calculation works on T-x/y diagrams only.");

                    var builder = new AlertDialog.Builder(this.Context);

                    sv.AddView(ll);

                    builder.SetView(sv);
                    builder.SetTitle("Envelope Settings");
                    // The checkbox callbacks have already updated the flags, so OK only closes the
                    // dialog.
                    builder.SetPositiveButton("OK", new EventHandler<DialogClickEventArgs>((sender, e) =>
                    {
                    }));
                    builder.Create().Show();
                });

            // Left empty here; the build logic is attached to btnBuild.Click below, after txtResults and
            // calc exist.
            var btnBuild = Shared.CreateAndAddButtonRow(
                this, Resource.Id.linearLayout1, "Build Envelope", (arg1, arg2, arg3) =>
                {

                });

            var txtResults = FindViewById<EditText>(Resource.Id.content_calc_txtresults);
            txtResults.TextSize = float.Parse(fontsize);

            // One Calculation instance serves every build. Each run overwrites its package,
            // mixture, units, options and type before calling Calculate.
            var calc = new PortableDTL.Calculator.Calculation();

            btnBuild.Click += new EventHandler((sender, e) =>
            {

                // Building requires all three spinners to be off their hint entries, plus at least
                // one property package and one compound.
                if (spinnerPE.SelectedItem.ToString() != "touch to select..." &&
                    spinnerComp1.SelectedItem.ToString() != "touch to select..." &&
                    spinnerComp2.SelectedItem.ToString() != "touch to select..." &&
                    flowsheet.PropertyPackages.Count() > 0 && flowsheet.SelectedCompounds.Count() > 0)
                {

                    // Spinner positions index complist, which mirrors the spinner items, and the
                    // resulting name is used as the dictionary key.
                    var comp1 = flowsheet.SelectedCompounds[complist[spinnerComp1.SelectedItemPosition]];
                    var comp2 = flowsheet.SelectedCompounds[complist[spinnerComp2.SelectedItemPosition]];

                    // Both spinners share one list, so picking the same entry twice is rejected
                    // here, before any calculation state changes or duplicate compound keys reach
                    // the phase dictionaries.
                    if (comp1.Name == comp2.Name)
                    {
                        Toast.MakeText(this.Context, "Please select two different compounds and try again.", ToastLength.Short).Show();
                        return;
                    }


                    // Only the first property package is used, and the cast requires it to be the
                    // concrete PortableDTL PropertyPackage type.
                    calc.PropertyPackageInstance = (PortableDTL.DTL.SimulationObjects.PropertyPackages.PropertyPackage)flowsheet.PropertyPackages.Values.First();

                    // This temporary stream carries just the two compounds. Each phase gets its
                    // own Compound entries, which point at the flowsheet's constant-property
                    // objects.
                    var ms1 = new PortableDTL.DTL.SimulationObjects.Streams.MaterialStream("", "");
                    ms1.SetFlowsheet(flowsheet);
                    ms1.PropertyPackage = calc.PropertyPackageInstance;
                    foreach (var p in ms1.Phases.Values)
                    {
                        p.Compounds.Add(comp1.Name, new PortableSharedClasses.BaseClasses.Compound(comp1.Name, ""));
                        p.Compounds[comp1.Name].ConstantProperties = comp1;
                        p.Compounds.Add(comp2.Name, new PortableSharedClasses.BaseClasses.Compound(comp2.Name, ""));
                        p.Compounds[comp2.Name].ConstantProperties = comp2;
                    }

                    // If a box does not parse, phase 0 keeps the stream's own value for that
                    // property. Valid entries are converted back to SI first.
                    if (double.TryParse(tval.Text, out var dd))
                    {
                        ms1.Phases[0].Properties.temperature = UnitsConverter.ConvertToSI(su.temperature, double.Parse(tval.Text));
                    }

                    if (double.TryParse(pval.Text, out dd))
                    {
                        ms1.Phases[0].Properties.pressure = UnitsConverter.ConvertToSI(su.pressure, double.Parse(pval.Text));
                    }

                    calc.Mix = ms1.CreateMixture();

                    calc.PropertyPackageInstance.StabilityTestSeverity = Enums.StabTestSeverity.Fast;
                    // Stability tests are keyed on exactly the two compounds added above.
                    calc.PropertyPackageInstance.StabilityTestKeyCompounds = ms1.Phases[0].Compounds.Keys.ToArray();

                    calc.Units = (Units)flowsheet.FlowsheetOptions.SelectedUnitSystem;

                    // The four envelope flags sit at indices 3 to 6 in the order VLE, LLE, SLE,
                    // critical line.
                    calc.BinaryEnvelopeOptions = new object[] { "", 0, 0, vle, lle, sle, critical, false };

                    // The guard excludes position 0, and the listed positions pick the calculation
                    // type; for example, position 2 selects Binary_PXY_Diagram.
                    switch (spinnerPE.SelectedItemPosition)
                    {
                        case 1:
                            calc.CalcType = PortableDTL.Calculator.CalculationType.Binary_TXY_Diagram;
                            break;
                        case 2:
                            calc.CalcType = PortableDTL.Calculator.CalculationType.Binary_PXY_Diagram;
                            break;
                        case 3:
                            calc.CalcType = PortableDTL.Calculator.CalculationType.Binary_PXY_Boiling_Condensation;
                            break;
                        case 4:
                            calc.CalcType = PortableDTL.Calculator.CalculationType.Binary_TXY_Boiling_Condensation;
                            break;
                    }

                    PortableDTL.Calculator.CalculationResults results = null;

                    // The progress dialog is shown before the task starts and dismissed in the
                    // continuation.
                    var dialog = MyProgressDialog.Show(this.Context, "Building Binary Envelope", "Please Wait...", true);

                    // Calculate runs off the UI thread, and ContinueWith fires once it finishes.
                    // RunOnUiThread is needed because Android views may only be touched on the UI
                    // thread, and the cast requires the hosting context to be MainActivity.
                    Task.Factory.StartNew(() =>
                    {
                        results = calc.Calculate();
                    }).ContinueWith((t) =>
                    {
                        ((MainActivity)this.Context).RunOnUiThread(() =>
                        {

                            if (dialog != null) dialog.Dismiss();

                            // If the results carry an exception, its message is shown instead of a
                            // plot. A result with no plot models is reported as invalid.
                            if (results.ExceptionResult == null)
                            {

                                if (results.PlotModels.Count > 0)
                                {
                                    // Only the first plot model is shown. It is scaled by the
                                    // ChartScale percentage, so for example 150 gives a factor of
                                    // 1.5.
                                    var pw = FindViewById<OxyPlot.Xamarin.Android.PlotView>(Resource.Id.PlotView1);
                                    pw.Model = results.PlotModels.FirstOrDefault();
                                    pw.SetBackgroundColor(Color.White);
                                    PortableDTL.OxyPlot.ScaleChartItems(pw.Model, SharedOptions.ChartScale / 100.0);
                                    // Click and long-click handling on the view is turned off
                                    // whenever chart zooming is enabled.
                                    pw.Clickable = !SharedOptions.ChartZoomable;
                                    pw.LongClickable = !SharedOptions.ChartZoomable;
                                    Shared.ConfigureColors(pw);
                                    pw.InvalidatePlot(true);

                                    // Text output is only written when a plot was produced, so it
                                    // stays paired with the chart on screen.
                                    txtResults.Text = results.TextOutput;
                                }
                                else
                                {
                                    txtResults.Text = "Invalid result";
                                }
                            }
                            else
                            {
                                txtResults.Text = results.ExceptionResult.Message;
                            }

                        });
                    });
                }
                else
                {
                    txtResults.Text = "Error: Add/Setup  Property Package and try again.";
                }

            });

            // Exports whatever model the plot view holds, at its on-screen pixel size, into a PDF
            // in the public Downloads folder. The file name carries a UTC timestamp, so names sort
            // chronologically.
            FindViewById<Button>(Resource.Id.content_calc_button_saveplot_pdf).Click += new EventHandler((sender, e) =>
            {
                var plotview = FindViewById<OxyPlot.Xamarin.Android.PlotView>(Resource.Id.PlotView1);
                string filePathPDF = System.IO.Path.Combine(Android.OS.Environment.GetExternalStoragePublicDirectory(Android.OS.Environment.DirectoryDownloads).AbsolutePath,
                    "binary_envelope_" + DateTime.UtcNow.ToString("yyyy_MM_dd_HH_mm_ss") + ".pdf");
                // Any I/O or export error is reported as a toast instead of propagating out of the
                // click handler.
                try
                {
                    using (FileStream stream = new FileStream(filePathPDF, FileMode.OpenOrCreate))
                    {
                        OxyPlot.PdfExporter.Export(plotview.Model, stream, plotview.Width, plotview.Height);
                    }
                    Toast.MakeText(this.Context, "Chart successfully saved to " + filePathPDF, ToastLength.Long).Show();
                }
                catch (Exception ex)
                {
                    Toast.MakeText(this.Context, "Error: " + ex.Message.ToString(), ToastLength.Long).Show();
                }
            });

            // Saves the plot view's drawing cache as a PNG in the public Pictures folder, named
            // with a UTC timestamp like the PDF export.
            FindViewById<Button>(Resource.Id.content_calc_button_saveplot_img).Click += new EventHandler((sender, e) =>
            {
                var plotview = FindViewById<OxyPlot.Xamarin.Android.PlotView>(Resource.Id.PlotView1);
                string filePathIMG = System.IO.Path.Combine(Android.OS.Environment.GetExternalStoragePublicDirectory(Android.OS.Environment.DirectoryPictures).AbsolutePath,
                    "welnolio_binary_chart_" + DateTime.UtcNow.ToString("yyyy_MM_dd_HH_mm_ss") + ".png");
                // The drawing cache must be enabled before GetDrawingCache can return the rendered
                // bitmap.
                plotview.DrawingCacheEnabled = true;
                var bitmap = plotview.GetDrawingCache(true);
                try
                {
                    using (FileStream stream = new FileStream(filePathIMG, FileMode.OpenOrCreate))
                    {
                        // PNG is lossless, so the quality value of 100 does not change the output.
                        bitmap.Compress(Bitmap.CompressFormat.Png, 100, stream);
                    }
                    Toast.MakeText(this.Context, "Chart successfully saved to " + filePathIMG, ToastLength.Long).Show();
                }
                catch (Exception ex)
                {
                    Toast.MakeText(this.Context, "Error: " + ex.Message.ToString(), ToastLength.Long).Show();
                }
            });

        }

    }
}
