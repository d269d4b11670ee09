/*
 * Builds an editing panel for the table graphic that is currently selected on the main activity's
 * drawing surface, and writes every user change straight back into that object. One spinner sets
 * the font size and a text box sets the header. A second spinner lists every simulation object by
 * its tag, plus a trailing "Calculator Expression" entry. Choosing an entry rebuilds a list of
 * checkbox rows from that object's properties, or from the mobile spreadsheet's expressions. Each
 * checkbox toggles one entry in the table's VisibleProperties map.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using Android.Content;
using Android.Util;
using Android.Views;
using Android.Widget;
using PortableInterfaces;
using PortableInterfaces.Enums;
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
using Newtonsoft.Json;
using YAMP;
using YAMP.Exceptions;
using Android.Text;

namespace LanleFen
{
    public class EditTableObjView : LinearLayout
    {

        /// <summary>
        /// Stays null when the view is built from layout XML; Initialize then exits early and the
        /// panel remains empty.
        /// </summary>
        public IFlowsheet flowsheet;
        /// <summary>
        /// Not passed in; Initialize reads it from the surface's current selection, so a table must
        /// be selected before this view is built.
        /// </summary>
        public TableGraphic tobj;

        public EditTableObjView(Context context) : base(context)
        {
            Initialize();
        }

        public EditTableObjView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
            Initialize();
        }

        public EditTableObjView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
        {
            Initialize();
        }

        public EditTableObjView(Context context, IFlowsheet fs) : base(context)
        {
            flowsheet = fs;
            Initialize();
        }

        /// <summary>
        /// Runs from every constructor; only the IFlowsheet constructor sets flowsheet before
        /// calling it, so only that path inflates and wires the layout.
        /// </summary>
        void Initialize()
        {
            if (flowsheet == null) return;

            FocusableInTouchMode = true;

            AddView(Inflate(Context, Resource.Layout.settings_spreadsheet, null));

            // The cast assumes the hosting context is MainActivity and the selected object is a
            // TableGraphic.
            tobj = (TableGraphic)((MainActivity)Context).surface.SelectedObject;

            var spinner = FindViewById<Spinner>(Resource.Id.comboBox1);
            List<String> fontsizes = Resources.GetStringArray(Resource.Array.student_spinner_items).ToList();
            var fontSizeAdapter = new ArrayAdapter(Context, Android.Resource.Layout.SimpleSpinnerItem, 0, fontsizes);
            fontSizeAdapter.SetDropDownViewResource(Android.Resource.Layout.SimpleSpinnerItem);
            spinner.Adapter = fontSizeAdapter;
            // FontSize is truncated to an int before the lookup, so a size of 12.0 matches the
            // string "12" in the resource array.
            spinner.SetSelection(fontsizes.IndexOf(((int)tobj.FontSize).ToString()));
            spinner.ItemSelected += new EventHandler<AdapterView.ItemSelectedEventArgs>((sender2, e2) =>
            {
                tobj.FontSize = Double.Parse(fontsizes[e2.Position]);
            });

            var txt = FindViewById<EditText>(Resource.Id.textBox1);

            txt.Text = tobj.HeaderText;

            // Empty text is ignored, so clearing the box keeps the previous header until new text
            // is typed.
            txt.TextChanged += (object sender1, Android.Text.TextChangedEventArgs e1) =>
            {
                if (txt.Text != "")
                {
                    tobj.HeaderText = txt.Text;
                }
            };

            var spinner2 = FindViewById<Spinner>(Resource.Id.comboBox2);
            // Entries are graphic tags; the selection handler turns a tag back into an object with
            // GetFlowsheetSimulationObject.
            var objlist = flowsheet.SimulationObjects.Values.Select(x2 => x2.GraphicObject.Tag).ToList();
            // The sentinel goes last, so positions 0 to Count-2 map to simulation objects and the
            // last position maps to the expressions.
            objlist.Add("Calculator Expression");

            var objectAdapter = new ArrayAdapter(Context, Android.Resource.Layout.SimpleSpinnerItem, 0, objlist);
            spinner2.Adapter = objectAdapter;

            LinearLayout container = FindViewById<LinearLayout>(Resource.Id.rll);

            spinner2.ItemSelected += (sender, e) =>
            {
                var selitem = objlist[e.Position];

                if (selitem != "Calculator Expression")
                {
                    var fobj = flowsheet.GetFlowsheetSimulationObject(selitem);
                    var props = fobj.GetProperties(PropertyType.ALL);
                    // Clears the rows of the previously chosen object so the checkboxes never pile
                    // up across selections.
                    container.RemoveAllViews();
                    foreach (string prop in props)
                    {
                        var chk = false;
                        // VisibleProperties is keyed by the object's Name, not by the tag shown in
                        // the spinner, and maps it to a list of property names.
                        if (tobj.VisibleProperties.ContainsKey(fobj.Name))
                        {
                            if (tobj.VisibleProperties[fobj.Name].Contains(prop)) chk = true;
                        }
                        // The callback flips membership instead of reading the checkbox state. For
                        // example, if "T" is already listed, unticking removes it, and ticking
                        // again adds it back. This stays in step only while each change fires the
                        // callback once.
                        Shared.CreateAndAddCheckBoxRow(this, Resource.Id.rll, flowsheet.GetTranslatedString(prop), chk, (arg1, arg2, arg3) =>
                        {
                            // The list for an object is created lazily on its first toggle, so
                            // objects that were never touched have no key at all.
                            if (!tobj.VisibleProperties.ContainsKey(fobj.Name)) tobj.VisibleProperties.Add(fobj.Name, new List<string>());
                            if (!tobj.VisibleProperties[fobj.Name].Contains(prop))
                            {
                                tobj.VisibleProperties[fobj.Name].Add(prop);
                            }
                            else
                            {
                                tobj.VisibleProperties[fobj.Name].Remove(prop);
                            }

                        });
                    }
                }
                else
                {
                    container.RemoveAllViews();
                    // The cast to the concrete Flowsheet is needed because MobileSpreadsheet is
                    // not on IFlowsheet.
                    foreach (var expr in ((Flowsheet)flowsheet).MobileSpreadsheet.SimpleExpressions.Values)
                    {
                        var chk = false;
                        if (tobj.VisibleProperties.ContainsKey("Calculator Expression"))
                        {
                            // Expressions are stored by ID, not by their display Name, so renaming
                            // an expression keeps its checked state.
                            if (tobj.VisibleProperties["Calculator Expression"].Contains(expr.ID)) chk = true;
                        }
                        Shared.CreateAndAddCheckBoxRow(this, Resource.Id.rll, expr.Name, chk, (arg1, arg2, arg3) =>
                        {
                            if (!tobj.VisibleProperties.ContainsKey("Calculator Expression")) tobj.VisibleProperties.Add("Calculator Expression", new List<string>());
                            if (!tobj.VisibleProperties["Calculator Expression"].Contains(expr.ID))
                            {
                                tobj.VisibleProperties["Calculator Expression"].Add(expr.ID);
                            }
                            else
                            {
                                tobj.VisibleProperties["Calculator Expression"].Remove(expr.ID);
                            }

                        });
                    }
                }

            };


        }

    }
}
