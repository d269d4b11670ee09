using System;
using Android.Content;
using Android.Util;
using Android.Views;
using SkiaSharp.Views;

namespace LanleFen
{

	/// <summary>
	/// Flowsheet canvas drawn in software, the default renderer. It handles input like
	/// FlowsheetDrawingViewGL: touches go to the surface as press, move and release, pinch zooms,
	/// double tap fits the whole drawing and dropped palette items are added at the drop point.
	/// </summary>
	public class FlowsheetDrawingView : SKCanvasView
	{

		private int _activePointerId = -1;

		public PortableFlowsheetDrawing.GraphicsSurface fsurface = null;
		public PortableInterfaces.IFlowsheet fsheet = null;

		private ScaleGestureDetector _scaleDetector;
		private GestureDetector _gestureDetector;

		public FlowsheetDrawingView(Context context, IAttributeSet attrs) : base(context, attrs)
		{
			// Built from XML there is no flowsheet yet, so only drawing is set up; input needs
			// fsurface and fsheet.
		}

		public FlowsheetDrawingView(Context context, PortableInterfaces.IFlowsheet fs) : base(context)
		{
			fsheet = fs;
			fsurface = (PortableFlowsheetDrawing.GraphicsSurface)fs.GetSurface();
			Initialize();
		}

		private void Initialize()
		{

			_scaleDetector = new ScaleGestureDetector(Context, new MyScaleListener(this));
			_gestureDetector = new GestureDetector(Context, new MyGestureListener(this, fsheet));

			// One drawing unit covers ScaledDensity pixels at the start, as in the GL view.
			fsurface.Zoom = Resources.DisplayMetrics.ScaledDensity;

			_gestureDetector.DoubleTap += (sender, e) =>
			{
				fsurface.ZoomAll(Width, Height);
				Invalidate();
			};

			Touch += (sender, e) =>
			{
				_scaleDetector.OnTouchEvent(e.Event);
				_gestureDetector.OnTouchEvent(e.Event);

				switch (e.Event.Action & e.Event.ActionMasked)
				{
					case MotionEventActions.Down:
						_activePointerId = e.Event.GetPointerId(0);
						fsurface.InputPress((int)(e.Event.GetX() - GetX()), (int)(e.Event.GetY() - GetY()));
						break;
					case MotionEventActions.PointerUp:
						{
							// When the tracked finger lifts, tracking moves to another finger.
							int pointerindex = (int)(e.Event.Action & MotionEventActions.PointerIndexMask) >> (int)MotionEventActions.PointerIndexShift;
							if (e.Event.GetPointerId(pointerindex) == _activePointerId)
							{
								_activePointerId = e.Event.GetPointerId(pointerindex == 0 ? 1 : 0);
							}
							fsurface.InputRelease();
							break;
						}
					case MotionEventActions.Up:
						_activePointerId = e.Event.GetPointerId(0);
						fsurface.InputRelease();
						break;
					case MotionEventActions.Move:
						{
							int pointerIndex = e.Event.FindPointerIndex(_activePointerId);
							// A pinch zooms only; it does not drag the selected object.
							if (pointerIndex >= 0 && !_scaleDetector.IsInProgress)
							{
								fsurface.InputMove((int)(e.Event.GetX(pointerIndex) - GetX()), (int)(e.Event.GetY(pointerIndex) - GetY()));
							}
							break;
						}
				}
				Invalidate();
			};

			Drag += HandleDrag;

		}

		protected void HandleDrag(object sender, View.DragEventArgs e)
		{
			switch (e.Event.Action)
			{
				case DragAction.Started:
				case DragAction.Ended:
					e.Handled = true;
					break;
				case DragAction.Drop:
					e.Handled = true;
					// The clip text is the palette name; pixels over zoom give drawing units.
					AddObject(e.Event.ClipData.GetItemAt(0).Text, (int)(e.Event.GetX() / fsurface.Zoom), (int)(e.Event.GetY() / fsurface.Zoom));
					break;
			}
		}

		/// <summary>
		/// Adds the item named objtname at drawing coordinates x, y (the names of
		/// FlowsheetDrawingViewGL.AddObject) and redraws.
		/// </summary>
		public void AddObject(string objtname, int x, int y)
		{
			FlowsheetDrawingViewGL.AddObject(fsheet, objtname, x, y);
			Invalidate();
		}

		protected override void OnPaintSurface(SKPaintSurfaceEventArgs e)
		{
			base.OnPaintSurface(e);
			if (fsurface != null)
			{
				fsurface.UpdateCanvas(e.Surface.Canvas);
			}
		}
	}

	/// <summary>
	/// Pinch handler of the software view: scales the zoom and shifts the drawing by the change
	/// in finger span, as MyScaleListenerGL does for the GL view.
	/// </summary>
	class MyScaleListener : ScaleGestureDetector.SimpleOnScaleGestureListener
	{
		FlowsheetDrawingView _fview;
		public MyScaleListener(FlowsheetDrawingView view) : base()
		{
			_fview = view;
		}
		public override bool OnScale(ScaleGestureDetector detector)
		{
			try
			{
				_fview.fsurface.Zoom *= detector.ScaleFactor;
				float deltax = (-detector.CurrentSpanX + detector.PreviousSpanX) / _fview.fsurface.Zoom;
				float deltay = (-detector.CurrentSpanY + detector.PreviousSpanY) / _fview.fsurface.Zoom;
				_fview.fsurface.OffsetAll((int)deltax, (int)deltay);
				_fview.Invalidate();
			}
			catch (Exception)
			{
				return false;
			}
			return true;
		}
	}

}
