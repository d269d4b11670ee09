// Phone stand-in: Android.Views (View, ViewGroup, events, MotionEvent, gestures, inflater, Window).
using System;
using System.Collections.Generic;
using System.Linq;
using Android.App;
using Android.Content;
using Android.Content.Res;
using Android.Graphics;
using Android.Util;

namespace Android.Views
{
    public enum ViewStates
    {
        Visible = 0,
        Invisible = 4,
        Gone = 8,
    }

    [Flags]
    public enum GravityFlags
    {
        NoGravity = 0,
        CenterHorizontal = 1,
        Left = 3,
        Right = 5,
        CenterVertical = 16,
        Center = 17,
        Top = 48,
        Bottom = 80,
    }

    public enum WindowFeatures
    {
        NoTitle = 1,
    }

    [Flags]
    public enum WindowManagerFlags
    {
        TranslucentStatus = 67108864,
        DrawsSystemBarBackgrounds = int.MinValue,
    }

    public class Window : Java.Lang.Object
    {
        /// <summary>
        /// The three window calls do nothing here; on Android they change the window's flags and
        /// the status bar colour.
        /// </summary>
        public void ClearFlags(WindowManagerFlags flags)
        {
        }

        public void AddFlags(WindowManagerFlags flags)
        {
        }

        public void SetStatusBarColor(Color color)
        {
        }
    }

    public class WindowManagerLayoutParams : ViewGroup.LayoutParams
    {
        public WindowManagerLayoutParams() : base(MatchParent, MatchParent)
        {
        }
    }

    public static class ViewConfiguration
    {
        public static int LongPressTimeout => 500;
    }

    public interface IViewParent
    {
    }

    public class View : Java.Lang.Object
    {
        private ViewStates visibility = ViewStates.Visible;
        private bool windowRoot;
        private int minWidth;
        private int minHeight;

        public View(Context context)
        {
            Context = context;
        }

        public View(Context context, IAttributeSet attrs) : this(context)
        {
        }

        public View(Context context, IAttributeSet attrs, int defStyleAttr) : this(context)
        {
        }

        public Context Context { get; }

        public Resources Resources => Context.Resources;

        public int Id { get; set; } = -1;

        public Java.Lang.Object Tag { get; set; }

        public bool Enabled { get; set; } = true;

        public float Alpha { get; set; } = 1f;

        public bool FocusableInTouchMode { get; set; }

        public bool Clickable { get; set; }

        public bool LongClickable { get; set; }

        public bool DrawingCacheEnabled { get; set; }

        public bool VerticalScrollBarEnabled { get; set; } = true;

        public bool ScrollbarFadingEnabled { get; set; } = true;

        public Color BackgroundColor { get; private set; } = Color.Transparent;

        public ViewGroup.LayoutParams LayoutParameters { get; set; }

        public IViewParent Parent { get; internal set; }

        /// <summary>Stand-in: how many times Invalidate was called.</summary>
        public int InvalidateCount { get; private set; }

        public ViewStates Visibility
        {
            get => visibility;
            set
            {
                if (visibility == value) return;
                visibility = value;
                if (IsAttachedToWindow) DispatchVisibilityChanged(this, value);
            }
        }

        /// <summary>True when the view and all its ancestors are Visible.</summary>
        public bool IsShown => visibility == ViewStates.Visible && (Parent is View p ? p.IsShown : windowRoot);

        public bool IsAttachedToWindow => windowRoot || (Parent is View p && p.IsAttachedToWindow);

        /// <summary>
        /// Computed on each read here; Android reports the size from its last measure and layout
        /// pass, which can differ from this simple rule.
        /// </summary>
        public int Width => IsAttachedToWindow ? Math.Max(minWidth, SizeOf(true)) : 0;

        public int Height => IsAttachedToWindow ? Math.Max(minHeight, SizeOf(false)) : 0;

        // A simple layout: a window root has the screen size; widths follow the parent; heights are
        // explicit, the parent's (match_parent) or the content's (wrap_content; 48 dp per leaf).
        private int SizeOf(bool horizontal)
        {
            if (windowRoot) return horizontal ? Phone.ScreenWidth : Phone.ScreenHeight;
            var lp = LayoutParameters;
            int spec = lp == null ? ViewGroup.LayoutParams.MatchParent : horizontal ? lp.Width : lp.Height;
            if (!horizontal && lp is Widget.LinearLayout.LayoutParams weighted && weighted.Weight > 0 && spec <= 0
                && Parent is Widget.LinearLayout column && column.Orientation == Widget.Orientation.Vertical && !column.WrapsHeight)
            {
                // A weighted row of a column shares what its fixed siblings leave.
                var shown = column.Children.Where(c => c.visibility != ViewStates.Gone).ToList();
                int fixedHeight = shown.Where(c => !(c.LayoutParameters is Widget.LinearLayout.LayoutParams p && p.Weight > 0)).Sum(c => c.HeightInWrappingParent());
                float weights = shown.Sum(c => (c.LayoutParameters as Widget.LinearLayout.LayoutParams)?.Weight ?? 0);
                return (int)Math.Max(0, (column.SizeOf(false) - fixedHeight) * weighted.Weight / weights);
            }
            if (spec == 0 && lp is Widget.LinearLayout.LayoutParams llp && llp.Weight > 0) spec = ViewGroup.LayoutParams.MatchParent;
            if (spec >= 0) return spec;
            if (!(Parent is View parent)) return 0;
            if (horizontal) return parent.SizeOf(true);
            if (spec == ViewGroup.LayoutParams.MatchParent && !parent.WrapsHeight) return parent.SizeOf(false);
            return ContentHeight();
        }

        private bool WrapsHeight => !windowRoot && LayoutParameters != null && LayoutParameters.Height == ViewGroup.LayoutParams.WrapContent;

        internal int HeightInWrappingParent()
        {
            if (visibility == ViewStates.Gone) return 0;
            int spec = LayoutParameters?.Height ?? -1;
            return spec > 0 ? spec : ContentHeight();
        }

        internal virtual int ContentHeight() => (int)(48 * Phone.Density);

        internal void AttachToWindow()
        {
            windowRoot = true;
            foreach (var v in Descendants()) v.OnVisibilityChanged(v, v.visibility);
        }

        internal void DetachFromWindow() => windowRoot = false;

        internal void DispatchVisibilityChanged(View changedView, ViewStates state)
        {
            OnVisibilityChanged(changedView, state);
            if (this is ViewGroup g)
            {
                foreach (var child in g.Children.ToList()) child.DispatchVisibilityChanged(changedView, state);
            }
        }

        protected virtual void OnVisibilityChanged(View changedView, ViewStates visibility)
        {
        }

        /// <summary>Stand-in: the view and its subtree in depth-first pre-order.</summary>
        public IEnumerable<View> Descendants()
        {
            yield return this;
            if (this is ViewGroup g)
            {
                foreach (var child in g.Children.ToList())
                {
                    foreach (var v in child.Descendants()) yield return v;
                }
            }
        }

        public static View Inflate(Context context, int resource, ViewGroup root) => LayoutInflater.FromContext(context).Inflate(resource, root);

        public T FindViewById<T>(int id) where T : View => (T)FindViewById(id);

        /// <summary>Depth-first pre-order search that includes the view itself.</summary>
        public View FindViewById(int id) => Descendants().FirstOrDefault(v => v.Id == id);

        /// <summary>
        /// Always 0 here; Android gives the view's left edge plus its translation within the
        /// parent.
        /// </summary>
        public float GetX() => 0f;

        public float GetY() => 0f;

        /// <summary>
        /// Only counted here; Android schedules a redraw of the view.
        /// </summary>
        public void Invalidate() => InvalidateCount++;

        public void SetBackgroundColor(Color color) => BackgroundColor = color;

        public void SetMinimumWidth(int minWidth) => this.minWidth = minWidth;

        public void SetMinimumHeight(int minHeight) => this.minHeight = minHeight;

        public event EventHandler Click;

        public event EventHandler<LongClickEventArgs> LongClick;

        public event EventHandler<TouchEventArgs> Touch;

        public event EventHandler<DragEventArgs> Drag;

        internal bool HasDragHandler => Drag != null;

        internal bool HasClickHandler => Click != null;

        /// <summary>Runs the Click handlers at once, whatever Enabled says.</summary>
        public bool CallOnClick()
        {
            if (Click == null) return false;
            Click(this, EventArgs.Empty);
            return true;
        }

        /// <summary>Stand-in: a user tap; ignored when the view is disabled or not shown.</summary>
        public virtual bool PerformClick()
        {
            // Android's performClick runs the click listener even on a disabled or hidden view;
            // this stub refuses both.
            if (!Enabled || !IsShown) return false;
            return CallOnClick();
        }

        /// <summary>Stand-in: a user long press; ignored when the view is disabled or not shown.</summary>
        public bool PerformLongClick()
        {
            if (!Enabled || !IsShown || LongClick == null) return false;
            var args = new LongClickEventArgs(true);
            LongClick(this, args);
            return args.Handled;
        }

        /// <summary>Stand-in: delivers a touch event to the Touch handlers.</summary>
        public bool DispatchTouch(MotionEvent e)
        {
            if (Touch == null) return false;
            var args = new TouchEventArgs(true, e);
            Touch(this, args);
            return args.Handled;
        }

        internal bool DispatchDrag(DragEvent e)
        {
            if (Drag == null) return false;
            var args = new DragEventArgs(false, e);
            Drag(this, args);
            return args.Handled;
        }

        public bool StartDragAndDrop(ClipData data, DragShadowBuilder shadowBuilder, Java.Lang.Object myLocalState, int flags)
        {
            // Shadow, local state and flags are ignored and true is always returned; Android draws
            // the shadow, hands the local state to drag events and returns false when the drag
            // cannot start.
            Phone.StartDrag(data);
            return true;
        }

        public bool StartDrag(ClipData data, DragShadowBuilder shadowBuilder, Java.Lang.Object myLocalState, int flags) =>
            StartDragAndDrop(data, shadowBuilder, myLocalState, flags);

        public virtual void Draw(Canvas canvas) => OnDraw(canvas);

        protected virtual void OnDraw(Canvas canvas)
        {
        }

        /// <summary>The view drawn into a bitmap of its size (1x1 when it has none) on its background colour.</summary>
        public Bitmap GetDrawingCache(bool autoScale)
        {
            // DrawingCacheEnabled and autoScale are ignored and a fresh bitmap is drawn on each
            // call; Android returns its cached bitmap, which is null when no cache was built.
            var bitmap = Bitmap.CreateBitmap(Math.Max(1, Width), Math.Max(1, Height), Bitmap.Config.Argb8888);
            var canvas = new Canvas(bitmap);
            canvas.DrawColor(BackgroundColor);
            Draw(canvas);
            canvas.Flush();
            return bitmap;
        }

        public class LongClickEventArgs : EventArgs
        {
            public LongClickEventArgs(bool handled)
            {
                Handled = handled;
            }

            public bool Handled { get; set; }
        }

        public class TouchEventArgs : EventArgs
        {
            public TouchEventArgs(bool handled, MotionEvent e)
            {
                Handled = handled;
                Event = e;
            }

            public bool Handled { get; set; }
            public MotionEvent Event { get; }
        }

        public class DragEventArgs : EventArgs
        {
            public DragEventArgs(bool handled, DragEvent e)
            {
                Handled = handled;
                Event = e;
            }

            public bool Handled { get; set; }
            public DragEvent Event { get; }
        }

        public class DragShadowBuilder : Java.Lang.Object
        {
            public DragShadowBuilder(View view)
            {
                View = view;
            }

            public View View { get; }
        }
    }

    public abstract class ViewGroup : View, IViewParent
    {
        internal readonly List<View> Children = new List<View>();

        protected ViewGroup(Context context) : base(context)
        {
        }

        protected ViewGroup(Context context, IAttributeSet attrs) : base(context, attrs)
        {
        }

        protected ViewGroup(Context context, IAttributeSet attrs, int defStyleAttr) : base(context, attrs, defStyleAttr)
        {
        }

        public int ChildCount => Children.Count;

        public virtual void AddView(View child) => AddView(child, -1);

        public virtual void AddView(View child, int index)
        {
            // Android throws IllegalStateException with this message; here it is
            // InvalidOperationException.
            if (child.Parent != null) throw new InvalidOperationException("The specified child already has a parent. You must call removeView() on the child's parent first.");
            // An index past the end appends here; Android throws IndexOutOfBoundsException for it,
            // and only a negative index means the end.
            if (index < 0 || index > Children.Count) Children.Add(child);
            else Children.Insert(index, child);
            child.Parent = this;
            if (IsAttachedToWindow)
            {
                foreach (var v in child.Descendants()) v.DispatchVisibilityChanged(v, v.Visibility);
            }
        }

        public void AddView(View child, LayoutParams @params)
        {
            child.LayoutParameters = @params;
            AddView(child);
        }

        /// <summary>Removes a direct child; anything else is ignored.</summary>
        public void RemoveView(View view)
        {
            if (view != null && Children.Remove(view)) view.Parent = null;
        }

        public void RemoveAllViews()
        {
            foreach (var child in Children) child.Parent = null;
            Children.Clear();
        }

        public View GetChildAt(int index) => index >= 0 && index < Children.Count ? Children[index] : null;

        internal override int ContentHeight()
        {
            var heights = Children.Select(c => c.HeightInWrappingParent());
            bool stacked = this is Widget.LinearLayout l && l.Orientation == Widget.Orientation.Vertical;
            return !Children.Any() ? 0 : stacked ? heights.Sum() : heights.Max();
        }

        public override void Draw(Canvas canvas)
        {
            base.Draw(canvas);
            foreach (var child in Children.ToList())
            {
                if (child.Visibility == ViewStates.Visible) child.Draw(canvas);
            }
        }

        public class LayoutParams : Java.Lang.Object
        {
            public const int MatchParent = -1;
            public const int WrapContent = -2;

            public LayoutParams(int width, int height)
            {
                Width = width;
                Height = height;
            }

            public int Width { get; set; }
            public int Height { get; set; }
        }

        public class MarginLayoutParams : LayoutParams
        {
            public MarginLayoutParams(int width, int height) : base(width, height)
            {
            }

            public int LeftMargin { get; set; }
            public int TopMargin { get; set; }
            public int RightMargin { get; set; }
            public int BottomMargin { get; set; }

            public void SetMargins(int left, int top, int right, int bottom)
            {
                LeftMargin = left;
                TopMargin = top;
                RightMargin = right;
                BottomMargin = bottom;
            }
        }
    }

    public enum MotionEventActions
    {
        Down = 0,
        Up = 1,
        Move = 2,
        Cancel = 3,
        Outside = 4,
        PointerDown = 5,
        PointerUp = 6,
        Mask = 255,
        PointerIndexShift = 8,
        PointerIndexMask = 65280,
    }

    public class MotionEvent : Java.Lang.Object
    {
        private readonly float[] xs;
        private readonly float[] ys;

        private MotionEvent(long downTime, long eventTime, MotionEventActions action, float[] xs, float[] ys)
        {
            DownTime = downTime;
            EventTime = eventTime;
            Action = action;
            this.xs = xs;
            this.ys = ys;
        }

        /// <summary>
        /// The meta state is dropped; Android keeps it on the event.
        /// </summary>
        public static MotionEvent Obtain(long downTime, long eventTime, MotionEventActions action, float x, float y, int metaState) =>
            new MotionEvent(downTime, eventTime, action, new[] { x }, new[] { y });

        /// <summary>Stand-in: a single-pointer event.</summary>
        public static MotionEvent Obtain(long downTime, long eventTime, MotionEventActions action, float x, float y) =>
            Obtain(downTime, eventTime, action, x, y, 0);

        /// <summary>Stand-in: a multi-pointer event; pointer ids are the indexes. Action may carry the pointer index bits.</summary>
        public static MotionEvent Obtain(long downTime, long eventTime, MotionEventActions action, float[] xs, float[] ys) =>
            new MotionEvent(downTime, eventTime, action, xs, ys);

        public long DownTime { get; }
        public long EventTime { get; }
        public MotionEventActions Action { get; }
        public MotionEventActions ActionMasked => Action & MotionEventActions.Mask;
        public int PointerCount => xs.Length;

        public float GetX() => xs[0];
        public float GetY() => ys[0];
        public float GetX(int pointerIndex) => xs[pointerIndex];
        public float GetY(int pointerIndex) => ys[pointerIndex];
        /// <summary>
        /// Ids equal indexes here; on Android a pointer keeps its id while indexes shift as other
        /// fingers go up and down.
        /// </summary>
        public int GetPointerId(int pointerIndex) => pointerIndex;
        public int FindPointerIndex(int pointerId) => pointerId >= 0 && pointerId < xs.Length ? pointerId : -1;
    }

    public enum DragAction
    {
        Started = 1,
        Location = 2,
        Drop = 3,
        Ended = 4,
        Entered = 5,
        Exited = 6,
    }

    public class DragEvent : Java.Lang.Object
    {
        private readonly float x;
        private readonly float y;

        internal DragEvent(DragAction action, ClipData clipData, float x, float y)
        {
            Action = action;
            ClipData = action == DragAction.Drop ? clipData : null;
            this.x = x;
            this.y = y;
        }

        public DragAction Action { get; }
        public ClipData ClipData { get; }
        public float GetX() => x;
        public float GetY() => y;
    }

    public class LayoutInflater : Java.Lang.Object
    {
        private readonly Context context;

        private LayoutInflater(Context context)
        {
            this.context = context;
        }

        public static LayoutInflater FromContext(Context context) => new LayoutInflater(context);

        /// <summary>Builds the layout; with a root the tree is added to it and the root is returned.</summary>
        public View Inflate(int resource, ViewGroup root) => Inflate(resource, root, root != null);

        public View Inflate(int resource, ViewGroup root, bool attachToRoot)
        {
            var view = Inflater.Inflate(context, resource);
            // Android, given a root but attachToRoot false, still takes layout params from the
            // root for the returned view; here the root is then unused.
            if (root == null || !attachToRoot) return view;
            root.AddView(view);
            return root;
        }
    }

    public class ScaleGestureDetector : Java.Lang.Object
    {
        private readonly IOnScaleGestureListener listener;

        public ScaleGestureDetector(Context context, IOnScaleGestureListener listener)
        {
            this.listener = listener;
        }

        public bool IsInProgress { get; private set; }
        public float CurrentSpanX { get; private set; }
        public float CurrentSpanY { get; private set; }
        public float PreviousSpanX { get; private set; }
        public float PreviousSpanY { get; private set; }
        public float ScaleFactor => Span(PreviousSpanX, PreviousSpanY) > 0 ? Span(CurrentSpanX, CurrentSpanY) / Span(PreviousSpanX, PreviousSpanY) : 1f;

        private static float Span(float x, float y) => (float)Math.Sqrt(x * x + y * y);

        /// <summary>A pinch is two pointers: it begins on the second finger down and scales on each move.</summary>
        public bool OnTouchEvent(MotionEvent e)
        {
            var action = e.ActionMasked;
            if (e.PointerCount >= 2)
            {
                // Only the first two pointers make the span; Android averages every pointer's
                // distance from their focal point, so three fingers or more give other values.
                float spanX = Math.Abs(e.GetX(1) - e.GetX(0)), spanY = Math.Abs(e.GetY(1) - e.GetY(0));
                if (!IsInProgress && (action == MotionEventActions.PointerDown || action == MotionEventActions.Move))
                {
                    CurrentSpanX = PreviousSpanX = spanX;
                    CurrentSpanY = PreviousSpanY = spanY;
                    IsInProgress = listener.OnScaleBegin(this);
                }
                else if (IsInProgress && action == MotionEventActions.Move)
                {
                    CurrentSpanX = spanX;
                    CurrentSpanY = spanY;
                    if (listener.OnScale(this))
                    {
                        PreviousSpanX = spanX;
                        PreviousSpanY = spanY;
                    }
                }
            }
            if (IsInProgress && (action == MotionEventActions.PointerUp || action == MotionEventActions.Up || action == MotionEventActions.Cancel))
            {
                IsInProgress = false;
                listener.OnScaleEnd(this);
            }
            return true;
        }

        public interface IOnScaleGestureListener
        {
            bool OnScale(ScaleGestureDetector detector);
            bool OnScaleBegin(ScaleGestureDetector detector);
            void OnScaleEnd(ScaleGestureDetector detector);
        }

        public class SimpleOnScaleGestureListener : Java.Lang.Object, IOnScaleGestureListener
        {
            public SimpleOnScaleGestureListener()
            {
            }

            public virtual bool OnScale(ScaleGestureDetector detector) => false;
            public virtual bool OnScaleBegin(ScaleGestureDetector detector) => true;
            public virtual void OnScaleEnd(ScaleGestureDetector detector)
            {
            }
        }
    }

    public class GestureDetector : Java.Lang.Object
    {
        private const int DoubleTapTimeout = 300;
        private readonly IOnGestureListener listener;
        private MotionEvent down;
        private MotionEvent previousUp;
        private MotionEvent previousDown;
        private bool moved;
        private bool longPressed;

        public GestureDetector(Context context, IOnGestureListener listener)
        {
            this.listener = listener;
        }

        public event EventHandler<DoubleTapEventArgs> DoubleTap;

        public bool OnTouchEvent(MotionEvent e)
        {
            bool handled = false;
            switch (e.ActionMasked)
            {
                case MotionEventActions.Down:
                    // No distance check between the two taps, unlike Android's double-tap slop.
                    if (previousUp != null && previousDown != null && e.EventTime - previousUp.EventTime <= DoubleTapTimeout
                        && previousUp.EventTime - previousDown.DownTime <= DoubleTapTimeout)
                    {
                        previousUp = null;
                        handled |= RaiseDoubleTap(e);
                    }
                    down = e;
                    moved = false;
                    longPressed = false;
                    handled |= listener.OnDown(e);
                    break;
                case MotionEventActions.Move:
                    if (down == null || e.PointerCount > 1) break;
                    // A long press is only noticed when a later move or up event arrives; Android
                    // fires it from a timer while the finger rests.
                    CheckLongPress(e);
                    float dx = e.GetX() - down.GetX(), dy = e.GetY() - down.GetY();
                    // Fixed slop of 8 px (64 is its square); Android scales its touch slop by
                    // screen density.
                    if (!moved && dx * dx + dy * dy < 64) break;
                    moved = true;
                    // The distance passed is from the down event, not since the last scroll call
                    // as on Android, so a listener that adds up each call overshoots.
                    handled |= listener.OnScroll(down, e, -dx, -dy);
                    break;
                case MotionEventActions.Up:
                    if (down == null) break;
                    CheckLongPress(e);
                    if (!moved && !longPressed)
                    {
                        // The second tap of a double tap also reaches OnSingleTapUp here; Android
                        // skips it while a double tap is in progress.
                        handled |= listener.OnSingleTapUp(e);
                        previousDown = down;
                        previousUp = e;
                    }
                    else
                    {
                        previousUp = null;
                    }
                    down = null;
                    break;
                case MotionEventActions.PointerDown:
                case MotionEventActions.Cancel:
                    previousUp = null;
                    moved = true;
                    break;
            }
            return handled;
        }

        private void CheckLongPress(MotionEvent e)
        {
            if (longPressed || moved || e.EventTime - down.DownTime < ViewConfiguration.LongPressTimeout) return;
            longPressed = true;
            listener.OnLongPress(down);
        }

        private bool RaiseDoubleTap(MotionEvent e)
        {
            bool handled = (listener as IOnDoubleTapListener)?.OnDoubleTap(e) ?? false;
            if (DoubleTap != null)
            {
                DoubleTap(this, new DoubleTapEventArgs(true, e));
                handled = true;
            }
            return handled;
        }

        public class DoubleTapEventArgs : EventArgs
        {
            public DoubleTapEventArgs(bool handled, MotionEvent e)
            {
                Handled = handled;
                Event = e;
            }

            public bool Handled { get; set; }
            public MotionEvent Event { get; }
        }

        public interface IOnGestureListener
        {
            bool OnDown(MotionEvent e);
            void OnLongPress(MotionEvent e);
            bool OnScroll(MotionEvent e1, MotionEvent e2, float distanceX, float distanceY);
            bool OnSingleTapUp(MotionEvent e);
        }

        public interface IOnDoubleTapListener
        {
            bool OnDoubleTap(MotionEvent e);
        }

        public class SimpleOnGestureListener : Java.Lang.Object, IOnGestureListener, IOnDoubleTapListener
        {
            public virtual bool OnDown(MotionEvent e) => false;
            public virtual void OnLongPress(MotionEvent e)
            {
            }
            public virtual bool OnScroll(MotionEvent e1, MotionEvent e2, float distanceX, float distanceY) => false;
            public virtual bool OnSingleTapUp(MotionEvent e) => false;
            public virtual bool OnDoubleTap(MotionEvent e) => false;
        }
    }
}
