/*
 * Builds an editing panel for one text graphic and writes changes directly into it. A font-size
 * spinner sets Size, and a text box sets the displayed Text. The panel is only built when the
 * object is passed through the IGraphicObject constructor.
 */
using System;
using System.Linq;
using System.Collections.Generic;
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
using Newtonsoft.Json;
using YAMP;
using YAMP.Exceptions;

namespace LanleFen
{
    public class EditTextObjView : LinearLayout
    {

        public IGraphicObject textobj;

        public EditTextObjView(Context context) : base(context)
        {
            Initialize();
        }

        public EditTextObjView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
            Initialize();
        }

        public EditTextObjView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
        {
            Initialize();
        }

        public EditTextObjView(Context context, IGraphicObject obj) : base(context)
        {
            textobj = obj;
            Initialize();
        }

        void Initialize()
        {
            // Views created from layout XML have no object, so they exit before inflating
            // anything.
            if (textobj == null) return;

            FocusableInTouchMode = true;

            AddView(Inflate(Context, Resource.Layout.settings_simpletext, null));

            // The cast assumes the caller passed a TextGraphic; any other graphic type throws
            // here.
            var txtobj = (PortableFlowsheetDrawing.GraphicObjects.TextGraphic)textobj;

            var spinner = FindViewById<Spinner>(Resource.Id.comboBox1);
            List<String> fontsizes = Resources.GetStringArray(Resource.Array.student_spinner_items).ToList();
            var fontSizeAdapter = new ArrayAdapter(Context, Android.Resource.Layout.SimpleSpinnerItem, 0, fontsizes);
            fontSizeAdapter.SetDropDownViewResource(Android.Resource.Layout.SimpleSpinnerItem);
            spinner.Adapter = fontSizeAdapter;
            // Size is truncated to an int so that, for example, 14.0 matches the "14" entry in the
            // string array.
            spinner.SetSelection(fontsizes.IndexOf(((int)txtobj.Size).ToString()));
            spinner.ItemSelected += new EventHandler<AdapterView.ItemSelectedEventArgs>((sender2, e2) =>
            {
                txtobj.Size = Double.Parse(fontsizes[e2.Position]);
            });

            var txt = FindViewById<EditText>(Resource.Id.textBox1);

            txt.Text = txtobj.Text;

            txt.TextChanged += (object sender1, Android.Text.TextChangedEventArgs e1) =>
            {
                // Blank input is skipped, so the graphic never ends up with empty text; it keeps
                // the last non-empty value.
                if (txt.Text != "")
                {
                    txtobj.Text = txt.Text;
                }
            };

        }
    }
}
