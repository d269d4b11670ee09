/*
 * Builds the context menu for the flowsheet's selected simulation object. It inflates a layout,
 * shows the object's tag and display name, and wires five buttons that open dialogs for
 * connections, input properties, results, a debug report or removal. Each handler first closes the
 * host dialog in the public dialog field if one is set, then asks the flowsheet for the current
 * selection again rather than keeping a stored reference. The connections, properties and delete
 * handlers call CheckStatus on the flowsheet afterwards.
 */
using System;
using System.Linq;
using Android.Content;
using Android.Util;
using Android.Widget;
using Android.Views;
using AndroidX.AppCompat.App;
using Android.App;
using AlertDialog = AndroidX.AppCompat.App.AlertDialog;

using PortableInterfaces;
using PortableFlowsheetDrawing;
using PortableInterfaces.Enums;
using PortableInterfaces.Enums.GraphicObjects;
using PortableDTL.DTL.SimulationObjects.Streams;

namespace LanleFen
{
	public class CtxMenuView : LinearLayout
	{
		/// <summary>
		/// Host dialog, which this class never assigns; each button closes it before opening its
		/// own dialog, and a null value is skipped.
		/// </summary>
		public Dialog dialog;
		public IFlowsheet flowsheet;

		public CtxMenuView (Context context) : base (context)
		{
			Initialize();
		}

		public CtxMenuView (Context context, IAttributeSet attrs) :
			base (context, attrs)
		{
			Initialize();
		}

		public CtxMenuView (Context context, IAttributeSet attrs, int defStyle) :
			base (context, attrs, defStyle)
		{
			Initialize();
		}

		/// <summary>
		/// The flowsheet must be set before Initialize runs, because Initialize reads it; the other
		/// constructors leave it null.
		/// </summary>
		public CtxMenuView(Context context, IFlowsheet fs) : base(context)
		{
			this.flowsheet = fs;

			Initialize();
		}

		private void Initialize () {

			var view = View.Inflate(this.Context, Resource.Layout.layout_ctx_menu, null);

			AddView (view);

			// The labels and click handlers are set only when a flowsheet is given and a simulation
			// object is selected. Otherwise the inflated layout is shown with empty labels and
			// buttons that do nothing.
			if (this.flowsheet?.GetSelectedFlowsheetSimulationObject("") != null) {

				FindViewById<TextView> (Resource.Id.txtCtxObjTag).Text = this.flowsheet.GetSelectedFlowsheetSimulationObject("").GraphicObject.Tag;
				FindViewById<TextView> (Resource.Id.txtCtxObjType).Text = this.flowsheet.GetSelectedFlowsheetSimulationObject("").GetDisplayName();

				Button optConns = FindViewById<Button> (Resource.Id.btnOptConns);
				Button optProps = FindViewById<Button> (Resource.Id.btnOptProps);
				Button optResults = FindViewById<Button> (Resource.Id.btnOptResults);
				Button optDebug = FindViewById<Button> (Resource.Id.btnOptDebug);
				Button optDelete = FindViewById<Button> (Resource.Id.btnOptDelete);

				// Material streams get no connections button, so that option is hidden from the
				// layout.
				if (this.flowsheet.GetSelectedFlowsheetSimulationObject("").GraphicObject.ObjectType == ObjectType.MaterialStream) {
					optConns.Visibility = ViewStates.Gone;
				}

				optConns.Click += ((sender, e) => {
					if (dialog != null) {
						dialog.Dismiss();
					}
					var builder = new AlertDialog.Builder (this.Context);
					builder.SetView(new ConnectionsView(this.Context, this.flowsheet.GetSelectedFlowsheetSimulationObject("")));
					builder.Create().Show();
					// Show does not block, so CheckStatus runs as soon as the dialog appears, not
					// after the user closes it.
					this.flowsheet.CheckStatus();
				});

				optProps.Click += ((sender, e) => {
					if (dialog != null) {
						dialog.Dismiss();
					}
					var builder = new AlertDialog.Builder (this.Context);
					// Material streams use their own input view; every other object type shares
					// the generic one.
					if (this.flowsheet.GetSelectedFlowsheetSimulationObject("") is MaterialStream) {
						builder.SetView(new InputPropertiesMaterialStreamView(this.Context, this.flowsheet.GetSelectedFlowsheetSimulationObject("")));
					} else {
						builder.SetView(new InputPropertiesView(this.Context, this.flowsheet.GetSelectedFlowsheetSimulationObject("")));
					}
					builder.Create().Show();			
					this.flowsheet.CheckStatus();
				});

				optResults.Click += ((sender, e) => {
					if (dialog != null) {
						dialog.Dismiss();
					}
					var builder = new AlertDialog.Builder (this.Context);
					builder.SetView(new ResultsView(this.Context, this.flowsheet.GetSelectedFlowsheetSimulationObject("")));
					builder.Create().Show();	
				});

				optDebug.Click += ((sender, e) => {
					if (dialog != null) {
						dialog.Dismiss();
					}	
					// A fresh cancellation source is stored in the global settings before the
					// report is built.
					PortableGlobalSettings.Settings.TaskCancellationTokenSource = new System.Threading.CancellationTokenSource();

					// The cast throws InvalidCastException if the selected object does not derive
					// from SimulationObjects_BaseClass.
					var myobj = (PortableDTL.SimulationObjects_BaseClass)this.flowsheet.GetSelectedFlowsheetSimulationObject("");
					// Building the report changes the object: it is given the first property
					// package in the flowsheet's collection, stability test severity 0, and key
					// compounds taken from the keys of every selected compound, so keys A and B
					// give the array {A, B}.
					if (this.flowsheet.PropertyPackages.Count > 0) {
						myobj.PropertyPackage = (PortableDTL.DTL.SimulationObjects.PropertyPackages.PropertyPackage)this.flowsheet.PropertyPackages.Values.First();
						myobj.PropertyPackage.StabilityTestSeverity = 0;
						myobj.PropertyPackage.StabilityTestKeyCompounds = this.flowsheet.SelectedCompounds.Select(x => x.Key).ToArray();
						// Reactors also get "DefaultSet" as both their reaction set ID and name
						// before the report is built.
						if (myobj is PortableDTL.Reactors.Reactor) {
							((PortableDTL.Reactors.Reactor)myobj).ReactionSetID = "DefaultSet";
							((PortableDTL.Reactors.Reactor)myobj).ReactionSetName = "DefaultSet";
						}
						var builder = new AlertDialog.Builder (this.Context);
						builder.SetMessage(myobj.GetDebugReport());
						builder.SetTitle("Debug Information: "+this.flowsheet.GetSelectedFlowsheetSimulationObject("").GraphicObject.Tag);
						builder.SetPositiveButton("Close", (s0, e0) => {});
						builder.Create().Show();
					} else {
						var builder = new AlertDialog.Builder (this.Context);
						builder.SetMessage("Please add and setup at least one Property Package to continue.");
						builder.SetTitle("Error");
						builder.SetPositiveButton("Close", (s0, e0) => {});
						builder.Create().Show();
					}
						
				});

				optDelete.Click += ((sender, e) => {
					if (dialog != null) {
						dialog.Dismiss();
					}	
					var builder = new AlertDialog.Builder (this.Context);
					builder.SetMessage("Are you sure you want to remove this object from the flowsheet?");
					builder.SetIcon(Resource.Drawable.delete);
					builder.SetTitle("Remove "+this.flowsheet.GetSelectedFlowsheetSimulationObject("").GraphicObject.Tag+"?");
					builder.SetNegativeButton("No", (s0, e0) => {});
					builder.SetPositiveButton("Yes", (s0, e0) => {
						// Any exception from removal is caught and shown as a long toast with its
						// message, and CheckStatus runs in both the success and failure cases.
						try
						{
							flowsheet.DeleteSelectedObject(this, new EventArgs(), this.flowsheet.GetSelectedFlowsheetSimulationObject("").GraphicObject, false, false);
							Toast.MakeText(this.Context, "Object removed successfully.", ToastLength.Short).Show();
						}
						catch (Exception ex)
						{
							Toast.MakeText(this.Context, "Error removing object from the flowsheet: " + ex.Message.ToString(), ToastLength.Long).Show();
						}
						this.flowsheet.CheckStatus();
					});
					builder.Create().Show();
				});
							
			}

		}

	}
}
