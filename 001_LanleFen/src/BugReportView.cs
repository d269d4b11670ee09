/*
 * Shows a bug report panel whose button opens the platform's chooser to send an e-mail, optionally
 * carrying the text of crash files saved in a "crashes" folder under the user's documents folder.
 * The folder is created if it is missing. When it already holds files at construction time, the
 * panel also offers a checkbox that sets whether they are sent and a button that deletes them. The
 * sendcrash flag is shared between the checkbox and the send button, and the folder is re-read on
 * every click, so files written after construction are still included.
 */
using System;
using Android.App;
using Android.Content;
using Android.Util;
using Android.Views;
using Android.Widget;
using Java.Lang;
using System.IO;
using System.Linq;

namespace LanleFen
{
    public class BugReportView : LinearLayout
    {
        public Dialog dialog;
        /// <summary>
        /// Starts true, so crash files go into the e-mail body unless the user clears the checkbox.
        /// </summary>
        bool sendcrash = true;

        public BugReportView(Context context) : base(context)
        {
            Initialize();
        }

        public BugReportView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
            Initialize();
        }

        public BugReportView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
        {
            Initialize();
        }

        /// <summary>
        /// Only this constructor stores a dialog; the other three leave it null.
        /// </summary>
        public BugReportView(Context context, Dialog d) : base(context)
        {
            this.dialog = d;
            Initialize();
        }

        private void Initialize()
        {

            FocusableInTouchMode = true;

            AddView(View.Inflate(Context, Resource.Layout.BugReport, null));

            int parentId = Resource.Id.Layout_Bug_Report;

            var crashfolder = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments), "crashes");
            // Created up front so the GetFiles calls below always find an existing directory.
            if (!Directory.Exists(crashfolder)) Directory.CreateDirectory(crashfolder);

            Code.Shared.CreateAndAddButtonRow(this, parentId, "REPORT A BUG", delegate
            {
                var intent = new Intent(Intent.ActionSend);
                intent.PutExtra(Intent.ExtraEmail, new string[] { "bugreports@support.example" });
                intent.PutExtra(Intent.ExtraSubject, "DWSIM for Android Bug Report");
                intent.SetType("vnd.android.cursor.dir/email");
                string crashreports = "";
                // With two files a.txt and b.txt, the body becomes the header, then CRASH INFO
                // FROM FILE 'a.txt' with that file's text and two newlines, the same for b.txt,
                // then the app version line.
                if (sendcrash)
                {
                    crashreports += "\n\n\n\n==============\nCRASH REPORTS\n==============\n\n";
                    foreach (var file in Directory.GetFiles(crashfolder).ToList())
                    {
                        crashreports += "CRASH INFO FROM FILE '" + System.IO.Path.GetFileName(file) + "'\n\n" + System.IO.File.ReadAllText(file);
                        crashreports += "\n\n";
                    }
                    crashreports += "App Version: " + Context.PackageManager.GetPackageInfo(Context.PackageName, 0).VersionName;
                }
                // An empty folder blanks the body, so neither the header nor the version line is
                // sent when there is nothing to report.
                if (Directory.GetFiles(crashfolder).Count() == 0) crashreports = "";
                intent.PutExtra(Intent.ExtraText, crashreports ?? "");
                (Context as MainActivity).StartActivityForResult(Intent.CreateChooser(intent, "Send e-mail..."), 200);
            });

            // Checked once at construction, so if the folder is empty now the crash section stays
            // hidden even if files appear later.
            if (Directory.GetFiles(crashfolder).Count() > 0)
            {
                Code.Shared.CreateAndAddLabelBoxRow(this, parentId, "Crash Reports");
                Code.Shared.CreateAndAddDescriptionRow(this, parentId, "You have crash reports saved during previous crash events. You can include them on the e-mail body for additional diagnostics.");
                var check = Code.Shared.CreateAndAddCheckBoxRow(this, parentId, "Include Crash Reports", sendcrash, (s, e, cb) =>
                {
                    sendcrash = cb.Checked;
                });
                Code.Shared.CreateAndAddButtonRow(this, parentId, "DELETE CRASH REPORTS", delegate
                {
                    Toast.MakeText(Context, "Removing Crash Report Files...", ToastLength.Long).Show();
                    foreach (string file in Directory.GetFiles(crashfolder).ToList())
                    {
                        // A file that cannot be deleted is skipped so the remaining files are
                        // still removed.
                        try
                        {
                            System.IO.File.Delete(file);
                        }
                        catch (System.Exception)
                        {
                        }
                    }
                    // The box is disabled so it cannot be turned back on once the files are gone;
                    // a later send finds an empty folder, unless some deletes failed, and sends an
                    // empty body.
                    check.Checked = false;
                    check.Enabled = false;
                });
            }

        }

    }
}
