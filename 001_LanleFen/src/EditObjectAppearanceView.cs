/*
 * Builds an editor for a ShapeGraphic's appearance: name, size, rotation, flipping, border width,
 * fill and color override. Rows go into a LinearLayout through Shared helpers. Each row gets the
 * current value of the graphic and a callback that writes the edited value straight back into the
 * same Graphic object. No copy is kept and nothing is applied later.
 */
using Android.Content;
using Android.Text;
using Android.Views;
using Android.Widget;
using LanleFen.Code;
using PortableDTL;
using PortableFlowsheetDrawing.GraphicObjects;
using SkiaSharp;
using System;
using System.Collections.Generic;
using System.Linq;

namespace LanleFen
{
    public class EditObjectAppearanceView : LinearLayout
    {
        /// <summary>
        /// The graphic being edited. Every row's callback changes this instance directly.
        /// </summary>
        public ShapeGraphic Graphic;

        public EditObjectAppearanceView(Context context, ShapeGraphic gobject) : base(context)
        {
            Graphic = gobject;
            Initialize();
        }

        void Initialize()
        {
            this.AddView(Inflate(Context, Resource.Layout.editobject_appearance, null));

            // The title shows the tag as it was when the view was built. It does not update when
            // the Name row changes the tag.
            FindViewById<TextView>(Resource.Id.textViewTitle).Text = "EDIT APPEARANCE: " + Graphic.Tag;

            LinearLayout layout = FindViewById<LinearLayout>(Resource.Id.listViewProperties);

            // Every helper call receives both the container and its resource id.
            int parentId = Resource.Id.listViewProperties;

            Shared.CreateAndAddLabelBoxRow(layout, parentId, "DESCRIPTION");

            Shared.CreateAndAddStringEditorRow(layout, parentId, "Name", Graphic.Tag, ((sender1, e0, sender) => { Graphic.Tag = sender.Text; }));

            Shared.CreateAndAddLabelBoxRow(layout, parentId, "DIMENSIONS");

            // Input reaches the graphic only when IsValidDouble accepts it. The int cast then
            // drops any fraction, so "12.7" sets a width of 12. Other text leaves the width as it
            // was.
            Shared.CreateAndAddTextBoxRow(layout, parentId, "N0", "Width", Graphic.Width, (sender1, e0, sender) => {
                if (sender.Text.IsValidDouble())
                {
                    Graphic.Width = (int)sender.Text.ToDoubleFromCurrent();
                }
            });

            Shared.CreateAndAddDescriptionRow(layout, parentId, "Enter the width of the object in pixels.");

            Shared.CreateAndAddTextBoxRow(layout, parentId, "N0", "Height", Graphic.Height, (sender1, e0, sender) => {
                if (sender.Text.IsValidDouble())
                {
                    Graphic.Height = (int)sender.Text.ToDoubleFromCurrent();
                }
            });

            Shared.CreateAndAddDescriptionRow(layout, parentId, "Enter the height of the object in pixels.");

            Shared.CreateAndAddLabelBoxRow(layout, parentId, "TRANSFORM");

            // The value is not limited to 0–360 here. Any number that passes the check is
            // truncated and stored, as 450.9 becomes 450.
            Shared.CreateAndAddTextBoxRow(layout, parentId, "N0", "Rotation (Degrees)", Graphic.Rotation, ((sender1, e0, sender) => {
                if (sender.Text.IsValidDouble())
                {
                    Graphic.Rotation = (int)sender.Text.ToDoubleFromCurrent();
                }
            }));

            Shared.CreateAndAddDescriptionRow(layout, parentId, "Rotates the object around its own center. Enter a number between 0 and 360.");

            Shared.CreateAndAddCheckBoxRow(layout, parentId, "Flip Horizontally", Graphic.FlippedH, ((sender1, e0, sender) => { Graphic.FlippedH = sender.Checked; }));

            Shared.CreateAndAddDescriptionRow(layout, parentId, "Flips (mirrors) the object horizontally.");

            Shared.CreateAndAddCheckBoxRow(layout, parentId, "Flip Vertically", Graphic.FlippedV, ((sender1, e0, sender) => { Graphic.FlippedV = sender.Checked; }));

            Shared.CreateAndAddDescriptionRow(layout, parentId, "Flips (mirrors) the object vertically.");

            Shared.CreateAndAddLabelBoxRow(layout, parentId, "BORDER/FILL");

            // Like the size rows, the 1–10 range described below is only advice. Any valid number
            // is truncated and stored.
            Shared.CreateAndAddTextBoxRow(layout, parentId, "N0", "Border Width", Graphic.LineWidth, ((sender1, e0, sender) => { if (sender.Text.IsValidDouble())
            {
                Graphic.LineWidth = (int)sender.Text.ToDoubleFromCurrent();
            } 
            }));
            Shared.CreateAndAddDescriptionRow(layout, parentId, "Enter a number between 1 and 10.");
            Shared.CreateAndAddCheckBoxRow(layout, parentId, "Enable Fill", Graphic.Fill, ((sender1, e0, sender) => { Graphic.Fill = sender.Checked; }));
            Shared.CreateAndAddDescriptionRow(layout, parentId, "This will fill the object with the currently defined color.");
            Shared.CreateAndAddCheckBoxRow(layout, parentId, "Override Border/Fill Color", Graphic.OverrideColors, ((sender1, e0, sender) => { Graphic.OverrideColors = sender.Checked; }));
            Shared.CreateAndAddDescriptionRow(layout, parentId, "Overrides the Border/Fill color, which is defined by the current status of the object as calculated by the Flowsheet Solver.");


            // Reflection over the public fields of SKColors gives the color names shown in the
            // spinner and their boxed values. Position i in the spinner is used as an index into
            // colorvalues.
            var colors = new SkiaSharp.SKColors();
            List<string> items = colors.GetType().GetFields().Select(x => x.Name).ToList();
            List<object> colorvalues = colors.GetType().GetFields().Select(x => x.GetValue(colors)).ToList();

            // IndexOf compares the current LineColor with each boxed value and gives -1 if none of
            // the named colors equals it.
            Shared.CreateAndAddSpinnerRow(layout, parentId, "Border/Fill Color", items, colorvalues.IndexOf(Graphic.LineColor), ((sender, e, spinner) => {
                // The chosen color is turned into its hex string with ToString and parsed back
                // into an SKColor.
                Graphic.LineColor = SKColor.Parse(colorvalues[spinner.SelectedItemPosition].ToString());
            }));

            Shared.CreateAndAddDescriptionRow(layout, parentId, "You must enable the color override in order for this to have effect.");
        }
    }
}
