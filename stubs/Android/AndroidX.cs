// Phone stand-in: AndroidX.AppCompat.App (AppCompatActivity, AlertDialog) and Material's Snackbar.
using System;
using Android.App;
using Android.Content;
using Android.Views;

namespace AndroidX.AppCompat.App
{
    public class AppCompatActivity : Activity
    {
        /// <summary>Stand-in: the phone makes no configuration changes, so nothing is retained.</summary>
        public Java.Lang.Object LastCustomNonConfigurationInstance => null;

        public virtual Java.Lang.Object OnRetainCustomNonConfigurationInstance() => null;
    }

    public class AlertDialog : Android.App.AlertDialog
    {
        protected internal AlertDialog(Context context) : base(context)
        {
        }

        public new class Builder : AlertDialogBuilder<Builder, AlertDialog>
        {
            public Builder(Context context) : base(context)
            {
            }

            protected override AlertDialog NewDialog() => new AlertDialog(context);
        }
    }
}

namespace Google.Android.Material.Snackbar
{
    using global::Android.App;
    using global::Android.Views;

    public class Snackbar : Java.Lang.Object
    {
        private readonly View view;
        private string actionText;
        private Action<View> action;

        private Snackbar(View view, string text)
        {
            this.view = view;
            Text = text;
        }

        public string Text { get; }

        /// <summary>
        /// Duration is ignored and nothing is drawn: Show below only records and logs the bar,
        /// whereas the real Snackbar displays it for that length of time.
        /// </summary>
        public static Snackbar Make(View view, string text, int duration) => new Snackbar(view, text);

        public Snackbar SetAction(string text, Action<View> action)
        {
            actionText = text;
            this.action = action;
            return this;
        }

        public void Show()
        {
            Phone.LastSnackbar = this;
            Phone.AddLog("snackbar: " + Text + (actionText != null ? " [" + actionText + "]" : ""));
        }

        /// <summary>Stand-in: the user presses the snackbar's action (false when it has none).</summary>
        public bool PressAction()
        {
            if (action == null) return false;
            action(view);
            return true;
        }
    }
}
