/*
 * Lists each file in the "backup" folder under the user's documents path as a button inside the
 * inflated history layout, and loads the chosen file into the main activity's flowsheet. A click
 * closes the host dialog if one was given, then parses the file as XML on the UI thread. The
 * flowsheet is reset there, filled on a background task, and a continuation back on the UI thread
 * closes the progress dialog, reports any task error and zooms the drawing to fit. The hosting
 * Context must be a MainActivity.
 */
using System.IO;
using System.IO.Compression;
using System.Xml.Linq;
using Android.App;
using Android.Content;
using Android.Util;
using Android.Views;
using Android.Widget;
using LanleFen.Code;
using System.Threading.Tasks;

namespace LanleFen
{
	public class BackupsView : LinearLayout
	{
		public Dialog dialog;

		public BackupsView (Context context) : base (context)
		{
			this.Initialize ();
		}

		public BackupsView(Context context, IAttributeSet attrs) : base(context, attrs)
		{
			this.Initialize();
		}

		public BackupsView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
		{
			this.Initialize();
		}

		/// <summary>
		/// The only constructor that sets the dialog; with the others it stays null and clicks skip
		/// dismissing it.
		/// </summary>
		public BackupsView (Context context, Dialog d) : base (context)
		{
			dialog = d;

			this.Initialize ();
		}

		private void Initialize ()
		{
			this.FocusableInTouchMode = true;

			AddView (View.Inflate (this.Context, Resource.Layout.historyview, null));

			var historyview = FindViewById<LinearLayout>(Resource.Id.historyview);

			// The cast throws if the view is hosted by any other activity type.
			MainActivity ma = (MainActivity)Context;

			var backups_path = Path.Combine (System.Environment.GetFolderPath (System.Environment.SpecialFolder.MyDocuments), "backup");

			// Throws when the backup folder does not exist, so construction fails rather than
			// showing an empty list.
			var backups = Directory.GetFiles (backups_path);

			foreach (var backup in backups) {

				var b = (LinearLayout)LayoutInflater.FromContext (Context).Inflate (Resource.Layout.historyentry, null);
				// The history entry layout must have a Button as its first child.
				var btn = (Button)b.GetChildAt (0);
				btn.Text = Path.GetFileName (backup);
				btn.Click += (sender, e) => {
					if (dialog != null) dialog.Dismiss ();
					try {
						using (var stream = File.OpenRead (backup)) {
							// The whole document is parsed before the stream is disposed, so the
							// background task works on the parsed XDocument, not the file.
							var xdoc = XDocument.Load (stream);
							var pdialog = MyProgressDialog.Show (this.Context, "Loading Flowsheet/Simulation Data", "Please Wait...", true);
							ma.flowsheet.Reset ();
							Task.Factory.StartNew (() => {
								ma.flowsheet.LoadFromXML (xdoc);
								ma.CheckFlowsheetForContent ();
								ma.flowsheet.UpdateInterface ();
							}).ContinueWith ((t) => {
								((MainActivity)this.Context).RunOnUiThread (() => {
									if (pdialog != null)
										pdialog.Dismiss ();
									if (t.Exception != null)
										new AndroidX.AppCompat.App.AlertDialog.Builder (Context).SetMessage (t.Exception.ToString ()).SetIcon (Resource.Drawable.dialog_icon).SetTitle ("Error").SetPositiveButton ("OK", (sender2, e2) => { }).Create ().Show ();
									ma.surface.ZoomAll ((int)(ma.fview.Width * 0.95f), (int)(ma.fview.Height * 0.95f));
									ma.surface.ZoomAll ((int)(ma.fview.Width * 0.95f), (int)(ma.fview.Height * 0.95f));
								});
							});
						}
					} catch (System.Exception ex) {
						var alert = new AndroidX.AppCompat.App.AlertDialog.Builder (Context);
						alert.SetMessage (ex.ToString ());
						alert.SetIcon (Resource.Drawable.dialog_icon);
						alert.SetTitle ("Error");
						alert.SetPositiveButton ("OK", (sender2, e2) => {
						});
						alert.Create ().Show ();
					}
				};
				historyview.AddView (b);

			}


		}


	}
}
