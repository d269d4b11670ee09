/*
 * Offers the flowsheet's report for export as a PDF or a plain-text file. Initialize inflates the
 * layout and wires two buttons that open the system document picker through the hosting Activity,
 * each with its own request code so the Activity's result handling can tell them apart. SaveReport
 * takes another route: it writes the report to a file in the app cache and passes that file to the
 * platform share sheet. Failures in generating or sharing are shown in an error dialog posted to
 * the main thread. The flowsheet must be set before either button is pressed or SaveReport runs.
 */
using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using Java.Interop;
using PortableInterfaces;
using System;
using System.IO;
using System.Linq;
using Xamarin.Essentials;

namespace LanleFen
{
    public class ReportsView : LinearLayout
    {
        /// <summary>
        /// Only the IFlowsheet constructor sets this; the other constructors leave it null, yet
        /// both click handlers and SaveReport dereference it.
        /// </summary>
        public Flowsheet flowsheet;

        public ReportsView(Context context) : base(context)
        {
            Initialize();
        }

        public ReportsView(Context context, Android.Util.IAttributeSet attrs) : base(context, attrs)
        {
            Initialize();
        }

        public ReportsView(Context context, Android.Util.IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
        {
            Initialize();
        }

        public ReportsView(Context context, IFlowsheet fs) : base(context)
        {
            // Throws InvalidCastException if fs is an IFlowsheet implementation other than
            // Flowsheet.
            flowsheet = (Flowsheet)fs;
            Initialize();
        }

        private void Initialize()
        {
            this.FocusableInTouchMode = true;

            // The inflated layout becomes a child of this view, and FindViewById searches
            // descendants, so the lookups below must follow AddView.
            this.AddView(View.Inflate(Context, Resource.Layout.view_reports, null));

            var button_save_pdf = FindViewById<Button>(Resource.Id.btn_export_pdf);
            var button_save_txt = FindViewById<Button>(Resource.Id.btn_export_txt);

            button_save_pdf.Click += (sender, e) =>
            {
                // Context must be an Activity or the cast throws. The picker's result returns to
                // that Activity with code 44. The suggested title is the simulation name,
                // "_report_" and the current time in culture format, left unsanitized here.
                Intent saveIntent = new Intent(Intent.ActionCreateDocument)
                    .AddCategory(Intent.CategoryOpenable)
                    .SetType("application/pdf")
                    .PutExtra(Intent.ExtraTitle, flowsheet.FlowsheetOptions.SimulationName + "_report_" + DateTime.Now.ToString());

                ((Activity)Context).StartActivityForResult(saveIntent, WRITE_PDF_REQUEST_CODE);

            };

            button_save_txt.Click += (sender, e) =>
            {
                // Same flow as the PDF button, but with the text/plain type and request code 45.
                Intent saveIntent = new Intent(Intent.ActionCreateDocument)
                     .AddCategory(Intent.CategoryOpenable)
                     .SetType("text/plain")
                     .PutExtra(Intent.ExtraTitle, flowsheet.FlowsheetOptions.SimulationName + "_report_" + DateTime.Now.ToString());

                ((Activity)Context).StartActivityForResult(saveIntent, WRITE_TXT_REQUEST_CODE);

            };
        }

        /// <summary>
        /// These codes are what distinguish the two picker results when the Activity receives them,
        /// so they must stay distinct.
        /// </summary>
        static int WRITE_PDF_REQUEST_CODE = 44;
        static int WRITE_TXT_REQUEST_CODE = 45;

        private void SaveReport(string format)
        {
            var res = flowsheet.FlowsheetOptions.SimulationName + "_report_" + DateTime.Now.ToString();

            if (format == "PDF")
            {
                // Replacing ':', ' ', '/' and '-' with '_' turns "My Sim-1_report_<time>" into
                // "My_Sim_1_report_<time with separators replaced>.pdf". Any format other than
                // exactly "PDF" takes the text branch.
                res = res.Replace(":", "_").Replace(" ", "_").Replace("/", "_").Replace("-", "_") + ".pdf";
            }
            else
            {
                res = res.Replace(":", "_").Replace(" ", "_").Replace("/", "_").Replace("-", "_") + ".txt";
            }

            // The file goes to the app cache directory, which the share request below can read by
            // path.
            var fn = Path.Combine(FileSystem.CacheDirectory, res);

            // The using block closes the stream before the share step, so the file is fully
            // written when it is shared.
            using (var stream = new FileStream(fn, FileMode.OpenOrCreate))
            {
                try
                {
                    if (format == "PDF")
                    {
                        // Every simulation object in the flowsheet is passed to the report.
                        flowsheet.GenerateReport(flowsheet.SimulationObjects.Values.ToList(), PortableInterfaces.Enums.ReportFormat.PDF, stream);
                    }
                    else
                    {
                        flowsheet.GenerateReport(flowsheet.SimulationObjects.Values.ToList(), PortableInterfaces.Enums.ReportFormat.Text, stream);
                    }
                }
                catch (Exception ex)
                {
                    // The dialog is queued on the main thread, so it is built on the UI thread
                    // whichever thread called SaveReport.
                    MainThread.BeginInvokeOnMainThread(() =>
                    {
                        var alert = new AlertDialog.Builder(this.Context);
                        alert.SetMessage(ex.Message.ToString());
                        alert.SetIcon(Resource.Drawable.icons8_error);
                        alert.SetTitle("Error generating report");
                        alert.SetPositiveButton("OK", (sender2, e2) =>
                        {

                        });

                        alert.Create().Show();
                    });
                    // Leaves after the using block has closed the stream; the share step is
                    // skipped, but any partly written file stays in the cache.
                    return;
                }
            }

            try
            {
                // Request the file be shared
                var request = new ShareFileRequest();
                request.Title = format == "PDF" ? "Export Report to PDF" : "Export Report to TXT";
                request.File = new ShareFile(fn);

                // Blocks until the asynchronous share request completes, so its exceptions reach
                // the catch below.
                Share.RequestAsync(request).GetAwaiter().GetResult();
            }
            catch (Exception ex)
            {
                // Share failures reuse the same dialog and title as generation failures.
                MainThread.BeginInvokeOnMainThread(() =>
                {
                    var alert = new AlertDialog.Builder(this.Context);
                    alert.SetMessage(ex.Message.ToString());
                    alert.SetIcon(Resource.Drawable.icons8_error);
                    alert.SetTitle("Error generating report");
                    alert.SetPositiveButton("OK", (sender2, e2) =>
                    {

                    });

                    alert.Create().Show();
                });
            }

            return;
                


        }       


    }
}
