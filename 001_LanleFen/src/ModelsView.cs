/*
 * Lets the user manage the flowsheet's property packages and choose its flash algorithm.
 * Initialize lists the existing packages as editable rows through AddPropPackItem. It fills a
 * spinner from proppacks_array plus a trailing hint entry, and creates and registers a new package
 * whenever a real, unlocked entry is picked. A second spinner maps FlowsheetOptions.FlashAlgorithm
 * to a position and writes the chosen position back. A locked choice, checked against
 * MainActivity's feature flags, resets its spinner and shows a toast instead of taking effect.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.Graphics.Drawables;
using Android.App;
using Android.Content;
using Android.Content.Res;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using Android.Text;
using Android.Util;
using PortableDTL.DTL.UnitOperations;
using PortableSharedClasses.Enums.GraphicObjects;
using Android.Systems;
using LanleFen.Code;
using PortableDTL.DTL.SimulationObjects.PropertyPackages;
using PortableDTL.DTL.SimulationObjects.Streams;
using PortableDTL.Thermodynamics;
using PortableInterfaces;
using Java.Security.Cert;

namespace LanleFen
{
    public class ModelsView : LinearLayout
    {

        /// <summary>
        /// Stays false until the first ItemSelected event, so that first event, which Android
        /// raises when it lays out the spinner, never creates a package.
        /// </summary>
        bool loaded = false;

        public PortableInterfaces.IFlowsheet flowsheet;

        public ModelsView(Context context) : base(context)
        {
            Initialize();
        }

        public ModelsView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
            Initialize();
        }

        public ModelsView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
        {
            Initialize();
        }

        public ModelsView(Context context, PortableInterfaces.IFlowsheet fs) : base(context)
        {
            flowsheet = fs;
            Initialize();
        }

        void Initialize()
        {
            // Only the constructor taking a flowsheet populates the view; the other constructors
            // return here with no content.
            if (flowsheet == null) return;
            this.FocusableInTouchMode = true;
            this.AddView(Android.Views.View.Inflate(this.Context, Resource.Layout.modelsview, null));

            // add event handlers for property package and flash algorithm spinners

            var ppspinner = FindViewById<Spinner>(Resource.Id.propertypackagesspinner1);

            // Display names of the selectable property packages; the chosen name is passed
            // unchanged to GetPropPackInstance.
            var items = Resources.GetStringArray(Resource.Array.proppacks_array).ToList();

            var mw = (MainActivity)this.Context;

            // Rows for existing packages are added before the spinner is wired, so the list starts
            // in step with flowsheet.PropertyPackages.
            foreach (PropertyPackage pp in flowsheet.PropertyPackages.Values)
            {
                AddPropPackItem(pp);
            }

            var adapter1 = new Code.ArrayAdapterWithHint(Context, Android.Resource.Layout.SimpleSpinnerDropDownItem, 0, items);
            adapter1.SetDropDownViewResource(Android.Resource.Layout.SimpleSpinnerDropDownItem);
            // Every reset below repeats SetSelection(adapter1.Count), and the handler ignores the
            // hint text, so landing on that position adds nothing.
            adapter1.Add("select an item...");

            ppspinner.Adapter = adapter1;
            ppspinner.SetSelection(adapter1.Count);

            ppspinner.ItemSelected += (sender, e) =>
            {

                var s = ppspinner.SelectedItem.ToString();

                // A package is created only when loaded is true and a real entry is chosen. loaded
                // is set after this block, so only the very first event is skipped.
                if (loaded && s != "select an item...")
                {
                    // Names containing (PR), SRK, GERG or SAFT need pppack_eos, and names
                    // containing UNIQUAC, UNIFAC or NRTL need pppack_ac. The non-short-circuit &
                    // evaluates the feature lookup even when the name does not match.
                    if ((s.Contains("(PR)") || s.Contains("SRK") || s.Contains("GERG") || s.Contains("SAFT")) & !mw.features["pppack_eos"])
                    {
                        // Resetting before the return keeps the locked entry from staying shown.
                        ppspinner.SetSelection(adapter1.Count);
                        if (mw._products == null)
                        {
                            Toast.MakeText(this.Context, "This item is currently locked and DWSIM was unable to connect to the Play Store, please try again later.", ToastLength.Long).Show();
                        }
                        else
                        {
                            Toast.MakeText(this.Context, "This item is available only through an in-app purchase. Touch on the orange lock button on the upper right corner for more details.", ToastLength.Long).Show();
                        }
                        return;
                    }
                    else if ((s.Contains("UNIQUAC") || s.Contains("UNIFAC") || s.Contains("NRTL")) & !mw.features["pppack_ac"])
                    {
                        ppspinner.SetSelection(adapter1.Count);
                        if (mw._products == null)
                        {
                            Toast.MakeText(this.Context, "This item is currently locked and DWSIM was unable to connect to the Play Store, please try again later.", ToastLength.Long).Show();
                        }
                        else
                        {
                            Toast.MakeText(this.Context, "This item is available only through an in-app purchase. Touch on the orange lock button on the upper right corner for more details.", ToastLength.Long).Show();
                        }
                        return;
                    }
                    // The fresh GUID is the key later used to remove this package from
                    // flowsheet.PropertyPackages when its row is deleted.
                    var ppack = new PortableDTL.Thermodynamics.Calculator().GetPropPackInstance(s, false);
                    ppack.UniqueID = Guid.NewGuid().ToString();
                    // The three CoolProp-based package types get a new CoolPropObject before use;
                    // other packages are used as returned.
                    if (ppack is PortableDTL.DTL.SimulationObjects.PropertyPackages.CoolPropPropertyPackage)
                    {
                        ((CoolPropPropertyPackage)ppack).CoolProp = new CoolPropInterface_Xamarin.CoolPropObject();
                    }
                    else if (ppack is PortableDTL.DTL.SimulationObjects.PropertyPackages.CoolPropIncompressiblePurePropertyPackage)
                    {
                        ((CoolPropIncompressiblePurePropertyPackage)ppack).CoolProp = new CoolPropInterface_Xamarin.CoolPropObject();
                    }
                    else if (ppack is PortableDTL.DTL.SimulationObjects.PropertyPackages.CoolPropIncompressibleMixturePropertyPackage)
                    {
                        ((CoolPropIncompressibleMixturePropertyPackage)ppack).CoolProp = new CoolPropInterface_Xamarin.CoolPropObject();
                    }
                    // The package is linked to the flowsheet, registered and given its own row.
                    // The spinner then returns to the hint, so the same name can be picked again
                    // to create another instance.
                    ppack.Flowsheet = flowsheet;
                    flowsheet.AddPropertyPackage(ppack);
                    AddPropPackItem(ppack);
                    ppspinner.SetSelection(adapter1.Count);
                }
                loaded = true;

            };

            var flashspinner = FindViewById<Spinner>(Resource.Id.flashalgospinner1);

            ArrayAdapter adapter2 = ArrayAdapter.CreateFromResource(this.Context, Resource.Array.flashalgo_array, Android.Resource.Layout.SimpleSpinnerDropDownItem);
            adapter2.SetDropDownViewResource(Android.Resource.Layout.SimpleSpinnerDropDownItem);
            flashspinner.Adapter = adapter2;
            var index = 0;
            // Stored values 0 to 4 map to the matching position, 6 shares position 1 with 1, and
            // any other value leaves index at 0.
            switch (flowsheet.FlowsheetOptions.FlashAlgorithm)
            {
                case 0:
                    index = 0;
                    break;
                case 1:
                case 6:
                    index = 1;
                    break;
                case 2:
                    index = 2;
                    break;
                case 3:
                    index = 3;
                    break;
                case 4:
                    index = 4;
                    break;
            }

            flashspinner.SetSelection(index);

            flashspinner.ItemSelected += (sender, e) =>
            {
                // Any entry whose text contains Solid needs solidspack. When the feature is
                // missing, the spinner goes back to position 0 and this call leaves FlashAlgorithm
                // unchanged.
                if (flashspinner.SelectedItem.ToString().Contains("Solid"))
                {
                    if (!mw.features["solidspack"])
                    {
                        flashspinner.SetSelection(0);
                        if (mw._products == null)
                        {
                            Toast.MakeText(this.Context, "This item is currently locked and DWSIM was unable to connect to the Play Store, please try again later.", ToastLength.Long).Show();
                        }
                        else
                        {
                            Toast.MakeText(this.Context, "This item is available only through an in-app purchase. Touch on the orange lock button on the upper right corner for more details.", ToastLength.Long).Show();
                        }
                        return;
                    }
                }
                // diagramsloadmsg2 is visible only at position 1. Each position writes its own
                // number, so a stored 6 shown at position 1 becomes 1 whenever this runs for that
                // position.
                var extview = FindViewById<TextView>(Resource.Id.diagramsloadmsg2);
                switch (e.Position)
                {
                    case 0:
                        extview.Visibility = ViewStates.Gone;
                        flowsheet.FlowsheetOptions.FlashAlgorithm = 0;
                        break;
                    case 1:
                        extview.Visibility = ViewStates.Visible;
                        flowsheet.FlowsheetOptions.FlashAlgorithm = 1;
                        break;
                    case 2:
                        extview.Visibility = ViewStates.Gone;
                        flowsheet.FlowsheetOptions.FlashAlgorithm = 2;
                        break;
                    case 3:
                        extview.Visibility = ViewStates.Gone;
                        flowsheet.FlowsheetOptions.FlashAlgorithm = 3;
                        break;
                    case 4:
                        extview.Visibility = ViewStates.Gone;
                        flowsheet.FlowsheetOptions.FlashAlgorithm = 4;
                        break;
                }
            };

        }

        /// <summary>
        /// Adds one row for pp, with an editable tag and two buttons for settings and delete,
        /// through the shared row helper.
        /// </summary>
        void AddPropPackItem(PropertyPackage pp)
        {
            var pplist = FindViewById<LinearLayout>(Resource.Id.propertypackageslist);

            LinearLayout ll = null;

            // The delete callback captures ll, which is assigned from the helper's return value.
            // That callback runs only on a later tap, so by then ll holds the row to remove.
            ll = Code.Shared.CreateAndAddEditStringAndTwoButtonsRow(this, pplist.Id, pp.Tag, Resource.Drawable.ic_settings_black_24dp, Resource.Drawable.baseline_delete_forever_black_24dp,
                    new Action<object, TextChangedEventArgs, EditText>((arg1, arg2, arg3) =>
                    {
                        // Each text change writes the edit text straight into pp.Tag.
                        pp.Tag = arg3.Text;
                    }),
                    new Action<object, ImageButton>((arg1, arg2) =>
                    {
                        // edit pp

                        var builder = new AndroidX.AppCompat.App.AlertDialog.Builder(Context);

                        // The settings view receives both the flowsheet and this package and is
                        // shown in its own dialog.
                        var pppropsview = new PropertyPackageSettingsView(Context, flowsheet, pp);

                        builder.SetView(pppropsview);

                        builder.Create().Show();
                    }),
                    new Action<object, ImageButton>((arg1, arg2) =>
                    {
                        // delete function

                        var builder = new AndroidX.AppCompat.App.AlertDialog.Builder(Context);
                        builder.SetMessage("Confirm removal?");
                        builder.SetTitle("Remove Property Package");
                        builder.SetNegativeButton("No", (sender, e) => { });
                        // Only on Yes is the row removed from pplist and the package removed from
                        // the flowsheet by its UniqueID.
                        builder.SetPositiveButton("Yes", (sender, e) =>
                        {
                            pplist.RemoveView(ll);
                            flowsheet.PropertyPackages.Remove(pp.UniqueID);
                        });

                        builder.Create().Show();
                    }));


        }

    }
}
