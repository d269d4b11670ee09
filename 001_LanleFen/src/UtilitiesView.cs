/*
 * Builds a menu of utility tools and makes each button open its tool view inside a new AppCompat
 * alert dialog. The tools are pure-compound properties, true critical point, phase envelope and
 * binary envelope. Every dialog receives this view's flowsheet. Two of the buttons are enabled
 * only when MainActivity's "utilitypack" feature flag is true.
 */
using OxyPlot.Xamarin.Android;
using Android.Content;
using Android.Util;
using Android.Views;
using Android.Widget;
using PortableInterfaces;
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

namespace LanleFen
{
    public class UtilitiesView : LinearLayout
    {

        public IFlowsheet flowsheet;

        public UtilitiesView(Context context) : base(context)
        {
            Initialize();
        }
        public UtilitiesView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
            Initialize();
        }
        public UtilitiesView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
        {
            Initialize();
        }
        public UtilitiesView(Context context, IFlowsheet fs) : base(context)
        {
            flowsheet = fs;
            Initialize();
        }

        /// <summary>
        /// There is no null check on flowsheet here, so the layout is inflated and the buttons are
        /// wired even when the view is built from XML.
        /// </summary>
        void Initialize()
        {

            AddView(Inflate(Context, Resource.Layout.settings_utilities, null));

            // The cast assumes this view is hosted by MainActivity; its features map decides which
            // buttons are enabled.
            var parent = ((MainActivity)Context);

            var btnpureprops = FindViewById<Button>(Resource.Id.util_btn_pureprops);
            btnpureprops.Click += (sender, e) =>
            {
                var builder = new AndroidX.AppCompat.App.AlertDialog.Builder(Context);
                builder.SetView(new PureCompPropsView(Context, flowsheet));
                builder.Create().Show();
            };

            var btntruecritpt = FindViewById<Button>(Resource.Id.util_btn_truecritpt);
            // The flag is read once while the view is built; if the feature changes later, the
            // button state does not update until the view is rebuilt.
            btntruecritpt.Enabled = parent.features["utilitypack"];
            btntruecritpt.Click += (sender, e) =>
            {
                var builder = new AndroidX.AppCompat.App.AlertDialog.Builder(Context);
                builder.SetView(new TrueCriticalPointView(Context, flowsheet));
                builder.Create().Show();
            };

            var btnphenv = FindViewById<Button>(Resource.Id.util_btn_phenv);
            btnphenv.Enabled = parent.features["utilitypack"];
            btnphenv.Click += (sender, e) =>
            {
                var builder = new AndroidX.AppCompat.App.AlertDialog.Builder(Context);
                builder.SetView(new PhaseEnvelopeView(Context, flowsheet));
                builder.Create().Show();
            };

            var btnbinenv = FindViewById<Button>(Resource.Id.util_btn_binenv);
            // Unlike the critical-point and phase-envelope buttons, this one is not tied to the
            // feature flag.
            btnbinenv.Click += (sender, e) =>
            {
                var builder = new AndroidX.AppCompat.App.AlertDialog.Builder(Context);
                builder.SetView(new BinaryEnvelopeView(Context, flowsheet));
                builder.Create().Show();
            };

        }
    }
}
