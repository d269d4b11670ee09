/*
 * Builds an Android screen that computes a phase envelope for a chosen material stream of a
 * flowsheet, then shows the chart and its text output. The UI is built once, when the view is
 * constructed with a flowsheet. One options object and one calculator are created at that point
 * and shared by every handler. The settings dialog writes straight into that options object. The
 * build button copies the stream's property package, mixture, unit system and those options into
 * the calculator. It then runs the calculation on a background task and puts the results back on
 * the UI thread. The two save buttons write the current chart to public storage as a PDF or a PNG.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Android.App;
using Android.Content;
using Android.Graphics;
using Android.Runtime;
using Android.Util;
using Android.Views;
using Android.Widget;
using LanleFen;
using LanleFen.Code;
using PortableDTL;
using PortableInterfaces;
using Plugin.InAppBilling;

namespace LanleFen
{
    /// <summary>
    /// Vertical layout view that holds the spinners, the buttons, the result text box and the plot
    /// view inflated from the viewphaseenvelope layout.
    /// </summary>
    public class PhaseEnvelopeView : LinearLayout
    {

        /// <summary>
        /// Flowsheet the view works on. Only the constructor that takes an IFlowsheet sets it, and
        /// it does so before calling Initialize.
        /// </summary>
        public IFlowsheet flowsheet;

        /// <summary>
        /// These three standard view constructors leave flowsheet null, so Initialize returns at
        /// once and the view stays empty.
        /// </summary>
        public PhaseEnvelopeView(Context context) : base(context) { Initialize(); }
        public PhaseEnvelopeView(Context context, IAttributeSet attrs) : base(context, attrs) { Initialize(); }
        public PhaseEnvelopeView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle) { Initialize(); }
        /// <summary>
        /// Assigns the flowsheet first, because Initialize reads it to build every row.
        /// </summary>
        public PhaseEnvelopeView(Context context, IFlowsheet fs) : base(context) { flowsheet = fs; Initialize(); }

        /// <summary>
        /// Creates the whole screen and wires every handler. The local variables declared here are
        /// captured by the lambdas, so they live as long as the view does.
        /// </summary>
        void Initialize()
        {
            // Without a flowsheet there are no streams, units or packages to show, so no layout is
            // inflated.
            if (flowsheet == null) return;

            // The unit system is read once here. Its unit names are used in the settings labels
            // and for converting user input to SI.
            var su = flowsheet.FlowsheetOptions.SelectedUnitSystem;

            FocusableInTouchMode = true;

            AddView(Inflate(Context, Resource.Layout.viewphaseenvelope, null));

            // Collects the tag of each simulation object whose graphic is a material stream. These
            // tags fill the stream spinner and are later used to look the stream up again.
            List<string> mslist = (from x in flowsheet.SimulationObjects.Values
                                   where x.GraphicObject.ObjectType == PortableInterfaces.Enums.GraphicObjects.ObjectType.MaterialStream
                                   select x.GraphicObject.Tag).ToList();

            // The blank entry at index 0 means "nothing selected". The build handler needs a
            // position above 0, and spinner positions index straight into this list.
            mslist.Insert(0, "");

            var spinnerMS = Shared.CreateAndAddSpinnerRow(this, Resource.Id.llmain, "Material Stream", mslist, 0, (ob, ev, sp) => { });
            // Position 0 of the envelope-type array is likewise treated as no choice. Positions 1
            // to 7 are mapped to calculation types in the build handler.
            var spinnerPE = Shared.CreateAndAddSpinnerRow(this, Resource.Id.llmain, "Envelope Type", Resources.GetStringArray(Resource.Array.phenvtypes), 0, (ob, ev, sp) => { });

            var prefs = Context.GetSharedPreferences("prefs.txt", Android.Content.FileCreationMode.Private);
            // The font size is stored as a string preference, with "8" used when it is absent. It
            // is parsed to a float for the result text size.
            var fontsize = prefs.GetString("fontsize1", "8");

            var txtResults = FindViewById<EditText>(Resource.Id.phasenvelope_txtResults);
            txtResults.TextSize = float.Parse(fontsize);

            // One calculator and one options object per view. Because the handlers capture them,
            // settings changed in the dialog carry over between dialog openings and between
            // builds.
            PortableDTL.Calculator.Calculation calc = new PortableDTL.Calculator.Calculation();

            PortableDTL.DTL.SimulationObjects.PropertyPackages.PhaseEnvelopeOptions EnvelopeOptions = new PortableDTL.DTL.SimulationObjects.PropertyPackages.PhaseEnvelopeOptions();

            Shared.CreateAndAddButtonRow(this, Resource.Id.llmain, "Envelope Settings", (ob, ev, b) =>
            {

                ScrollView sview = new ScrollView(Context);

                LinearLayout vwc = new LinearLayout(Context);
                vwc.Orientation = Orientation.Vertical;
                // A fresh random id is given to the container so it can be passed, together with
                // the container, to each Shared row helper.
                vwc.Id = new Random().Next();

                // Flash choices offered for both the bubble and dew curves. The current option
                // value is found with Array.IndexOf to pick the initial spinner position, and the
                // selected position reads the string back.
                string[] fopts = new string[] { "PVF", "TVF" };

                Shared.CreateAndAddLabelBoxRow(vwc, vwc.Id, "General");

                // Each row's callback writes the change into EnvelopeOptions right away, so
                // nothing needs to be collected when the dialog closes.
                Shared.CreateAndAddCheckBoxRow(vwc, vwc.Id, "Quality Line", EnvelopeOptions.QualityLine, (ob2, ev2, btn) =>
                {
                    EnvelopeOptions.QualityLine = btn.Checked;
                });
                Shared.CreateAndAddDescriptionRow(vwc, vwc.Id, "Includes a Quality Line in the chart (TP only).");

                // Text rows only update the option when the text parses as a number. Invalid text
                // leaves the previous value in place.
                Shared.CreateAndAddTextBoxRow(vwc, vwc.Id, "G6", "Quality Value", EnvelopeOptions.QualityValue, (ob2, ev2, box) =>
                {
                    if (box.Text.IsValidDouble())
                    {
                        EnvelopeOptions.QualityValue = box.Text.ToDoubleFromCurrent();
                    }
                });
                Shared.CreateAndAddDescriptionRow(vwc, vwc.Id, "Vapor Phase Mole Fraction for Quality Line, between 0.0 and 1.0.");

                Shared.CreateAndAddCheckBoxRow(vwc, vwc.Id, "Stability Curve", EnvelopeOptions.StabilityCurve, (ob2, ev2, btn) =>
                {
                    EnvelopeOptions.StabilityCurve = btn.Checked;
                });
                Shared.CreateAndAddDescriptionRow(vwc, vwc.Id, "Includes the Stability Curve in the chart (TP only). Works with PR and SRK Property Packages.");

                Shared.CreateAndAddCheckBoxRow(vwc, vwc.Id, "Phase Identification Curve", EnvelopeOptions.PhaseIdentificationCurve, (ob2, ev2, btn) =>
                {
                    EnvelopeOptions.PhaseIdentificationCurve = btn.Checked;
                });
                Shared.CreateAndAddDescriptionRow(vwc, vwc.Id, "Calculates the PI curve (TP only), where the region above the curve is for a liquid-like phase and the region beyond the curve is for a vapor-like phase. Calculated using the PR EOS.");

                Shared.CreateAndAddCheckBoxRow(vwc, vwc.Id, "Operation Point", EnvelopeOptions.OperatingPoint, (ob2, ev2, btn) =>
                {
                    EnvelopeOptions.OperatingPoint = btn.Checked;
                });
                Shared.CreateAndAddDescriptionRow(vwc, vwc.Id, "Includes the operating point in the chart.");

                Shared.CreateAndAddLabelBoxRow(vwc, vwc.Id, "Bubble Points");

                Shared.CreateAndAddCheckBoxRow(vwc, vwc.Id, "Custom Initialization", EnvelopeOptions.BubbleUseCustomParameters, (ob2, ev2, btn) =>
                {
                    EnvelopeOptions.BubbleUseCustomParameters = btn.Checked;
                });
                Shared.CreateAndAddDescriptionRow(vwc, vwc.Id, "Use the custom initialization options if the generated curve for bubble points has invalid points.");

                Shared.CreateAndAddSpinnerRow(vwc, vwc.Id, "Initial Flash", fopts, Array.IndexOf(fopts, EnvelopeOptions.BubbleCurveInitialFlash), (ob2, ev2, sp) =>
                {
                    EnvelopeOptions.BubbleCurveInitialFlash = fopts[sp.SelectedItemPosition];
                });

                // The entered number is read in the flowsheet's pressure unit and converted to SI
                // before it is stored. The temperature and step rows below do the same with their
                // own units.
                Shared.CreateAndAddTextBoxRow(vwc, vwc.Id, "G6", "Initial Pressure (" + su.pressure + ")", EnvelopeOptions.BubbleCurveInitialPressure, (ob2, ev2, box) =>
                {
                    if (box.Text.IsValidDouble())
                    {
                        EnvelopeOptions.BubbleCurveInitialPressure = box.Text.ToDoubleFromCurrent().ConvertToSI(su.pressure);
                    }
                });

                Shared.CreateAndAddTextBoxRow(vwc, vwc.Id, "G6", "Initial Temperature (" + su.temperature + ")", EnvelopeOptions.BubbleCurveInitialTemperature, (ob2, ev2, box) =>
                {
                    if (box.Text.IsValidDouble())
                    {
                        EnvelopeOptions.BubbleCurveInitialTemperature = box.Text.ToDoubleFromCurrent().ConvertToSI(su.temperature);
                    }
                });

                Shared.CreateAndAddTextBoxRow(vwc, vwc.Id, "G6", "Maximum Temperature (" + su.temperature + ")", EnvelopeOptions.BubbleCurveMaximumTemperature, (ob2, ev2, box) =>
                {
                    if (box.Text.IsValidDouble())
                    {
                        EnvelopeOptions.BubbleCurveMaximumTemperature = box.Text.ToDoubleFromCurrent().ConvertToSI(su.temperature);
                    }
                });

                Shared.CreateAndAddTextBoxRow(vwc, vwc.Id, "G6", "Pressure Step (" + su.deltaP + ")", EnvelopeOptions.BubbleCurveDeltaP, (ob2, ev2, box) =>
                {
                    if (box.Text.IsValidDouble())
                    {
                        EnvelopeOptions.BubbleCurveDeltaP = box.Text.ToDoubleFromCurrent().ConvertToSI(su.deltaP);
                    }
                });

                Shared.CreateAndAddTextBoxRow(vwc, vwc.Id, "G6", "Temperature Step (" + su.deltaT + ")", EnvelopeOptions.BubbleCurveDeltaT, (ob2, ev2, box) =>
                {
                    if (box.Text.IsValidDouble())
                    {
                        EnvelopeOptions.BubbleCurveDeltaT = box.Text.ToDoubleFromCurrent().ConvertToSI(su.deltaT);
                    }
                });

                // The "N0" format shows a whole number. Input is parsed as a double and then
                // truncated by the int cast, so "12.7" is stored as 12.
                Shared.CreateAndAddTextBoxRow(vwc, vwc.Id, "N0", "Maximum Points", EnvelopeOptions.BubbleCurveMaximumPoints, (ob2, ev2, box) =>
                {
                    if (box.Text.IsValidDouble())
                    {
                        EnvelopeOptions.BubbleCurveMaximumPoints = (int)box.Text.ToDoubleFromCurrent();
                    }
                });

                Shared.CreateAndAddLabelBoxRow(vwc, vwc.Id, "Dew Points");

                // The dew-point block mirrors the bubble-point block field for field, but writes
                // the Dew* options.
                Shared.CreateAndAddCheckBoxRow(vwc, vwc.Id, "Custom Initialization", EnvelopeOptions.DewUseCustomParameters, (ob2, ev2, btn) =>
                {
                    EnvelopeOptions.DewUseCustomParameters = btn.Checked;
                });
                Shared.CreateAndAddDescriptionRow(vwc, vwc.Id, "Use the custom initialization options if the generated curve for dew points has invalid points.");

                Shared.CreateAndAddSpinnerRow(vwc, vwc.Id, "Initial Flash", fopts, Array.IndexOf(fopts, EnvelopeOptions.DewCurveInitialFlash), (ob2, ev2, sp) =>
                {
                    EnvelopeOptions.DewCurveInitialFlash = fopts[sp.SelectedItemPosition];
                });

                Shared.CreateAndAddTextBoxRow(vwc, vwc.Id, "G6", "Initial Pressure (" + su.pressure + ")", EnvelopeOptions.DewCurveInitialPressure, (ob2, ev2, box) =>
                {
                    if (box.Text.IsValidDouble())
                    {
                        EnvelopeOptions.DewCurveInitialPressure = box.Text.ToDoubleFromCurrent().ConvertToSI(su.pressure);
                    }
                });

                Shared.CreateAndAddTextBoxRow(vwc, vwc.Id, "G6", "Initial Temperature (" + su.temperature + ")", EnvelopeOptions.DewCurveInitialTemperature, (ob2, ev2, box) =>
                {
                    if (box.Text.IsValidDouble())
                    {
                        EnvelopeOptions.DewCurveInitialTemperature = box.Text.ToDoubleFromCurrent().ConvertToSI(su.temperature);
                    }
                });

                Shared.CreateAndAddTextBoxRow(vwc, vwc.Id, "G6", "Maximum Temperature (" + su.temperature + ")", EnvelopeOptions.DewCurveMaximumTemperature, (ob2, ev2, box) =>
                {
                    if (box.Text.IsValidDouble())
                    {
                        EnvelopeOptions.DewCurveMaximumTemperature = box.Text.ToDoubleFromCurrent().ConvertToSI(su.temperature);
                    }
                });

                Shared.CreateAndAddTextBoxRow(vwc, vwc.Id, "G6", "Pressure Step (" + su.deltaP + ")", EnvelopeOptions.DewCurveDeltaP, (ob2, ev2, box) =>
                {
                    if (box.Text.IsValidDouble())
                    {
                        EnvelopeOptions.DewCurveDeltaP = box.Text.ToDoubleFromCurrent().ConvertToSI(su.deltaP);
                    }
                });

                Shared.CreateAndAddTextBoxRow(vwc, vwc.Id, "G6", "Temperature Step (" + su.deltaT + ")", EnvelopeOptions.DewCurveDeltaT, (ob2, ev2, box) =>
                {
                    if (box.Text.IsValidDouble())
                    {
                        EnvelopeOptions.DewCurveDeltaT = box.Text.ToDoubleFromCurrent().ConvertToSI(su.deltaT);
                    }
                });

                Shared.CreateAndAddTextBoxRow(vwc, vwc.Id, "N0", "Maximum Points", EnvelopeOptions.DewCurveMaximumPoints, (ob2, ev2, box) =>
                {
                    if (box.Text.IsValidDouble())
                    {
                        EnvelopeOptions.DewCurveMaximumPoints = (int)box.Text.ToDoubleFromCurrent();
                    }
                });

                AlertDialog.Builder builder = new AlertDialog.Builder(Context);
                sview.AddView(vwc);
                builder.SetView(sview);
                builder.SetTitle("Envelope Settings");
                // The OK handler is empty because every row has already written its value. The
                // button just closes the dialog.
                builder.SetPositiveButton("OK", delegate
                {

                });

                builder.Create().Show();

            });

            // The build logic is attached through Click below, rather than through the empty
            // callback given to the helper.
            var btnBuild = Shared.CreateAndAddButtonRow(this, Resource.Id.llmain, "Build Envelope", (ob, ev, btn) => { });

            btnBuild.Click += (sender, e) =>
            {

                // A build runs only when both spinners are past their blank entry and the
                // flowsheet has at least one property package and one compound. Otherwise the
                // error text is shown instead.
                if (spinnerPE.SelectedItemPosition > 0 && spinnerMS.SelectedItemPosition > 0 && flowsheet.PropertyPackages.Count() > 0 && flowsheet.SelectedCompounds.Count() > 0)
                {

                    PortableDTL.DTL.SimulationObjects.Streams.MaterialStream ms;

                    // If the lookup or the cast to MaterialStream throws, the user gets a toast
                    // and no calculation starts.
                    try
                    {
                        ms = (PortableDTL.DTL.SimulationObjects.Streams.MaterialStream)flowsheet.GetFlowsheetSimulationObject(mslist[spinnerMS.SelectedItemPosition]);
                    }
                    catch
                    {
                        Toast.MakeText(Context, "Please select a Material Stream and try again.", ToastLength.Short).Show();
                        return;
                    }

                    // The stream's preferred property package drives the calculation. It is also
                    // set as the stream's own package before the mixture is created from the
                    // stream.
                    calc.PropertyPackageInstance = (PortableDTL.DTL.SimulationObjects.PropertyPackages.PropertyPackage)ms.PreferredPropertyPackage;
                    ms.PropertyPackage = calc.PropertyPackageInstance;
                    calc.Mix = ms.CreateMixture();
                    // The flowsheet's selected unit system is cast to the calculator's Units type,
                    // so results are reported in the same units as the settings labels.
                    calc.Units = (PortableSharedClasses.SystemsOfUnits.Units)flowsheet.FlowsheetOptions.SelectedUnitSystem;
                    // The shared options object is handed over by reference, so the latest dialog
                    // edits are used on each build.
                    calc.PhaseEnvelopeOptions = EnvelopeOptions;

                    // The spinner position picks the calculation type, with 1 as VLE through 7 as
                    // the four-phase envelope. Any other position leaves CalcType as it was.
                    switch (spinnerPE.SelectedItemPosition)
                    {
                        case 1:
                            calc.CalcType = PortableDTL.Calculator.CalculationType.VLEEnvelope;
                            break;
                        case 2:
                            calc.CalcType = PortableDTL.Calculator.CalculationType.VLLEEnvelope;
                            break;
                        case 3:
                            calc.CalcType = PortableDTL.Calculator.CalculationType.LLEEnvelope;
                            break;
                        case 4:
                            calc.CalcType = PortableDTL.Calculator.CalculationType.CriticalPoint;
                            break;
                        case 5:
                            calc.CalcType = PortableDTL.Calculator.CalculationType.PTEnvelope;
                            break;
                        case 6:
                            calc.CalcType = PortableDTL.Calculator.CalculationType.PTEnvelope2;
                            break;
                        case 7:
                            calc.CalcType = PortableDTL.Calculator.CalculationType.QuattroPhaseEnvelope;
                            break;
                    }

                    PortableDTL.Calculator.CalculationResults results = null;
                    var dialog = MyProgressDialog.Show(Context, "Building Phase Envelope", "Please Wait...", true);
                    // The calculation runs off the UI thread while the progress dialog is shown.
                    // results is assigned inside the task and read only in the continuation, which
                    // runs after the task ends.
                    Task.Factory.StartNew(() =>
                    {
                        results = calc.Calculate();
                    }).ContinueWith(t =>
                    {
                        ((MainActivity)Context).RunOnUiThread(() =>
                        {
                            if (dialog != null) dialog.Dismiss();
                            if (results.ExceptionResult == null)
                            {
                                // Only the first returned plot model is shown. An empty list is
                                // reported as an invalid result.
                                if (results.PlotModels.Count > 0)
                                {
                                    var pv = FindViewById<OxyPlot.Xamarin.Android.PlotView>(Resource.Id.phasenvelope_plotView);
                                    pv.Model = results.PlotModels[0];
                                    pv.SetBackgroundColor(Color.White);
                                    // ChartScale is a percentage, so a setting of 150 scales the
                                    // chart items by 1.5.
                                    PortableDTL.OxyPlot.ScaleChartItems(pv.Model, SharedOptions.ChartScale / 100.0);
                                    // When charts are set to be zoomable, click and long-click are
                                    // turned off on the plot view. Otherwise they stay on.
                                    pv.Clickable = !SharedOptions.ChartZoomable;
                                    pv.LongClickable = !SharedOptions.ChartZoomable;
                                    Shared.ConfigureColors(pv);
                                    // Passing true asks the plot to update its data before it
                                    // redraws, so the new model and colors appear.
                                    pv.InvalidatePlot(true);
                                    txtResults.Text = results.TextOutput;
                                }
                                else
                                {
                                    txtResults.Text = "Invalid result";
                                }
                            }
                            else
                            {
                                // A failure inside the calculator comes back in ExceptionResult,
                                // and only its message is shown.
                                txtResults.Text = results.ExceptionResult.Message;
                            }
                        });
                    });
                }
                else
                {
                    txtResults.Text = "Error: Add compounds and/or setup a Property Package and try again.";
                }
            };


            // The two save buttons come from the inflated layout, not from the Shared helpers.
            // Both act on whatever model the plot view holds at click time.
            var btnExport = FindViewById<Button>(Resource.Id.phasenvelope_btnSavePDF);

            btnExport.Click += (sender, e) =>
            {
                var c = FindViewById<OxyPlot.Xamarin.Android.PlotView>(Resource.Id.phasenvelope_plotView);
                // The file goes to the public Downloads folder, named with a UTC timestamp down to
                // the second. Two exports within the same second therefore get the same name.
                var fname = System.IO.Path.Combine(Android.OS.Environment.GetExternalStoragePublicDirectory(Android.OS.Environment.DirectoryDownloads).AbsolutePath, "phase_envelope_" + DateTime.UtcNow.ToString("yyyy_MM_dd_HH_mm_ss") + ".pdf");
                try
                {
                    using (var stream = new System.IO.FileStream(fname, System.IO.FileMode.OpenOrCreate))
                    {
                        // The PDF page size is the plot view's current width and height in pixels.
                        OxyPlot.PdfExporter.Export(c.Model, stream, c.Width, c.Height);
                    }
                    Toast.MakeText(Context, "Chart successfully saved to " + fname, ToastLength.Long).Show();
                }
                catch (Exception ex)
                {
                    // Any I/O or export exception is shown as a toast instead of being thrown.
                    Toast.MakeText(Context, "Error: " + ex.Message.ToString(), ToastLength.Long).Show();
                }
            };

            var btnSavePNG = FindViewById<Button>(Resource.Id.phasenvelope_btnSavePNG);

            btnSavePNG.Click += (sender, e) =>
            {
                var c = FindViewById<OxyPlot.Xamarin.Android.PlotView>(Resource.Id.phasenvelope_plotView);
                // PNG files go to the public Pictures folder, using the same second-resolution UTC
                // timestamp scheme.
                var fname = System.IO.Path.Combine(Android.OS.Environment.GetExternalStoragePublicDirectory(Android.OS.Environment.DirectoryPictures).AbsolutePath, "welnolio_calc_chart_" + DateTime.UtcNow.ToString("yyyy_MM_dd_HH_mm_ss") + ".png");
                // Enabling the drawing cache lets GetDrawingCache return a bitmap of what the plot
                // view currently shows on screen.
                c.DrawingCacheEnabled = true;
                var bm = c.GetDrawingCache(true);
                try
                {
                    using (var stream = new System.IO.FileStream(fname, System.IO.FileMode.OpenOrCreate))
                    {
                        // The bitmap is written as a PNG at quality 100. Write errors are reported
                        // through the toast in the catch block.
                        bm.Compress(Bitmap.CompressFormat.Png, 100, stream);
                    }
                    Toast.MakeText(Context, "Chart successfully saved to " + fname, ToastLength.Long).Show();
                }
                catch (Exception ex)
                {
                    Toast.MakeText(Context, "Error: " + ex.Message.ToString(), ToastLength.Long).Show();
                }
            };
        }

    }
}
