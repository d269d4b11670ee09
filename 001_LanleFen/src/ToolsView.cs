/*
 * Hub panel whose five buttons each open an AlertDialog holding a different tool view, each built
 * on click from the same flowsheet.
 */
using Android.Views;
using Android.Widget;
using Android.Util;
using Android.Content;
using PortableInterfaces;
using AndroidX.AppCompat.App;

namespace LanleFen
{
	public class ToolsView : LinearLayout
	{
		
		/// <summary>
		/// Passed to every tool view; null when built by the layout-inflation constructors.
		/// </summary>
		public IFlowsheet flowsheet;
		
		public ToolsView (Context context) : base (context)
		{
			this.Initialize ();
		}

		public ToolsView (Context context, IAttributeSet attrs) : base (context, attrs)
		{
			this.Initialize ();
		}

		public ToolsView (Context context, IAttributeSet attrs, int defStyle) : base (context, attrs, defStyle)
		{
			this.Initialize ();
		}
		
		public ToolsView (Context context, IFlowsheet fs) : base (context)
		{
			this.flowsheet = fs;
			this.Initialize ();
		}
		
		void Initialize ()
		{
			this.AddView (View.Inflate (this.Context, Resource.Layout.tools, null));
			// A new tool view and dialog are built on each click rather than reused, so each view
			// starts from the flowsheet as it is at that moment.
			this.FindViewById<Button>(Resource.Id.btnSensAnalysis).Click += (sender, e) => {
				var builder = new AlertDialog.Builder(Context);
				builder.SetView(new SensAnalysisView(Context, flowsheet));
				builder.Create().Show();
			};
			this.FindViewById<Button>(Resource.Id.btnExDataRegression).Click += (sender, e) => {
				var builder = new AlertDialog.Builder(Context);
				builder.SetView(new BulkC7PCharacterization(Context, flowsheet));
				builder.Create().Show();
			};
			this.FindViewById<Button>(Resource.Id.btnDistCurvePCharacterization).Click += (sender, e) => {
				var builder = new AlertDialog.Builder(Context);
				builder.SetView(new DIstCurvePCharacterization(Context, flowsheet));
				builder.Create().Show();
			};
			this.FindViewById<Button>(Resource.Id.btnCalcs).Click += (sender, e) => {
				var builder = new AlertDialog.Builder(Context);
				builder.SetView(new CalculatorView(Context, flowsheet));
				builder.Create().Show();
			};
			this.FindViewById<Button>(Resource.Id.btnOptimizer).Click += (sender, e) => {
				var builder = new AlertDialog.Builder(Context);
				builder.SetView(new OptimizerView(Context, flowsheet));
				builder.Create().Show();
			};
		}
	}
}
