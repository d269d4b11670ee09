/*
 * Edits an Adjust unit operation: the flowsheet object and property it manipulates, the object and
 * property it controls, and its target value. Four spinners and a text box are added as rows under
 * one vertical container. Their handlers write straight into the Adjust and into the attached
 * objects' flags, so each choice takes effect as soon as it is made. Picking an object rebuilds
 * its property spinner and reselects the property already stored, and the SetSelection calls at
 * setup replay that chain to show the saved state. Values are displayed in the flowsheet's
 * selected unit system and number format, and stored in SI.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.Content.Res;
using Android.Graphics;
using Android.Graphics.Drawables;
using Android.OS;
using Android.Runtime;
using Android.Text;
using Android.Views;
using Android.Widget;
using LanleFen.Code;
using Microsoft.AppCenter.Crashes;
using PortableSharedClasses.SystemsOfUnits;
using SkiaSharp;
using static LanleFen.Code.Shared;
using View = Android.Views.View;

namespace LanleFen
{
    public class AdjustEditorView : LinearLayout
    {

        /// <summary>
        /// The unit operation being edited, which every handler below reads and writes directly.
        /// </summary>
        public PortableDTL.DTL.SimulationObjects.UnitOperations.Adjust adjust;

        public AdjustEditorView(Context context) :
            base(context)
        {
            Initialize();
        }

        public AdjustEditorView(Context context, Android.Util.IAttributeSet attrs) :
            base(context, attrs)
        {
            Initialize();
        }

        public AdjustEditorView(Context context, Android.Util.IAttributeSet attrs, int defStyle) :
            base(context, attrs, defStyle)
        {
            Initialize();
        }

        public AdjustEditorView(Context context, PortableDTL.DTL.SimulationObjects.UnitOperations.Adjust obj) :
            base(context)
        {
            adjust = obj;
            Initialize();
        }

        /// <summary>
        /// Reads adjust from the first lines on, so adjust must already be set. Only the
        /// constructor taking an Adjust sets it; the others build nothing.
        /// </summary>
        void Initialize()
        {
            if (adjust == null) return;

            FocusableInTouchMode = true;

            LayoutParameters = new LinearLayout.LayoutParams(Android.Widget.LinearLayout.LayoutParams.MatchParent, Android.Widget.LinearLayout.LayoutParams.WrapContent, 1);

            var su = adjust.GetFlowsheet().FlowsheetOptions.SelectedUnitSystem;
            var nf = adjust.GetFlowsheet().FlowsheetOptions.NumberFormat;

            var tblmain = new LinearLayout(Context);
            tblmain.Orientation = Android.Widget.Orientation.Vertical;
            // Fixed id so the Shared row helpers can locate this container and append their rows
            // into it.
            tblmain.Id = 1000;
            tblmain.LayoutParameters = new LinearLayout.LayoutParams(Android.Widget.LinearLayout.LayoutParams.MatchParent, Android.Widget.LinearLayout.LayoutParams.WrapContent, 1);
            AddView(tblmain);

            // Object spinners list graphic tags with a blank first entry, so position 0 means
            // nothing chosen and handlers act only from position 1 up. For example, with objects A
            // and B the list is "", A, B, and position 2 selects B.
            var objlist = adjust.GetFlowsheet().SimulationObjects.Values.Select(x2 => x2.GraphicObject.Tag).ToList();
            objlist.Insert(0, "");

            var proplist = new List<string>();

            Shared.CreateAndAddLabelBoxRow(this, tblmain.Id, "MANIPULATED OBJECT");

            Spinner spin = Shared.CreateAndAddSpinnerRow(this, tblmain.Id, "Manipulated Object", objlist, 0, (sender, e, spinner) => { });

            // Starts empty; a new adapter replaces it once an object is picked.
            Spinner spin2 = Shared.CreateAndAddSpinnerRow(this, tblmain.Id, "Manipulated Property", proplist, 0, (sender, e, spinner) => { });

            spin.ItemSelected += (sender, e) => {

                if (e.Position > 0 & e.Position < objlist.Count)
                {

                    // Before switching, the previously manipulated object, if it is still in the
                    // flowsheet, has its adjust link cleared so it is no longer marked as
                    // attached.
                    if (adjust.GetFlowsheet().SimulationObjects.ContainsKey(adjust.ManipulatedObjectData.ID))
                    {
                        var obj = adjust.GetFlowsheet().SimulationObjects[adjust.ManipulatedObjectData.ID];
                        obj.IsAdjustAttached = false;
                        obj.AttachedAdjustId = "";
                        obj.AdjustVarType = PortableInterfaces.Enums.AdjustVarType.None;
                    }

                    // The object is found by its tag, but its Name is stored as the ID, so the
                    // list shows tags while the Adjust keeps names.
                    var obj2 = adjust.GetFlowsheet().GetFlowsheetSimulationObject(objlist[e.Position]);

                    adjust.ManipulatedObjectData.ID = obj2.Name;
                    obj2.IsAdjustAttached = true;
                    obj2.AttachedAdjustId = adjust.Name;
                    obj2.AdjustVarType = PortableInterfaces.Enums.AdjustVarType.Manipulated;

                    adjust.ManipulatedObject = (PortableDTL.SimulationObjects_BaseClass)obj2;
                    ((PortableFlowsheetDrawing.GraphicObjects.Shapes.AdjustGraphic)adjust.GraphicObject).ConnectedToMv = (PortableFlowsheetDrawing.GraphicObjects.GraphicObject)obj2.GraphicObject;

                    // Only properties of type WR are offered as manipulated variables, while the
                    // controlled list below uses ALL.
                    proplist = obj2.GetProperties(PortableInterfaces.Enums.PropertyType.WR).ToList();
                    proplist.Insert(0, "");

                    // The display strings are translated, but their positions match proplist one
                    // to one, so the selection handler indexes proplist to get the untranslated
                    // key.
                    var adapter = new ArrayAdapter(Context, Android.Resource.Layout.SimpleSpinnerItem, 0, proplist.Select(x => adjust.GetFlowsheet().GetTranslatedString(x)).ToList());

                    spin2.Adapter = adapter;

                    // Restores the saved property after the list is rebuilt; if the new object
                    // lacks that property, the spinner stays on the blank entry.
                    if (adjust.ManipulatedObjectData.PropertyName != "")
                    {
                        if (proplist.Contains(adjust.ManipulatedObjectData.PropertyName))
                        {
                            spin2.SetSelection(proplist.IndexOf(adjust.ManipulatedObjectData.PropertyName));
                        }
                    }

                }
                else
                {
                    // Choosing the blank entry only clears the property list; the Adjust keeps its
                    // stored manipulated object and property.
                    spin2.Adapter = null;
                }
            };

            // Runs after the ItemSelected handler is attached, so selecting the saved object here
            // also fills the property spinner and reselects the saved property.
            if (adjust.ManipulatedObjectData.ID != "")
            {
                if (adjust.GetFlowsheet().SimulationObjects.ContainsKey(adjust.ManipulatedObjectData.ID))
                {
                    spin.SetSelection(objlist.IndexOf(adjust.GetFlowsheet().SimulationObjects[adjust.ManipulatedObjectData.ID].GraphicObject.Tag));
                }
            }

            spin2.ItemSelected += (sender, e) => {

                if (e.Position > 0 & e.Position < proplist.Count)
                {
                    // Stores the raw property key, not its translated display text.
                    adjust.ManipulatedObjectData.PropertyName = proplist[e.Position];
                }

            };

            var proplist2 = new List<string>();

            Shared.CreateAndAddLabelBoxRow(this, tblmain.Id, "CONTROLLED OBJECT");

            Spinner spin3 = Shared.CreateAndAddSpinnerRow(this, tblmain.Id, "Controlled Object", objlist, 0,(sender, e, spinner) => { });

            Spinner spin4 = Shared.CreateAndAddSpinnerRow(this, tblmain.Id, "Controlled Property", proplist2, 0, (sender, e, spinner) => { });

            spin3.ItemSelected += (sender, e) => {

                if (e.Position > 0 & e.Position < objlist.Count)
                {

                    if (adjust.GetFlowsheet().SimulationObjects.ContainsKey(adjust.ControlledObjectData.ID))
                    {
                        var obj = adjust.GetFlowsheet().SimulationObjects[adjust.ControlledObjectData.ID];
                        obj.IsAdjustAttached = false;
                        obj.AttachedAdjustId = "";
                        obj.AdjustVarType = PortableInterfaces.Enums.AdjustVarType.None;
                    }

                    var obj2 = adjust.GetFlowsheet().GetFlowsheetSimulationObject(objlist[e.Position]);

                    adjust.ControlledObjectData.ID = obj2.Name;
                    obj2.IsAdjustAttached = true;
                    obj2.AttachedAdjustId = adjust.Name;
                    obj2.AdjustVarType = PortableInterfaces.Enums.AdjustVarType.Controlled;

                    // Looked up again by the ID just stored, which names the same object as obj2,
                    // and then linked to the adjust graphic as its controlled-variable end.
                    adjust.ControlledObject =  (PortableDTL.SimulationObjects_BaseClass)adjust.GetFlowsheet().SimulationObjects[adjust.ControlledObjectData.ID];
                    ((PortableFlowsheetDrawing.GraphicObjects.Shapes.AdjustGraphic)adjust.GraphicObject).ConnectedToCv = adjust.ControlledObject.GraphicObject;

                    proplist2 = adjust.GetFlowsheet().GetFlowsheetSimulationObject(objlist[e.Position]).GetProperties(PortableInterfaces.Enums.PropertyType.ALL).ToList();
                    proplist2.Insert(0, "");

                    var adapter = new ArrayAdapter(Context, Android.Resource.Layout.SimpleSpinnerItem, 0, proplist2.Select(x => adjust.GetFlowsheet().GetTranslatedString(x)).ToList());

                    spin4.Adapter = adapter;

                    if (adjust.ControlledObjectData.PropertyName != "")
                    {
                        if (proplist2.Contains(adjust.ControlledObjectData.PropertyName))
                        {
                            spin4.SetSelection(proplist2.IndexOf(adjust.ControlledObjectData.PropertyName));
                        }
                    }

                }
                else
                {
                    spin4.Adapter = null;
                }
            };

            // Reuses the label-row helper as a live readout, which the controlled-property handler
            // below updates.
            var txtval = Shared.CreateAndAddLabelBoxRow(this, tblmain.Id, "Current Value: ");
            txtval.SetTypeface(null, Android.Graphics.TypefaceStyle.Normal);

            spin4.ItemSelected += (sender, e) => {

                if (e.Position > 0 & e.Position < proplist2.Count)
                {
                    adjust.ControlledObjectData.PropertyName = proplist2[e.Position];

                    var obj = adjust.GetFlowsheet().SimulationObjects[adjust.ControlledObjectData.ID];

                    try
                    {
                        // Converts the value into the selected unit system, formats it with the
                        // flowsheet's number format and appends the unit; for example, a value of
                        // 350 with unit K gives "Current Value: 350 K". Any failure, such as a
                        // value that is not numeric, only shows a toast.
                        var text = Convert.ToDouble(obj.GetPropertyValue(proplist2[e.Position], su)).ToString(nf) + " " + obj.GetPropertyUnit(proplist2[e.Position], su);
                        txtval.Text = "Current Value: " + text;
                    }
                    catch (Exception ex)
                    {
                        Toast.MakeText(Context, ex.Message, ToastLength.Short).Show();
                    }
                }

            };

            // A typed number is taken to be in the controlled property's display unit and
            // converted to SI as the target. Text that is not a valid double leaves the old target
            // unchanged, and nothing is stored while no controlled object is set.
            var txtBox = Shared.CreateAndAddTextBoxRow(this, tblmain.Id, nf, "Target Value", 0.0f, (sender, e, txt) => {

                if (adjust.GetFlowsheet().SimulationObjects.ContainsKey(adjust.ControlledObjectData.ID))
                {
                    var obj = adjust.GetFlowsheet().SimulationObjects[adjust.ControlledObjectData.ID];
                    if (Shared.IsValidDouble(txt.Text))
                    {
                        try
                        {
                            adjust.AdjustValue = UnitsConverter.ConvertToSI(obj.GetPropertyUnit(adjust.ControlledObjectData.PropertyName, su), double.Parse(txt.Text));
                        }
                        catch (Exception ex)
                        {
                            Toast.MakeText(Context, ex.Message, ToastLength.Short).Show();
                        }
                    }
                }

            });

            // The controlled side is restored last, after txtBox exists, so the saved SI target
            // can be converted back to display units and written into the box.
            if (adjust.ControlledObjectData.ID != "")
            {
                if (adjust.GetFlowsheet().SimulationObjects.ContainsKey(adjust.ControlledObjectData.ID))
                {

                    spin3.SetSelection(objlist.IndexOf(adjust.GetFlowsheet().SimulationObjects[adjust.ControlledObjectData.ID].GraphicObject.Tag));

                    var obj = adjust.GetFlowsheet().SimulationObjects[adjust.ControlledObjectData.ID];

                    try
                    {
                        txtBox.Text = UnitsConverter.ConvertFromSI(obj.GetPropertyUnit(adjust.ControlledObjectData.PropertyName, su), adjust.AdjustValue).ToString(nf);
                    }
                    catch (Exception ex)
                    {
                        Toast.MakeText(Context, ex.Message, ToastLength.Short).Show();
                    }

                }
            }

        }

    }

}
