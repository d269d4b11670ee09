/*
 * Builds the context menu for a selected table or text object on the flowsheet's drawing surface.
 * It labels the object by type and wires a properties button and a delete button. The surface is
 * fetched once in Initialize, but its selected object is read again each time a button is clicked.
 * Without a flowsheet nothing is inflated and the view stays empty.
 */
using System;
using Android.Content;
using Android.Widget;
using Android.Views;
using AndroidX.AppCompat.App;
using Android.App;
using AlertDialog = AndroidX.AppCompat.App.AlertDialog;

using PortableInterfaces;
using PortableInterfaces.Enums;
using PortableInterfaces.Enums.GraphicObjects;
using PortableFlowsheetDrawing;

using PortableDTL.DTL.SimulationObjects.Streams;

namespace LanleFen
{
	public class CtxMenuViewTableAndText : LinearLayout
	{
		/// <summary>
		/// Host dialog, which this class never assigns; both buttons close it first when it is not
		/// null.
		/// </summary>
		public Dialog dialog;
		public IFlowsheet flowsheet;

		public CtxMenuViewTableAndText (Context context) : base (context)
		{
			Initialize();
		}

		public CtxMenuViewTableAndText(Context context, IFlowsheet fs) : base(context)
		{
			this.flowsheet = fs;

			Initialize();
		}

		private void Initialize () {
			// The one-argument constructor always ends here, leaving the view with no child layout
			// and no buttons.
			if (this.flowsheet == null) return;

			var view = View.Inflate(this.Context, Resource.Layout.layout_ctx_menu_tnt, null);

			AddView (view);

			var lbltype = FindViewById<TextView> (Resource.Id.txtCtxTAT);
			// The cast assumes the flowsheet's surface is a GraphicsSurface; any other type throws
			// InvalidCastException.
			var surface = (GraphicsSurface)this.flowsheet.GetSurface();
			// Only ObjectType.Table gets the property table label; every other selected type, not
			// just text, is labelled as a text object.
			if (surface.SelectedObject.ObjectType == PortableInterfaces.Enums.GraphicObjects.ObjectType.Table) {
				lbltype.Text = "Property Table";
			} else {
				lbltype.Text = "Text Object";
			}
		
			Button optProps = FindViewById<Button> (Resource.Id.btnOptProps);
			Button optDelete= FindViewById<Button>(Resource.Id.btnOptDelete);

			optProps.Click += ((sender, e) => {
				if (dialog != null) {
					dialog.Dismiss();
				}
				var builder = new AlertDialog.Builder (this.Context);
				// Table editing takes the whole flowsheet, while text editing takes only the
				// selected graphic object.
				if (surface.SelectedObject.ObjectType == ObjectType.Table) {
					builder.SetView(new EditTableObjView(this.Context, this.flowsheet));
				} else {
					builder.SetView(new EditTextObjView(this.Context, surface.SelectedObject));
				}
				builder.Create().Show();	
			});

			optDelete.Click += ((sender, e) => {
				if (dialog != null) {
					dialog.Dismiss();
				}	
				var builder = new AlertDialog.Builder (this.Context);
				builder.SetMessage("Are you sure you want to remove this object from the flowsheet?");
				builder.SetIcon(Resource.Drawable.delete);
				builder.SetTitle("Remove Object?");
				builder.SetNegativeButton("No", (s0, e0) => {});
				// Failures during removal are caught and reported in a long toast with the
				// exception message instead of propagating.
				builder.SetPositiveButton("Yes", (s0, e0) => {
					try
					{
						flowsheet.DeleteSelectedObject(this, new EventArgs(), surface.SelectedObject, false, false);
						Toast.MakeText(this.Context, "Object removed successfully.", ToastLength.Short).Show();
					}
					catch (Exception ex)
					{
						Toast.MakeText(this.Context, "Error removing object from the flowsheet: " + ex.Message.ToString(), ToastLength.Long).Show();
					}
				});
				builder.Create().Show();
			});

		}

	}
}
