using Android.App;
using Android.Content;
using Android.Runtime;
using Android.Systems;
using Android.Views;
using Android.Widget;
using SkiaSharp.Views;
using System;
using System.IO;
using System.Text;
using LanleFen.Code;

namespace LanleFen
{
    public class AboutView : LinearLayout
    {

        public AboutView(Context context) :
            base(context)
        {
            Initialize();
        }

        public AboutView(Context context, Android.Util.IAttributeSet attrs) :
           base(context, attrs)
        {
            Initialize();
        }


        public AboutView(Context context, Android.Util.IAttributeSet attrs, int defStyle) :
            base(context, attrs, defStyle)
        {
            Initialize();
        }

        protected void Initialize()
        {

            // The layout is inflated with a null root and added as a child, so the FindViewById
            // calls below search its new subtree and must come after this line.
            AddView(Inflate(Context, Resource.Layout.layout_about, null));

            FindViewById<TextView>(Resource.Id.tvtm).Text = Resources.GetString(Resource.String.license_text);

            FindViewById<TextView>(Resource.Id.tv2).Text = "Version " + Context.PackageManager.GetPackageInfo(Context.PackageName, 0).VersionName;

            FindViewById<TextView>(Resource.Id.tv1).Text = "Copyright (c) 2016-2022 Jordan Sample";

            var appsettings = Context.GetSharedPreferences("prefs.txt", FileCreationMode.Private);
            // Falls back to an empty string when the key has never been written, so the box is
            // then left blank.
            var uuid = appsettings.GetString("UUID", "");
            FindViewById<EditText>(Resource.Id.txtUUID).Text = uuid;

            Shared.CreateAndAddButtonRow(this, Resource.Id.tbllayout, "View Privacy Policy", (sender, e, btn) =>
            {
                 
                var privacypolicy = "";

                // The whole asset is read on the UI thread on every tap, and the using block
                // closes the stream before the dialog is built.
                using (StreamReader reader = new StreamReader(Context.Assets.Open("PrivacyPolicy.txt")))
                {
                    privacypolicy = reader.ReadToEnd();
                }

                var builder = new AlertDialog.Builder(Context);
                builder.SetMessage(privacypolicy);
                builder.SetTitle("Privacy Policy");
                // The dialog cannot be cancelled, so it closes only through OK, whose handler does
                // nothing beyond the dialog's normal dismissal.
                builder.SetCancelable(false);
                builder.SetPositiveButton("OK", (s, args) => { return; });
                builder.Create().Show();

            });

            Shared.CreateAndAddButtonRow(this, Resource.Id.tbllayout, "View Version History", (sender, e, btn) =>
            {

                var changelog = "";

                using (StreamReader reader = new StreamReader(Context.Assets.Open("WhatsNew_Android.txt")))
                {
                    changelog = reader.ReadToEnd();
                }

                var builder = new AlertDialog.Builder(Context);
                builder.SetMessage(changelog);
                builder.SetTitle("Version History");
                builder.SetCancelable(false);
                builder.SetPositiveButton("OK", (s, args) => { return; });
                builder.Create().Show();

            });

        }

    }

}
