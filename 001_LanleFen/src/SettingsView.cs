/*
 * Builds a settings panel that copies the current flowsheet options into widgets and writes each
 * change straight back from that widget's event handler. Only the constructor that takes an
 * IFlowsheet fills the panel; the other constructors leave the field null, so Initialize returns
 * at once and the view stays empty. Some handlers also push grid, snap and property-list changes
 * onto the GraphicsSurface, so the drawing updates without waiting for a save. A user-defined unit
 * set is stored as JSON under the key "UU" in the "prefs.txt" shared preferences and read back
 * when the User entry is picked. The Context is cast to MainActivity, so the view has to be hosted
 * by that activity.
 */
using System;
using Android.App;
using Android.Content;
using Android.Views;
using Android.Widget;
using Org.W3c.Dom;
using LanleFen.Code;
using PortableInterfaces;
using Newtonsoft.Json;
using System.Collections.Generic;
using System.Linq;
using SkiaSharp;
using PortableFlowsheetDrawing;
using PortableSharedClasses.SystemsOfUnits;
using System.Reflection;
using System.Diagnostics;
using Debug = System.Diagnostics.Debug;
using PortableSharedClasses;

namespace LanleFen
{
    public class SettingsView : LinearLayout
    {

        /// <summary>
        /// Must be set before Initialize runs; every handler below reads and writes this object's
        /// FlowsheetOptions.
        /// </summary>
        public IFlowsheet flowsheet;

        public SettingsView(Context context)
            : base(context)
        {
            Initialize();
        }

        public SettingsView(Context context, Android.Util.IAttributeSet attrs)
            : base(context, attrs)
        {
            Initialize();
        }

        public SettingsView(Context context, Android.Util.IAttributeSet attrs, int defStyle)
            : base(context, attrs, defStyle)
        {
            Initialize();
        }

        public SettingsView(Context context, IFlowsheet fs) : base(context)
        {
            flowsheet = fs;
            Initialize();
        }

        private void Initialize()
        {
            // The three standard constructors never assign flowsheet, so they return here with no
            // inflated content.
            if (flowsheet == null) return;
            this.FocusableInTouchMode = true;
            this.AddView(View.Inflate(this.Context, Resource.Layout.settings_content, null));

            Spinner unitsystemspinner = FindViewById<Spinner>(Resource.Id.unitsystemspinner);
            List<string> larray = this.Resources.GetStringArray(Resource.Array.unitsystems).ToList();

            var act = (MainActivity)this.Context;
            // An unnamed unit system is renamed "User", so it is then handled like a user-defined
            // set.
            if (flowsheet.FlowsheetOptions.SelectedUnitSystem.Name == "") flowsheet.FlowsheetOptions.SelectedUnitSystem.Name = "User";
            // With the "userunits" feature off, the User entry is taken out of the list and a User
            // selection falls back to SI, so index 3 never exists and the "User" case below cannot
            // match.
            if (!act.features["userunits"])
            {
                larray.Remove("User");
                if (flowsheet.FlowsheetOptions.SelectedUnitSystem.Name == "User") flowsheet.FlowsheetOptions.SelectedUnitSystem = new SI();
            }

            ArrayAdapter adapterUnitSystems = new ArrayAdapter(this.Context, Android.Resource.Layout.SimpleSpinnerDropDownItem, larray);
            adapterUnitSystems.SetDropDownViewResource(Android.Resource.Layout.SimpleSpinnerDropDownItem);
            unitsystemspinner.Adapter = adapterUnitSystems;

            // The same preferences object serves the Update button, which saves user units, and
            // spinner position 3, which loads them.
            var prefs = this.Context.GetSharedPreferences("prefs.txt", FileCreationMode.Private);

            var btnEdit = FindViewById<ImageButton>(Resource.Id.btnEdit);

            var chkGrid = FindViewById<CheckBox>(Resource.Id.chkGrid);
            chkGrid.Checked = flowsheet.FlowsheetOptions.FlowsheetDisplayGrid;
            chkGrid.CheckedChange += (sender, e) =>
            {
                flowsheet.FlowsheetOptions.FlowsheetDisplayGrid = chkGrid.Checked;
                ((GraphicsSurface)flowsheet.GetSurface()).ShowGrid = chkGrid.Checked;
            };
            var chkSnap = FindViewById<CheckBox>(Resource.Id.chkSnap);
            chkSnap.Checked = flowsheet.FlowsheetOptions.FlowsheetSnapToGrid;
            chkSnap.CheckedChange += (sender, e) =>
            {
                flowsheet.FlowsheetOptions.FlowsheetSnapToGrid = chkSnap.Checked;
                ((GraphicsSurface)flowsheet.GetSurface()).SnapToGrid = chkSnap.Checked;
            };

            // Starts hidden; only choosing spinner position 3 (User) makes the edit button
            // visible.
            btnEdit.Visibility = ViewStates.Gone;
            btnEdit.Click += (sender, e) => {
                var dialog = new AndroidX.AppCompat.App.AlertDialog.Builder(this.Context);
                var myview = new UnitSetEditorView(this.Context);
                dialog.SetView(myview);
                dialog.SetNegativeButton("Cancel", (s0,e0) => { });
                // Update applies the edited set, saves it as JSON under "UU" for later loads, then
                // refreshes the interface through the activity's flowsheet.
                dialog.SetPositiveButton("Update", (s0,e0) => {
                    var editor = prefs.Edit();
                    flowsheet.FlowsheetOptions.SelectedUnitSystem = myview.userunits;
                    editor.PutString("UU", JsonConvert.SerializeObject(myview.userunits));
                    editor.Apply();
                    ((MainActivity)this.Context).flowsheet.UpdateInterface();
                });
                dialog.Create().Show();
            };

            // Maps the stored unit system name to a spinner index, which relies on the unitsystems
            // array listing SI, CGS, ENG and User in that order. A name that matches no case
            // leaves the selection unchanged.
            switch (flowsheet.FlowsheetOptions.SelectedUnitSystem.Name)
            {
                case "SI":
                    unitsystemspinner.SetSelection(0);
                    break;
                case "CGS":
                    unitsystemspinner.SetSelection(1);
                    break;
                case "ENG":
                    unitsystemspinner.SetSelection(2);
                    break;
                case "User":
                    unitsystemspinner.SetSelection(3);
                    break;
            }
            // Each selection replaces the unit system with a new instance. For position 3,
            // prefs.GetString falls back to "{}" when nothing has been saved, so a User object
            // built with its default values is used.
            unitsystemspinner.ItemSelected += (sender, e) =>
            {
                switch (unitsystemspinner.SelectedItemPosition)
                {
                    case 0:
                        flowsheet.FlowsheetOptions.SelectedUnitSystem = new SI();
                        btnEdit.Visibility = ViewStates.Gone;
                        break;
                    case 1:
                        flowsheet.FlowsheetOptions.SelectedUnitSystem = new CGS();
                        btnEdit.Visibility = ViewStates.Gone;
                        break;
                    case 2:
                        flowsheet.FlowsheetOptions.SelectedUnitSystem = new English();
                        btnEdit.Visibility = ViewStates.Gone;
                        break;
                    case 3:
                        flowsheet.FlowsheetOptions.SelectedUnitSystem = JsonConvert.DeserializeObject<User>(prefs.GetString("UU", "{}"));
                        btnEdit.Visibility = ViewStates.Visible;
                        break;
                }
            };

            Spinner spinnerNF = FindViewById<Spinner>(Resource.Id.spinner_nformat);
            var adapterNF = ArrayAdapter.CreateFromResource(Context, Resource.Array.number_format_val, Android.Resource.Layout.SimpleSpinnerItem);
            adapterNF.SetDropDownViewResource(Android.Resource.Layout.SimpleSpinnerDropDownItem);
            spinnerNF.Adapter = adapterNF;
            // The spinner starts on the index of the stored format string in the number_format_val
            // array.
            spinnerNF.SetSelection(adapterNF.GetPosition(flowsheet.FlowsheetOptions.NumberFormat));
            // The first ItemSelected callback comes from the spinner showing its initial
            // selection, not from the user. This flag skips it, so only later choices write
            // NumberFormat.
            var loaded1 = false;
            spinnerNF.ItemSelected += (sender, e) =>
            {
                if (loaded1) flowsheet.FlowsheetOptions.NumberFormat = spinnerNF.SelectedItem.ToString();
                loaded1 = true;
            };

            Spinner spinnerNF2 = FindViewById<Spinner>(Resource.Id.spinner_nformat_frac);
            var adapterNF2 = ArrayAdapter.CreateFromResource(Context, Resource.Array.number_format_val, Android.Resource.Layout.SimpleSpinnerItem);
            adapterNF2.SetDropDownViewResource(Android.Resource.Layout.SimpleSpinnerDropDownItem);
            spinnerNF2.Adapter = adapterNF2;
            spinnerNF2.SetSelection(adapterNF2.GetPosition(flowsheet.FlowsheetOptions.FractionNumberFormat));
            // Same first-callback skip as loaded1, here for FractionNumberFormat.
            var loaded2 = false;
            spinnerNF2.ItemSelected += (sender, e) =>
            {
                if (loaded2) flowsheet.FlowsheetOptions.FractionNumberFormat = spinnerNF2.SelectedItem.ToString();
                loaded2 = true;
            };

            var txtFileName = FindViewById<EditText>(Resource.Id.txtName);
            txtFileName.Text = flowsheet.FlowsheetOptions.SimulationName;
            // Fires on every edit, so SimulationName follows each keystroke rather than being set
            // once when editing ends.
            txtFileName.TextChanged += (sender, e) =>
            {
                flowsheet.FlowsheetOptions.SimulationName = txtFileName.Text;
            };

            var chk = FindViewById<CheckBox>(Resource.Id.chk_show_props_list);
            chk.Checked = flowsheet.FlowsheetOptions.DisplayCornerPropertyList;
            chk.CheckedChange += (sender, e) =>
            {
                flowsheet.FlowsheetOptions.DisplayCornerPropertyList = chk.Checked;
                ((GraphicsSurface)flowsheet.GetSurface()).DrawPropertyList = chk.Checked;
            };

            var btn = FindViewById<Button>(Resource.Id.btn_select_props);
            btn.Click += (sender, e) => {
                var dialog = new AndroidX.AppCompat.App.AlertDialog.Builder(this.Context);
                // The selector needs the concrete Flowsheet type, so the interface reference is
                // cast here.
                var myview = new VisiblePropertiesSelectorView(this.Context, (Flowsheet)flowsheet);
                dialog.SetView(myview);
                dialog.SetPositiveButton("Close", (s0,e0) => { });
                dialog.Create().Show();
            };

            SKColors color = new SKColors();
            // Reflection turns the public fields of SKColors into a list of color names. The
            // option stores the name itself, and IndexOf finds its position for the initial
            // selection.
            var fontcolors = color.GetType().GetFields().Select(x => x.Name).ToList();
            // The option stores the selected index: 0 = No, 1 = Yes, 2 = Smart.
            Code.Shared.CreateAndAddSpinnerRow(this, Resource.Id.textsettingsview, "Auto-Connect Added Objects", new string[] { "No", "Yes", "Smart" }, flowsheet.FlowsheetOptions.AddObjectsWithStreams, (sender, e, spinner) => {
                flowsheet.FlowsheetOptions.AddObjectsWithStreams = spinner.SelectedItemPosition;
            });
            Code.Shared.CreateAndAddSpinnerRow(this, Resource.Id.textsettingsview2, "Font Color", fontcolors, fontcolors.IndexOf(flowsheet.FlowsheetOptions.DisplayCornerPropertyListFontColor), (sender, e, spinner) => {
                flowsheet.FlowsheetOptions.DisplayCornerPropertyListFontColor = fontcolors[spinner.SelectedItemPosition];
            });
            // One list of values from 2 to 12 serves both font size and line padding. A stored
            // size of 8 becomes "8" and is found at index 6; choosing index 6 parses back to 8.
            List<string> sizes = new List<string>() { "2", "3", "4", "5", "6", "7", "8", "9", "10", "11", "12" };
            Code.Shared.CreateAndAddSpinnerRow(this, Resource.Id.textsettingsview2, "Font Size", sizes, sizes.IndexOf(flowsheet.FlowsheetOptions.DisplayCornerPropertyListFontSize.ToString()), (sender, e, spinner) => {
                flowsheet.FlowsheetOptions.DisplayCornerPropertyListFontSize = int.Parse(sizes[spinner.SelectedItemPosition]);
            });
            // Padding is matched and parsed the same way as font size, through its string form in
            // sizes.
            Code.Shared.CreateAndAddSpinnerRow(this, Resource.Id.textsettingsview2, "Line Padding", sizes, sizes.IndexOf(flowsheet.FlowsheetOptions.DisplayCornerPropertyListPadding.ToString()), (sender, e, spinner) => {
                flowsheet.FlowsheetOptions.DisplayCornerPropertyListPadding = int.Parse(sizes[spinner.SelectedItemPosition]);
            });


        }
    }
}
