/*
 * Lists every asset whose name ends in ".xml" (case ignored) as a button row, and a tap loads that
 * asset into the activity's flowsheet. The XML is parsed on the UI thread and the flowsheet is
 * reset there. Loading, the content check, default properties and the interface update then run on
 * a background task while a progress dialog shows. A continuation back on the UI thread closes the
 * progress dialog, reports any task error and zooms the surface to 95% of the view.
 */
using System;
using Android.Views;
using Android.Widget;
using Android.Content;
using Android.Util;
using System.Linq;
using System.Xml.Linq;
using AndroidX.AppCompat.App;
using System.IO;
using System.Threading.Tasks;
using static LanleFen.Code.Shared;

namespace LanleFen
{
	public class SamplesView : LinearLayout
	{
		
		/// <summary>
		/// Optional host dialog, closed as soon as a sample is picked; the layout-inflation
		/// constructors leave it null.
		/// </summary>
		public Android.App.Dialog dialog = null;
		
		public SamplesView (Context context) : base (context)
		{
			this.Initialize ();
		}

		public SamplesView (Context context, IAttributeSet attrs) : base (context, attrs)
		{
			this.Initialize ();
		}

		public SamplesView (Context context, IAttributeSet attrs, int defStyle) : base (context, attrs, defStyle)
		{
			this.Initialize ();
		}
		
		public SamplesView (Context context, Android.App.Dialog d) : base (context)
		{
			dialog = d;
			this.Initialize ();
		}

		void Initialize ()
		{
			this.AddView (View.Inflate (this.Context, Resource.Layout.samplesdialog, null));

			// The context must be the MainActivity, whose assets, flowsheet, surface and view the
			// handlers use.
			var mc = (MainActivity)Context;
			
			var samplefiles = mc.Assets.List("").Where((arg) => arg.ToLower().EndsWith(".xml", StringComparison.Ordinal));

			foreach (var sample in samplefiles){
				var row = CreateAndAddButtonRow(this, Resource.Mipmap.ic_launcher, sample, (arg1, arg2, arg3) => {
					if (dialog != null) dialog.Dismiss();
					// Only opening and parsing the asset throw into this catch; errors inside the
					// background task arrive through t.Exception instead.
					try {
						using (Stream s = mc.Assets.Open(sample)){
							var xdoc = XDocument.Load(s);
							var pdialog = MyProgressDialog.Show(Context,"Loading Flowsheet Data","Please Wait...",true);			
							// Reset runs on the UI thread before the task starts loading into the
							// same flowsheet object.
							mc.flowsheet.Reset();
							Task.Factory.StartNew(() => {
								mc.flowsheet.LoadFromXML(xdoc);           
								mc.CheckFlowsheetForContent();
								mc.flowsheet.AddDefaultProperties();
								mc.flowsheet.UpdateInterface();
							}).ContinueWith((t) => {
								((MainActivity)this.Context).RunOnUiThread(() => {															
									try{
										if (pdialog != null) pdialog.Dismiss();
									}
									catch{
									}
									if (t.Exception != null) new AlertDialog.Builder(this.Context).SetMessage(t.Exception.ToString()).SetIcon(Android.Resource.Drawable.IcDialogAlert).SetTitle("Error").SetPositiveButton("OK", (sender2, e2) => { }).Create().Show();
									mc.surface.ZoomAll((int)(mc.fview.Width*0.95f),(int)(mc.fview.Height*0.95f));
									mc.surface.ZoomAll((int)(mc.fview.Width*0.95f),(int)(mc.fview.Height*0.95f));	
								});
							});													
						}
					}
					catch (Exception e){
						new AlertDialog.Builder(this.Context)
							.SetMessage(e.ToString())
							.SetIcon(Android.Resource.Drawable.IcDialogAlert)
							.SetTitle("Error")
							.SetPositiveButton("OK", (sender2, e2) => {
								return;
							})
							.Create().Show();
					}
				});
				
				row.Gravity = Android.Views.GravityFlags.CenterVertical | Android.Views.GravityFlags.Left;
				
			}
		}
	}
}
