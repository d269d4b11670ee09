/*
 * Hosts a flowsheet drawing in a SkiaSharp GL surface view and turns Android touch, pinch,
 * double-tap and drag-and-drop input into calls on the shared GraphicsSurface. The view holds the
 * flowsheet and its surface, and Initialize2 wires every detector and event handler to them. Touch
 * positions are shifted by the view's own position before they reach the surface, and drops are
 * divided by the current zoom. The static AddObject maps a palette name to an object type and is
 * reused outside this view. The scale listener changes the zoom and offset of the same surface the
 * touch handler draws on.
 */
using System;
using Android.Content;
using Android.Content.Res;
using Android.Graphics;
using Android.Util;
using Android.Views;
using SkiaSharp;
using SkiaSharp.Views;

namespace LanleFen
{

	/// <summary>
	/// Invalidate is called after each input change so the GL surface redraws the updated drawing.
	/// </summary>
	public class FlowsheetDrawingViewGL : SKGLSurfaceView
	{

		/// <summary>
		/// Last touch position in view-relative pixels, refreshed on Down, PointerUp and Move.
		/// </summary>
		private float _lastTouchX;
		private float _lastTouchY;
		/// <summary>
		/// Id of the pointer whose movement drives InputMove; -1 until the first Down.
		/// </summary>
		private int _activePointerId = -1;

		/// <summary>
		/// Drawing surface taken from fsheet; when it is null, Initialize2 wires nothing.
		/// </summary>
		public PortableFlowsheetDrawing.GraphicsSurface fsurface = null;
		public PortableInterfaces.IFlowsheet fsheet = null;

		private ScaleGestureDetector _scaleDetector;
		private GestureDetector _gestureDetector;

		/// <summary>
		/// This constructor leaves fsurface null, so Initialize2 returns at once and no gesture or
		/// drag handlers are attached.
		/// </summary>
		public FlowsheetDrawingViewGL(Context context, IAttributeSet attrs) : base(context, attrs)
		{

			Initialize2();

		}

		/// <summary>
		/// The surface must be set before Initialize2 runs, because Initialize2 stops early when
		/// fsurface is null.
		/// </summary>
		public FlowsheetDrawingViewGL(Context context, PortableInterfaces.IFlowsheet fs) : base(context)
		{

			this.fsheet = fs;
			this.fsurface = (PortableFlowsheetDrawing.GraphicsSurface)fs.GetSurface();

			Initialize2();
		}


		private void Initialize2()
		{
			if (fsurface == null) return;

			// Hands the same surface to renderer so drawing and input act on one object.
			renderer.fsurface = fsurface;

			_scaleDetector = new ScaleGestureDetector(Context, new MyScaleListenerGL(this));
			_gestureDetector = new GestureDetector(Context, new MyGestureListener(this, fsheet));

			// Starting zoom equals the display's scaled density, so drawing units map to
			// density-scaled pixels.
			fsurface.Zoom = Resources.DisplayMetrics.ScaledDensity;

			// A double tap fits the whole drawing to the current view size.
			_gestureDetector.DoubleTap += (sender, e) =>
			{
				fsurface.ZoomAll(Width, Height);
				Invalidate();
			};

			// Every touch event goes to both detectors first, so pinch and double tap are seen
			// even when the switch below ignores the action.
			Touch += ((object sender, TouchEventArgs e) =>
			{

				_scaleDetector.OnTouchEvent(e.Event);

				_gestureDetector.OnTouchEvent(e.Event);

				// Only Down, PointerUp, Up and Move are handled, and any other action just
				// triggers the redraw below.
				switch (e.Event.Action & e.Event.ActionMasked)
				{
					case MotionEventActions.Down:
						{
							// The coordinates are cast to int before the subtraction, so
							// fractional pixels are dropped from both the touch and the view
							// offset.
							_lastTouchX = (int)e.Event.GetX() - (int)this.GetX();
							_lastTouchY = (int)e.Event.GetY() - (int)this.GetY();
							_activePointerId = e.Event.GetPointerId(0);
							fsurface.InputPress((int)this._lastTouchX, (int)this._lastTouchY);
							break;
						}
					case MotionEventActions.PointerUp:
						{
							// Pulls the index of the lifting pointer out of the action bits, using
							// the index mask and shift.
							int pointerindex = (int)(e.Event.Action & MotionEventActions.PointerIndexMask) >> (int)MotionEventActions.PointerIndexShift;
							if (e.Event.GetPointerId(pointerindex) == _activePointerId)
							{
								// When the tracked pointer lifts, tracking moves to the other
								// finger. If index 0 lifted, index 1 takes over; otherwise index 0
								// does.
								int newPointerIndex = (pointerindex == 0 ? 1 : 0);
								_lastTouchX = e.Event.GetX(newPointerIndex);
								_lastTouchY = e.Event.GetY(newPointerIndex);
								_activePointerId = e.Event.GetPointerId(newPointerIndex);
							}
							fsurface.InputRelease();
							break;
						}
					case MotionEventActions.Up:
						{
							// After the last finger lifts, the id of pointer 0 is kept for the
							// next gesture.
							_activePointerId = e.Event.GetPointerId(0);
							fsurface.InputRelease();
							break;
						}
					case MotionEventActions.Move:
						{

							// The pointer index is looked up by id on each Move because indices
							// can change as fingers go down and up.
							int pointerIndex = e.Event.FindPointerIndex(this._activePointerId);

							float x = e.Event.GetX(pointerIndex);
							float y = e.Event.GetY(pointerIndex);

							// Skipping InputMove while a pinch runs keeps a zoom from also
							// dragging objects.
							if (!_scaleDetector.IsInProgress)
							{
								_lastTouchX = (int)e.Event.GetX(pointerIndex) - (int)this.GetX();
								_lastTouchY = (int)e.Event.GetY(pointerIndex) - (int)this.GetY();
								fsurface.InputMove((int)this._lastTouchX, (int)this._lastTouchY);
							}

							// The last position is stored even during a pinch, so a later move
							// continues from the current finger position.
							_lastTouchX = x - (int)this.GetX();
							_lastTouchY = y - (int)this.GetY();

							break;
						}
				}
				// Redraw after every touch event, whichever action it was.
				Invalidate();

			});

			// Drag events carry palette items dropped onto the drawing.
			Drag += HandleDrag;

		}

		/// <summary>
		/// Started and Ended are marked handled so the view keeps receiving the drag and can accept
		/// the drop.
		/// </summary>
		protected void HandleDrag(object sender, View.DragEventArgs e)
		{

			switch (e.Event.Action)
			{
				case DragAction.Started:
					e.Handled = true;
					break;

				case DragAction.Drop:

					e.Handled = true;

					// The first clip item's text is the object name that AddObject matches.
					string objtype = e.Event.ClipData.GetItemAt(0).Text;

					// Screen position is divided by zoom to give drawing coordinates. For example,
					// at zoom 2 a drop at (300, 100) places the object at (150, 50).
					AddObject(objtype, (int)(e.Event.GetX() / fsurface.Zoom), (int)(e.Event.GetY() / fsurface.Zoom));

					break;

				case DragAction.Ended:
					e.Handled = true;
					break;

				case DragAction.Location:
					break;
				default:
					break;
			}

		}

		/// <summary>
		/// Adds the object to this view's flowsheet and then redraws.
		/// </summary>
		public void AddObject(string objtname, int x, int y)
		{
			AddObject(fsheet, objtname, x, y);
			this.Invalidate();
		}

		/// <summary>
		/// Adds the item named objtname to fsheet at drawing coordinates x, y. Shared by both
		/// flowsheet renderers.
		/// </summary>
		public static void AddObject(PortableInterfaces.IFlowsheet fsheet, string objtname, int x, int y)
		{

			int count = fsheet.SimulationObjects.Count;

			var gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.GO_Invalid;

			// Names not listed here stay GO_Invalid, and only Text and Property Table are handled
			// after that.
			switch (objtname)
			{
				case "Material Stream":
					gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.MaterialStream;
					break;
				case "Energy Stream":
					gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.EnergyStream;
					break;
				case "Vessel":
					gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.Vessel;
					break;
				case "Mixer":
					gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.Mixer;
					break;
				case "Splitter":
					gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.Splitter;
					break;
				case "Pump":
					gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.Pump;
					break;
				case "Valve":
					gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.Valve;
					break;
				case "Heat Exchanger":
					gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.HeatExchanger;
					break;
				case "Heater/Cooler":
					gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.Heater;
					break;
				case "Compressor/Expander":
					gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.Expander;
					break;
				case "Recycle":
					gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.Recycle;
					break;
				case "Shortcut Column":
					gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.ShortcutColumn;
					break;
				case "Compound Separator":
					gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.OT_Separator;
					break;
				case "Conversion Reactor":
					gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.ConversionReactor;
					break;
				case "Equilibrium Reactor":
					gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.EquilibriumReactor;
					break;
				case "Gibbs Reactor":
					gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.GibbsReactor;
					break;
				case "CSTR":
					gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.CSTR;
					break;
				case "PFR":
					gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.PFR;
					break;
				case "Distillation Column":
					gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.DistillationColumn;
					break;
				case "Absorption Column":
					gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.AbsorptionColumn;
					break;
				case "Pipe Segment":
					gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.Pipe;
					break;
				case "Adjust":
					gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.OT_Adjust;
					break;
				case "Solids Separator":
					gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.SolidSeparator;
					break;
				default:
					gObjType = PortableInterfaces.Enums.GraphicObjects.ObjectType.GO_Invalid;
					break;
			}

			// Text and Property Table are graphics, not simulation objects, so they go straight to
			// AddGraphicObject. Any other unknown name adds nothing.
			if (gObjType == PortableInterfaces.Enums.GraphicObjects.ObjectType.GO_Invalid)
			{
				if (objtname == "Text")
				{
					var g = new PortableFlowsheetDrawing.GraphicObjects.TextGraphic(x, y, "TEXT");
					// Each graphic gets a new GUID string as its name.
					g.Name = Guid.NewGuid().ToString();
					fsheet.AddGraphicObject(g);
				}
				else if (objtname == "Property Table")
				{
					var g = new PortableFlowsheetDrawing.GraphicObjects.TableGraphic(x, y);
					g.Name = Guid.NewGuid().ToString();
					// The table graphic is given the flowsheet it belongs to.
					g.Flowsheet = fsheet;
					fsheet.AddGraphicObject(g);
				}
			}
			else
			{
				// Known types are created by the flowsheet at (x, y).
				fsheet.AddObject(gObjType, x, y, "");
			}

		}
	}

	/// <summary>
	/// Pinch handler that changes the zoom and offset of the view's surface.
	/// </summary>
	class MyScaleListenerGL : ScaleGestureDetector.SimpleOnScaleGestureListener
	{
		FlowsheetDrawingViewGL _fview;
		public MyScaleListenerGL(View view) : base()
		{
			_fview = (FlowsheetDrawingViewGL)view;
		}
		/// <summary>
		/// The zoom grows by the scale factor, and the offset shifts by the change in span divided
		/// by the new zoom. For example, at zoom 1 with factor 1.25, the zoom becomes 1.25. A span
		/// that goes from 200 to 250 then gives deltax = -50 / 1.25 = -40.
		/// </summary>
		public override bool OnScale(ScaleGestureDetector detector)
		{
			try
			{
				_fview.fsurface.Zoom *= detector.ScaleFactor;
				float deltax;
				deltax = (-detector.CurrentSpanX + detector.PreviousSpanX) / _fview.fsurface.Zoom;
				float deltay;
				deltay = (-detector.CurrentSpanY + detector.PreviousSpanY) / _fview.fsurface.Zoom;
				_fview.fsurface.OffsetAll((int)deltax, (int)deltay);
				_fview.Invalidate();
			}
			catch (Exception)
			{
				// Any exception in the update ends this scale step with false instead of letting
				// it escape.
				return false;
			}
			return true;
		}
	}

}
