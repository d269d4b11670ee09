/*
 * Runs a true-critical-point calculation for a material stream chosen from the flowsheet and shows
 * the text result in an EditText. When Calculate is clicked, the chosen stream is resolved by tag
 * and its preferred property package is copied into a shared Calculation object. A mixture is
 * built from the stream, and Calculate runs on a background task behind a progress dialog. The
 * result or the exception message is then written back on the UI thread.
 */
using System;
using OxyPlot.Xamarin.Android;
using System.Linq;
using Android.Content;
using Android.Util;
using Android.Views;
using Android.Widget;
using PortableInterfaces;
using PortableInterfaces.Enums.GraphicObjects;
using PortableFlowsheetDrawing;
using PortableFlowsheetDrawing.GraphicObjects;
using Android.Graphics.Drawables;
using System.Runtime;
using LanleFen.Code;
using AndroidX.AppCompat.App;
using Google.Android.Material.FloatingActionButton;
using Android.Runtime;
using AndroidX.ConstraintLayout.Widget;
using Android.App;
using System.IO;
using Newtonsoft.Json;
using YAMP;
using YAMP.Exceptions;
using Android.Text;
using PortableSharedClasses.Structures;
using Xamarin.Essentials;
using PortableSharedClasses.SystemsOfUnits;

using PortableDTL.DTL.SimulationObjects;
using PortableDTL.DTL.SimulationObjects.Streams;
using System.Threading.Tasks;
using PortableDTL.Calculator;
using Newtonsoft.Json.Linq;

namespace LanleFen
{
    public class TrueCriticalPointView : LinearLayout
    {

        public IFlowsheet flowsheet;

        public TrueCriticalPointView(Context context) : base(context)
        {
            Initialize();
        }
        public TrueCriticalPointView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
            Initialize();
        }
        public TrueCriticalPointView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
        {
            Initialize();
        }
        public TrueCriticalPointView(Context context, IFlowsheet fs) : base(context)
        {
            flowsheet = fs;
            Initialize();
        }

        void Initialize()
        {
            // Views inflated from XML have no flowsheet and are left empty.
            if (flowsheet == null) return;

            FocusableInTouchMode = true;

            AddView(Inflate(Context, Resource.Layout.settings_truecriticalpoint, null));

            // Only material streams are offered, because the handler casts the chosen object to
            // MaterialStream.
            var ms = flowsheet.SimulationObjects.Values.Where(x => x.GraphicObject.ObjectType == ObjectType.MaterialStream).ToList();

            var mslist = ms.Select(x2 => x2.GraphicObject.Tag).ToList();
            // The blank entry at index 0 means "no stream"; the click handler requires a position
            // above 0.
            mslist.Insert(0, "");

            var spinner = Shared.CreateAndAddSpinnerRow(this, Resource.Id.llmain, "Material Stream", mslist, 0, (arg1,arg2,arg3) => {
            });

            var btncalc = Shared.CreateAndAddButtonRow(this, Resource.Id.llmain, "Calculate", (arg1, arg2, arg3) => { });

            var lblresults = FindViewById<EditText>(Resource.Id.txtresults);

            // One Calculation instance is shared by all clicks; each click overwrites its package,
            // mixture, type and units before calculating.
            var calc = new Calculation();

            btncalc.Click += (object sender, EventArgs e) =>
            {
                // The calculation needs a chosen stream plus at least one property package and one
                // compound; otherwise the error text is shown instead.
                if (spinner.SelectedItemPosition > 0 && flowsheet.PropertyPackages.Count() > 0 && flowsheet.SelectedCompounds.Count() > 0)
                {

                    MaterialStream ims;
                    try
                    {
                        // A failed lookup or cast lands in the catch, shows a toast, and leaves
                        // the previous result text unchanged.
                        ims = (MaterialStream)flowsheet.GetFlowsheetSimulationObject(mslist[spinner.SelectedItemPosition]);
                    }
                    catch
                    {
                        Android.Widget.Toast.MakeText(this.Context, "Please select a Material Stream and try again.", Android.Widget.ToastLength.Short).Show();
                        return;
                    }

                    calc.PropertyPackageInstance = (PortableDTL.DTL.SimulationObjects.PropertyPackages.PropertyPackage)ims.PreferredPropertyPackage;

                    // The stream is given the same package instance before its mixture is built,
                    // so the stream and the calculation share one package.
                    ims.PropertyPackage = calc.PropertyPackageInstance;

                    calc.Mix = ims.CreateMixture();
                    calc.CalcType = CalculationType.TrueCriticalPoint;
                    calc.Units = (Units)flowsheet.FlowsheetOptions.SelectedUnitSystem;

                    CalculationResults results = null;

                    var dialog = MyProgressDialog.Show(Context, "Calculating", "Please Wait...", true);
                    // Calculate runs off the UI thread so the progress dialog can stay visible
                    // while it works.
                    Task.Factory.StartNew(() =>
                    {
                       results = calc.Calculate();
                    }).ContinueWith(t =>
                    {
                        ((MainActivity)this.Context).RunOnUiThread(() =>
                        {
                        if (dialog != null) dialog.Dismiss();
                            // A non-null ExceptionResult means the calculation reported a failure,
                            // so its message replaces the text output.
                            if (results.ExceptionResult == null)
                            {
                                lblresults.Text = results.TextOutput;
                            }
                            else
                            {
                                lblresults.Text = results.ExceptionResult.Message;
                            }
                        });
                    });

                }
                else
                {
                    // Shown without starting a task, so no progress dialog appears in this case.
                    lblresults.Text = "Error: Add compounds and/or setup a Property Package and try again.";
                }

            };

        }
    }
}
