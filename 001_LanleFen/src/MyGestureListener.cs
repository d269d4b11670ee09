using Android.Content;
using Android.Views;
using PortableInterfaces;
using PortableInterfaces.Enums.GraphicObjects;
using AlertDialog = AndroidX.AppCompat.App.AlertDialog;

namespace LanleFen
{
	/// <summary>
	/// Gesture listener of both flowsheet views. A long press on an object opens its context
	/// menu when the "Use Context Menu for Object Editing" setting is on; otherwise the bottom
	/// panel does the job and the long press does nothing.
	/// </summary>
	public class MyGestureListener : GestureDetector.SimpleOnGestureListener
	{
		View _view;
		IFlowsheet _flowsheet;

		public MyGestureListener(View view, IFlowsheet fs) : base()
		{
			_view = view;
			_flowsheet = fs;
		}

		public override void OnLongPress(MotionEvent e)
		{
			base.OnLongPress(e);

			var ctx = _view.Context;
			if (_flowsheet == null || !ctx.GetSharedPreferences("prefs.txt", FileCreationMode.Private).GetBoolean("ShowContextMenu", false)) return;

			// The press that started this gesture already went to the surface, which selected
			// the object under the finger.
			var surface = (PortableFlowsheetDrawing.GraphicsSurface)_flowsheet.GetSurface();
			var selected = surface.SelectedObject;
			if (selected == null) return;

			var builder = new AlertDialog.Builder(ctx);
			if (selected.ObjectType == ObjectType.Table || selected.ObjectType == ObjectType.Text)
			{
				var menu = new CtxMenuViewTableAndText(ctx, _flowsheet);
				builder.SetView(menu);
				var dialog = builder.Create();
				menu.dialog = dialog;
				dialog.Show();
			}
			else if (_flowsheet.GetSelectedFlowsheetSimulationObject("") != null)
			{
				var menu = new CtxMenuView(ctx, _flowsheet);
				builder.SetView(menu);
				var dialog = builder.Create();
				menu.dialog = dialog;
				dialog.Show();
			}
		}
	}
}
