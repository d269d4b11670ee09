/*
 * A LinearLayout that inflates the blank layout resource and adds it as its child, whichever of
 * its three constructors is used.
 */
using Android.Content;
using Android.Util;
using Android.Views;
using Android.Widget;
using LanleFen.Code;
using PortableFlowsheetDrawing.GraphicObjects;
using PortableDTL;
using SkiaSharp;

namespace LanleFen
{
    public class BlankView : LinearLayout
    { 
        public BlankView(Context context) : base(context)
        {
            Initialize();
        }

        public BlankView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
            Initialize();
        }

        public BlankView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
        {
            Initialize();
        }

        void Initialize()
        {
            // Inflating with a null root returns the layout's own root view, which AddView then
            // attaches to this LinearLayout.
            AddView(Inflate(Context, Resource.Layout.blank, null));
        }
    }
}
