/*
 * Shows a progress popup as an AlertDialog built from the progressbar layout, with the given title
 * and message. When the context is a MainActivity that is not visible, no dialog is shown and Show
 * returns null. Callers must therefore check for null before calling Dismiss on the result.
 */
using Android.Runtime;
using Android.Widget;

namespace LanleFen
{
    public class MyProgressDialog
    {
        Android.App.AlertDialog _alert;

        public static MyProgressDialog Show(Android.Content.Context context, string title, string message, bool indeterminate)
        {
            // Other kinds of context always get a dialog. Only a MainActivity can suppress it,
            // through its Visible flag.
            bool show = true;
            if(context is MainActivity)
            {
                show = ((MainActivity)context).Visible;
            }
            if (show) 
            {
                var dialog = new MyProgressDialog();
                var popupView = Android.Views.View.Inflate(context, Resource.Layout.progressbar, null);
                var header = popupView.FindViewById<TextView>(Resource.Id.progress_header);
                var sheader = popupView.FindViewById<TextView>(Resource.Id.progress_details);
                header.Text = title;
                sheader.Text = message;
                // The indeterminate argument is not used. The layout alone decides how the
                // progress bar looks.
                var popbuilder = new Android.App.AlertDialog.Builder(context);
                popbuilder.SetView(popupView);
                dialog._alert = popbuilder.Create();
                dialog._alert.Show();
                return dialog;
            }
            else return null;
        }

        public void Dismiss()
        {
            try
            {
                // The dialog is dismissed only while it is showing. Clearing _alert makes any
                // later call do nothing, and any exception during dismissal is caught and ignored.
                if (_alert != null && _alert.IsShowing)
                {
                    _alert.Dismiss();
                    _alert = null;
                }
            }
            catch { }
        }
    }
}
