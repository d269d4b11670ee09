/*
 * Offers a compound picker built from the flowsheet's selected compounds. It has two actions: a
 * dialog with the compound's properties, and an export of the compound to a JSON document. Both
 * actions check the spinner first. Both then look the compound up by the chosen name and cast it
 * to ConstantProperties. The export starts the system document-creation picker and parks the
 * compound on MainActivity, so the data is held there while the picker runs.
 */
using System;
using OxyPlot.Xamarin.Android;
using System.Linq;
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
    public class PureCompPropsView : LinearLayout
    {

        public IFlowsheet flowsheet;

        public PureCompPropsView(Context context) : base(context)
        {
            Initialize();
        }
        public PureCompPropsView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
            Initialize();
        }
        public PureCompPropsView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
        {
            Initialize();
        }
        public PureCompPropsView(Context context, IFlowsheet fs) : base(context)
        {
            flowsheet = fs;
            Initialize();
        }

        void Initialize()
        {
            // Only the constructor that takes a flowsheet gets past this check; views inflated
            // from XML stay empty.
            if (flowsheet == null) return;

            FocusableInTouchMode = true;

            AddView(Inflate(Context, Resource.Layout.settings_purecompoundprops, null));

            Context.GetSharedPreferences("prefs.txt", FileCreationMode.Private);

            var complist = flowsheet.SelectedCompounds.Values.Select(x => x.Name).ToList();
            // A blank first entry means position 0 stands for "nothing selected", which both
            // handlers reject.
            complist.Insert(0, "");

            // The spinner's own callback is empty; both actions read SelectedItemPosition when
            // they run instead.
            var spinner1 = Shared.CreateAndAddSpinnerRow(this, Resource.Id.llmain, "Compound", complist, 0, (arg1, arg2, arg3) => { });

            // The click handler is attached further down through btnview.Click instead of through
            // this empty callback.
            var btnview = Shared.CreateAndAddButtonRow(this, Resource.Id.llmain, "View Properties", (arg1,arg2,arg3) => { });

            var btnexp = Shared.CreateAndAddButtonRow(this, Resource.Id.llmain, "Export Selected Compound to JSON File", (arg1, arg2, arg3) => {
                // Position 0 is the blank placeholder, so only positions 1 and up map to a
                // compound name.
                if (spinner1.SelectedItemPosition == 0 || spinner1.SelectedItemPosition == complist.Count)
                {
                    Android.Widget.Toast.MakeText(this.Context, "Please select a compound first.", Android.Widget.ToastLength.Short).Show();
                    return;
                }
                // complist holds names taken from SelectedCompounds, so the chosen name is used
                // directly as the dictionary key.
                var cprops = (PortableSharedClasses.BaseClasses.ConstantProperties)flowsheet.SelectedCompounds[complist[spinner1.SelectedItemPosition]];
                var intent = new Android.Content.Intent();
                intent.SetAction(Android.Content.Intent.ActionCreateDocument);
                intent.AddCategory(Android.Content.Intent.CategoryOpenable);
                intent.SetType("application/json");
                intent.PutExtra(Android.Content.Intent.ExtraTitle, cprops.Name + ".json");
                ((MainActivity)Context).Data = cprops;
                // ResolveActivity returns null when no installed app handles
                // ACTION_CREATE_DOCUMENT, which leads to the long toast instead of a crash.
                if (intent.ResolveActivity(Context.PackageManager) != null)
                {
                    ((MainActivity)Context).StartActivityForResult(intent, 71);
                }
                else
                {
                    Android.Widget.Toast.MakeText(this.Context, "Error: could not find an app to explore files on this device. Please install a file manager and try again.", Android.Widget.ToastLength.Long).Show();
                }

            });

            btnview.Click += (object sender, EventArgs e) =>
            {
                if (spinner1.SelectedItemPosition == 0 || spinner1.SelectedItemPosition == complist.Count)
                {
                    Android.Widget.Toast.MakeText(this.Context, "Please select a compound first.", Android.Widget.ToastLength.Short).Show();
                    return;
                }
                var cprops = (PortableSharedClasses.BaseClasses.ConstantProperties)flowsheet.SelectedCompounds[complist[spinner1.SelectedItemPosition]];
                var builder = new Android.App.AlertDialog.Builder(this.Context);
                // The detail view is built fresh for each click with the same flowsheet and the
                // chosen compound.
                var dialogView = new PureCompPropsView2(this.Context, flowsheet, cprops);
                builder.SetView(dialogView);
                builder.Create().Show();
            };

        }
    }
}
